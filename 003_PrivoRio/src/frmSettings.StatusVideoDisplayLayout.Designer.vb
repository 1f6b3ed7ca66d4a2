Partial Class frmSettings
    Inherits OM.Plugin.frmBorder

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponentPart2()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSettings))
        Me.lblEscape3.Location = New System.Drawing.Point(24, 138)
        Me.lblEscape3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblEscape3.Name = "lblEscape3"
        Me.lblEscape3.Size = New System.Drawing.Size(80, 23)
        Me.lblEscape3.TabIndex = 2
        Me.lblEscape3.Text = "Message:"
        '
        'lblEscape2
        '
        Me.lblEscape2.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEscape2.ForeColor = System.Drawing.Color.Black
        Me.lblEscape2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblEscape2.Location = New System.Drawing.Point(24, 69)
        Me.lblEscape2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblEscape2.Name = "lblEscape2"
        Me.lblEscape2.Size = New System.Drawing.Size(532, 46)
        Me.lblEscape2.TabIndex = 0
        Me.lblEscape2.Text = "IM Chat window will not open for the below defined messages. Instead, they will b" &
    "e displayed at right bottom screen."
        Me.lblEscape2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PnlCustomStatus
        '
        Me.PnlCustomStatus.BackColor = System.Drawing.Color.White
        Me.PnlCustomStatus.Controls.Add(Me.lblCus2)
        Me.PnlCustomStatus.Controls.Add(Me.lblCus3)
        Me.PnlCustomStatus.Controls.Add(Me.cboChat)
        Me.PnlCustomStatus.Controls.Add(Me.txtReplyMsg)
        Me.PnlCustomStatus.Controls.Add(Me.txtStatus)
        Me.PnlCustomStatus.Controls.Add(Me.lblcus1)
        Me.PnlCustomStatus.Controls.Add(Me.lblCusStatus)
        Me.PnlCustomStatus.Controls.Add(Me.lblCusDelete)
        Me.PnlCustomStatus.Controls.Add(Me.lblCusAdd)
        Me.PnlCustomStatus.Controls.Add(Me.dgvStatus)
        Me.PnlCustomStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlCustomStatus.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PnlCustomStatus.Location = New System.Drawing.Point(0, 0)
        Me.PnlCustomStatus.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlCustomStatus.Name = "PnlCustomStatus"
        Me.PnlCustomStatus.Size = New System.Drawing.Size(818, 928)
        Me.PnlCustomStatus.TabIndex = 44
        Me.PnlCustomStatus.Visible = False
        '
        'lblCus2
        '
        Me.lblCus2.AutoEllipsis = True
        Me.lblCus2.AutoSize = True
        Me.lblCus2.Location = New System.Drawing.Point(444, 58)
        Me.lblCus2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCus2.Name = "lblCus2"
        Me.lblCus2.Size = New System.Drawing.Size(117, 23)
        Me.lblCus2.TabIndex = 5
        Me.lblCus2.Text = "Chat Window:"
        '
        'lblCus3
        '
        Me.lblCus3.AutoEllipsis = True
        Me.lblCus3.AutoSize = True
        Me.lblCus3.Location = New System.Drawing.Point(204, 58)
        Me.lblCus3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCus3.Name = "lblCus3"
        Me.lblCus3.Size = New System.Drawing.Size(235, 23)
        Me.lblCus3.TabIndex = 8
        Me.lblCus3.Text = "Reply Message for this Status:"
        '
        'cboChat
        '
        Me.cboChat.BackColor = System.Drawing.Color.Transparent
        Me.cboChat.ComboBoxEnabled = True
        Me.cboChat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboChat.FlatBackColor = System.Drawing.Color.Transparent
        Me.cboChat.HideBottomBorder = False
        Me.cboChat.Location = New System.Drawing.Point(444, 90)
        Me.cboChat.Margin = New System.Windows.Forms.Padding(6)
        Me.cboChat.Name = "cboChat"
        Me.cboChat.Size = New System.Drawing.Size(150, 39)
        Me.cboChat.TabIndex = 22
        '
        'txtReplyMsg
        '
        Me.txtReplyMsg.AutoSize = True
        Me.txtReplyMsg.BackColor = System.Drawing.Color.LightGray
        Me.txtReplyMsg.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtReplyMsg.Location = New System.Drawing.Point(204, 90)
        Me.txtReplyMsg.Margin = New System.Windows.Forms.Padding(6)
        Me.txtReplyMsg.Name = "txtReplyMsg"
        Me.txtReplyMsg.ReadOnly = False
        Me.txtReplyMsg.ShowCloseIcon = False
        Me.txtReplyMsg.ShowSearchIcon = False
        Me.txtReplyMsg.Size = New System.Drawing.Size(230, 38)
        Me.txtReplyMsg.TabIndex = 21
        Me.txtReplyMsg.WaterMarkText = ""
        '
        'txtStatus
        '
        Me.txtStatus.BackColor = System.Drawing.Color.LightGray
        Me.txtStatus.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtStatus.Location = New System.Drawing.Point(24, 90)
        Me.txtStatus.Margin = New System.Windows.Forms.Padding(6)
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.ReadOnly = False
        Me.txtStatus.ShowCloseIcon = False
        Me.txtStatus.ShowSearchIcon = False
        Me.txtStatus.Size = New System.Drawing.Size(170, 38)
        Me.txtStatus.TabIndex = 20
        Me.txtStatus.WaterMarkText = ""
        '
        'lblcus1
        '
        Me.lblcus1.AutoEllipsis = True
        Me.lblcus1.AutoSize = True
        Me.lblcus1.Location = New System.Drawing.Point(24, 58)
        Me.lblcus1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblcus1.Name = "lblcus1"
        Me.lblcus1.Size = New System.Drawing.Size(169, 23)
        Me.lblcus1.TabIndex = 2
        Me.lblcus1.Text = "Enter Custom Status:"
        '
        'lblCusStatus
        '
        Me.lblCusStatus.AutoSize = True
        Me.lblCusStatus.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCusStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(209, Byte), Integer))
        Me.lblCusStatus.Location = New System.Drawing.Point(24, 15)
        Me.lblCusStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCusStatus.Name = "lblCusStatus"
        Me.lblCusStatus.Size = New System.Drawing.Size(160, 31)
        Me.lblCusStatus.TabIndex = 20
        Me.lblCusStatus.Text = "Custom Status"
        '
        'lblCusDelete
        '
        Me.lblCusDelete.AutoEllipsis = True
        Me.lblCusDelete.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCusDelete.Image = CType(resources.GetObject("lblCusDelete.Image"), System.Drawing.Image)
        Me.lblCusDelete.Location = New System.Drawing.Point(604, 138)
        Me.lblCusDelete.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCusDelete.Name = "lblCusDelete"
        Me.lblCusDelete.Size = New System.Drawing.Size(32, 32)
        Me.lblCusDelete.TabIndex = 7
        '
        'lblCusAdd
        '
        Me.lblCusAdd.AutoEllipsis = True
        Me.lblCusAdd.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCusAdd.Image = CType(resources.GetObject("lblCusAdd.Image"), System.Drawing.Image)
        Me.lblCusAdd.Location = New System.Drawing.Point(604, 90)
        Me.lblCusAdd.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCusAdd.Name = "lblCusAdd"
        Me.lblCusAdd.Size = New System.Drawing.Size(32, 32)
        Me.lblCusAdd.TabIndex = 6
        '
        'dgvStatus
        '
        Me.dgvStatus.AllowUserToAddRows = False
        Me.dgvStatus.AllowUserToDeleteRows = False
        Me.dgvStatus.AllowUserToResizeRows = False
        Me.dgvStatus.BackgroundColor = System.Drawing.Color.White
        Me.dgvStatus.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvStatus.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvStatus.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.dgvStatus.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2, Me.DataGridViewTextBoxColumn3})
        Me.dgvStatus.EnableHeadersVisualStyles = False
        Me.dgvStatus.GridColor = System.Drawing.Color.White
        Me.dgvStatus.Location = New System.Drawing.Point(24, 146)
        Me.dgvStatus.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.dgvStatus.MultiSelect = False
        Me.dgvStatus.Name = "dgvStatus"
        Me.dgvStatus.ReadOnly = True
        Me.dgvStatus.RowHeadersVisible = False
        Me.dgvStatus.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvStatus.Size = New System.Drawing.Size(570, 178)
        Me.dgvStatus.TabIndex = 17
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn1.HeaderText = "Status"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn2.HeaderText = "ReplyMessage"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.HeaderText = "Window"
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.ReadOnly = True
        Me.DataGridViewTextBoxColumn3.Width = 80
        '
        'pnlVideochat
        '
        Me.pnlVideochat.BackColor = System.Drawing.Color.White
        Me.pnlVideochat.Controls.Add(Me.PanelEx1)
        Me.pnlVideochat.Controls.Add(Me.lblVideoRefresh)
        Me.pnlVideochat.Controls.Add(Me.gbxvideocode)
        Me.pnlVideochat.Controls.Add(Me.pnlVideoDevCard)
        Me.pnlVideochat.Controls.Add(Me.lblVideoDevSection)
        Me.pnlVideochat.Controls.Add(Me.lblLivePreviewSection)
        Me.pnlVideochat.Controls.Add(Me.lblVideochat1)
        Me.pnlVideochat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlVideochat.Location = New System.Drawing.Point(0, 0)
        Me.pnlVideochat.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlVideochat.Name = "pnlVideochat"
        Me.pnlVideochat.Size = New System.Drawing.Size(818, 928)
        Me.pnlVideochat.TabIndex = 52
        Me.pnlVideochat.Visible = False
        '
        'PanelEx1
        '
        Me.PanelEx1.Controls.Add(Me.lbltestvideo)
        Me.PanelEx1.Controls.Add(Me.picvideo)
        Me.PanelEx1.Location = New System.Drawing.Point(24, 256)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(660, 230)
        Me.PanelEx1.TabIndex = 51
        '
        'lbltestvideo
        '
        Me.lbltestvideo.BackColor = System.Drawing.Color.Transparent
        Me.lbltestvideo.BorderColor = System.Drawing.Color.Transparent
        Me.lbltestvideo.BorderWidth = 0!
        Me.lbltestvideo.CornerRadius = 5
        Me.lbltestvideo.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbltestvideo.FillColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lbltestvideo.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.lbltestvideo.ForeColor = System.Drawing.Color.White
        Me.lbltestvideo.Image = Nothing
        Me.lbltestvideo.Location = New System.Drawing.Point(448, 0)
        Me.lbltestvideo.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbltestvideo.Name = "lbltestvideo"
        Me.lbltestvideo.Size = New System.Drawing.Size(160, 46)
        Me.lbltestvideo.TabIndex = 51
        Me.lbltestvideo.Tag = "T"
        Me.lbltestvideo.Text = "Test Video"
        '
        'picvideo
        '
        Me.picvideo.BackColor = System.Drawing.Color.FromArgb(CType(CType(237, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.picvideo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.picvideo.Location = New System.Drawing.Point(0, 0)
        Me.picvideo.Name = "picvideo"
        Me.picvideo.OrgImage = Nothing
        Me.picvideo.Size = New System.Drawing.Size(430, 230)
        Me.picvideo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picvideo.TabIndex = 50
        Me.picvideo.TabStop = False
        '
        'lblVideoRefresh
        '
        Me.lblVideoRefresh.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblVideoRefresh.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVideoRefresh.ForeColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(209, Byte), Integer))
        Me.lblVideoRefresh.Image = CType(resources.GetObject("lblVideoRefresh.Image"), System.Drawing.Image)
        Me.lblVideoRefresh.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblVideoRefresh.Location = New System.Drawing.Point(504, 68)
        Me.lblVideoRefresh.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblVideoRefresh.Name = "lblVideoRefresh"
        Me.lblVideoRefresh.Padding = New System.Windows.Forms.Padding(28, 0, 0, 0)
        Me.lblVideoRefresh.Size = New System.Drawing.Size(190, 24)
        Me.lblVideoRefresh.TabIndex = 48
        Me.lblVideoRefresh.Text = "      Refresh Devices"
        Me.lblVideoRefresh.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'gbxvideocode
        '
        Me.gbxvideocode.Controls.Add(Me.cbovbit)
        Me.gbxvideocode.Controls.Add(Me.trcQuality)
        Me.gbxvideocode.Controls.Add(Me.cbovidcodec)
        Me.gbxvideocode.Controls.Add(Me.lblvbit2)
        Me.gbxvideocode.Controls.Add(Me.lblvbit)
        Me.gbxvideocode.Controls.Add(Me.lblvquality)
        Me.gbxvideocode.Controls.Add(Me.lblvcode)
        Me.gbxvideocode.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbxvideocode.Location = New System.Drawing.Point(44, 614)
        Me.gbxvideocode.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.gbxvideocode.Name = "gbxvideocode"
        Me.gbxvideocode.Padding = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.gbxvideocode.Size = New System.Drawing.Size(579, 174)
        Me.gbxvideocode.TabIndex = 47
        Me.gbxvideocode.TabStop = False
        Me.gbxvideocode.Text = "Video Codec"
        Me.gbxvideocode.Visible = False
        '
        'cbovbit
        '
        Me.cbovbit.Location = New System.Drawing.Point(184, 120)
        Me.cbovbit.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cbovbit.Maximum = New Decimal(New Integer() {8192, 0, 0, 0})
        Me.cbovbit.Name = "cbovbit"
        Me.cbovbit.Size = New System.Drawing.Size(180, 29)
        Me.cbovbit.TabIndex = 4
        '
        'trcQuality
        '
        Me.trcQuality.Location = New System.Drawing.Point(184, 74)
        Me.trcQuality.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.trcQuality.Maximum = 63
        Me.trcQuality.Name = "trcQuality"
        Me.trcQuality.Size = New System.Drawing.Size(231, 69)
        Me.trcQuality.TabIndex = 3
        Me.trcQuality.Value = 20
        '
        'cbovidcodec
        '
        Me.cbovidcodec.BackColor = System.Drawing.Color.Transparent
        Me.cbovidcodec.ComboBoxEnabled = True
        Me.cbovidcodec.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbovidcodec.FlatBackColor = System.Drawing.Color.Transparent
        Me.cbovidcodec.HideBottomBorder = False
        Me.cbovidcodec.Location = New System.Drawing.Point(184, 34)
        Me.cbovidcodec.Margin = New System.Windows.Forms.Padding(0)
        Me.cbovidcodec.Name = "cbovidcodec"
        Me.cbovidcodec.Size = New System.Drawing.Size(231, 39)
        Me.cbovidcodec.TabIndex = 2
        '
        'lblvbit2
        '
        Me.lblvbit2.Location = New System.Drawing.Point(370, 125)
        Me.lblvbit2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblvbit2.Name = "lblvbit2"
        Me.lblvbit2.Size = New System.Drawing.Size(146, 22)
        Me.lblvbit2.TabIndex = 6
        Me.lblvbit2.Text = "0 = VBR"
        '
        'lblvbit
        '
        Me.lblvbit.AutoSize = True
        Me.lblvbit.Location = New System.Drawing.Point(9, 125)
        Me.lblvbit.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblvbit.Name = "lblvbit"
        Me.lblvbit.Size = New System.Drawing.Size(121, 23)
        Me.lblvbit.TabIndex = 5
        Me.lblvbit.Text = "Bit Rate (KBits)"
        '
        'lblvquality
        '
        Me.lblvquality.AutoSize = True
        Me.lblvquality.Location = New System.Drawing.Point(9, 82)
        Me.lblvquality.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblvquality.Name = "lblvquality"
        Me.lblvquality.Size = New System.Drawing.Size(64, 23)
        Me.lblvquality.TabIndex = 3
        Me.lblvquality.Text = "Quality"
        '
        'lblvcode
        '
        Me.lblvcode.AutoSize = True
        Me.lblvcode.Location = New System.Drawing.Point(9, 38)
        Me.lblvcode.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblvcode.Name = "lblvcode"
        Me.lblvcode.Size = New System.Drawing.Size(58, 23)
        Me.lblvcode.TabIndex = 0
        Me.lblvcode.Text = "Codec"
        '
        'pnlVideoDevCard
        '
        Me.pnlVideoDevCard.BackColor = System.Drawing.Color.White
        Me.pnlVideoDevCard.BorderColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.pnlVideoDevCard.BorderWidth = 1.0!
        Me.pnlVideoDevCard.Controls.Add(Me.cbovcap)
        Me.pnlVideoDevCard.Controls.Add(Me.cbovdev)
        Me.pnlVideoDevCard.Controls.Add(Me.lblvcap)
        Me.pnlVideoDevCard.Controls.Add(Me.lblvdev)
        Me.pnlVideoDevCard.CornerRadius = 8
        Me.pnlVideoDevCard.Location = New System.Drawing.Point(24, 100)
        Me.pnlVideoDevCard.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlVideoDevCard.Name = "pnlVideoDevCard"
        Me.pnlVideoDevCard.Size = New System.Drawing.Size(660, 108)
        Me.pnlVideoDevCard.TabIndex = 77
        '
        'cbovcap
        '
        Me.cbovcap.BackColor = System.Drawing.Color.Transparent
        Me.cbovcap.ComboBoxEnabled = True
        Me.cbovcap.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbovcap.FlatBackColor = System.Drawing.Color.Transparent
        Me.cbovcap.HideBottomBorder = False
        Me.cbovcap.Location = New System.Drawing.Point(336, 38)
        Me.cbovcap.Margin = New System.Windows.Forms.Padding(6)
        Me.cbovcap.Name = "cbovcap"
        Me.cbovcap.Size = New System.Drawing.Size(300, 39)
        Me.cbovcap.TabIndex = 47
        '
        'cbovdev
        '
        Me.cbovdev.BackColor = System.Drawing.Color.Transparent
        Me.cbovdev.ComboBoxEnabled = True
        Me.cbovdev.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbovdev.FlatBackColor = System.Drawing.Color.Transparent
        Me.cbovdev.HideBottomBorder = False
        Me.cbovdev.Location = New System.Drawing.Point(20, 38)
        Me.cbovdev.Margin = New System.Windows.Forms.Padding(6)
        Me.cbovdev.Name = "cbovdev"
        Me.cbovdev.Size = New System.Drawing.Size(300, 39)
        Me.cbovdev.TabIndex = 46
        '
        'lblvcap
        '
        Me.lblvcap.AutoSize = True
        Me.lblvcap.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblvcap.ForeColor = System.Drawing.Color.FromArgb(CType(CType(71, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(105, Byte), Integer))
        Me.lblvcap.Location = New System.Drawing.Point(336, 12)
        Me.lblvcap.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblvcap.Name = "lblvcap"
        Me.lblvcap.Size = New System.Drawing.Size(130, 23)
        Me.lblvcap.TabIndex = 3
        Me.lblvcap.Text = "Capture Format"
        '
        'lblvdev
        '
        Me.lblvdev.AutoSize = True
        Me.lblvdev.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblvdev.ForeColor = System.Drawing.Color.FromArgb(CType(CType(71, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(105, Byte), Integer))
        Me.lblvdev.Location = New System.Drawing.Point(20, 12)
        Me.lblvdev.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblvdev.Name = "lblvdev"
        Me.lblvdev.Size = New System.Drawing.Size(175, 23)
        Me.lblvdev.TabIndex = 2
        Me.lblvdev.Text = "Video Capture Device"
        '
        'lblVideoDevSection
        '
        Me.lblVideoDevSection.AutoSize = True
        Me.lblVideoDevSection.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lblVideoDevSection.ForeColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(116, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.lblVideoDevSection.Location = New System.Drawing.Point(34, 72)
        Me.lblVideoDevSection.Name = "lblVideoDevSection"
        Me.lblVideoDevSection.Size = New System.Drawing.Size(131, 23)
        Me.lblVideoDevSection.TabIndex = 76
        Me.lblVideoDevSection.Text = "VIDEO DEVICES"
        '
        'lblLivePreviewSection
        '
        Me.lblLivePreviewSection.AutoSize = True
        Me.lblLivePreviewSection.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.lblLivePreviewSection.ForeColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(116, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.lblLivePreviewSection.Location = New System.Drawing.Point(34, 228)
        Me.lblLivePreviewSection.Name = "lblLivePreviewSection"
        Me.lblLivePreviewSection.Size = New System.Drawing.Size(118, 23)
        Me.lblLivePreviewSection.TabIndex = 78
        Me.lblLivePreviewSection.Text = "LIVE PREVIEW"
        '
        'lblVideochat1
        '
        Me.lblVideochat1.AutoSize = True
        Me.lblVideochat1.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.lblVideochat1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(209, Byte), Integer))
        Me.lblVideochat1.Location = New System.Drawing.Point(24, 18)
        Me.lblVideochat1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblVideochat1.Name = "lblVideochat1"
        Me.lblVideochat1.Size = New System.Drawing.Size(117, 31)
        Me.lblVideochat1.TabIndex = 17
        Me.lblVideochat1.Text = "Video Call"
        '
        'PnlChatRooms
        '
        Me.PnlChatRooms.BackColor = System.Drawing.Color.White
        Me.PnlChatRooms.Controls.Add(Me.lblAddCRoom)
        Me.PnlChatRooms.Controls.Add(Me.Label4)
        Me.PnlChatRooms.Controls.Add(Me.PnlBorderChatRooms)
        Me.PnlChatRooms.Controls.Add(Me.lblCRoom1)
        Me.PnlChatRooms.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlChatRooms.Location = New System.Drawing.Point(0, 0)
        Me.PnlChatRooms.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlChatRooms.Name = "PnlChatRooms"
        Me.PnlChatRooms.Size = New System.Drawing.Size(818, 928)
        Me.PnlChatRooms.TabIndex = 18
        Me.PnlChatRooms.Visible = False
        '
        'lblAddCRoom
        '
        Me.lblAddCRoom.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAddCRoom.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAddCRoom.Image = CType(resources.GetObject("lblAddCRoom.Image"), System.Drawing.Image)
        Me.lblAddCRoom.Location = New System.Drawing.Point(640, 69)
        Me.lblAddCRoom.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblAddCRoom.Name = "lblAddCRoom"
        Me.lblAddCRoom.Size = New System.Drawing.Size(32, 32)
        Me.lblAddCRoom.TabIndex = 9
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.Label4.ForeColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(209, Byte), Integer))
        Me.Label4.Location = New System.Drawing.Point(24, 15)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(237, 31)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Chat Rooms"
        '
        'PnlBorderChatRooms
        '
        Me.PnlBorderChatRooms.BackColor = System.Drawing.Color.Transparent
        Me.PnlBorderChatRooms.BorderColor = System.Drawing.Color.LightGray
        Me.PnlBorderChatRooms.BorderWidth = 1.0!
        Me.PnlBorderChatRooms.Controls.Add(Me.flpChatRooms)
        Me.PnlBorderChatRooms.CornerRadius = 5
        Me.PnlBorderChatRooms.FillColor = System.Drawing.Color.White
        Me.PnlBorderChatRooms.HideBottomBorder = False
        Me.PnlBorderChatRooms.Location = New System.Drawing.Point(24, 111)
        Me.PnlBorderChatRooms.Name = "PnlBorderChatRooms"
        Me.PnlBorderChatRooms.Padding = New System.Windows.Forms.Padding(4)
        Me.PnlBorderChatRooms.Size = New System.Drawing.Size(650, 334)
        Me.PnlBorderChatRooms.TabIndex = 10
        '
        'flpChatRooms
        '
        Me.flpChatRooms.AutoScroll = True
        Me.flpChatRooms.BackColor = System.Drawing.Color.White
        Me.flpChatRooms.BorderColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.flpChatRooms.CornerRadius = 5
        Me.flpChatRooms.Dock = System.Windows.Forms.DockStyle.Fill
        Me.flpChatRooms.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.flpChatRooms.Location = New System.Drawing.Point(4, 4)
        Me.flpChatRooms.Name = "flpChatRooms"
        Me.flpChatRooms.Size = New System.Drawing.Size(642, 326)
        Me.flpChatRooms.TabIndex = 0
        Me.flpChatRooms.WrapContents = False
        '
        'lblCRoom1
        '
        Me.lblCRoom1.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.lblCRoom1.ForeColor = System.Drawing.Color.Black
        Me.lblCRoom1.Image = CType(resources.GetObject("lblCRoom1.Image"), System.Drawing.Image)
        Me.lblCRoom1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCRoom1.Location = New System.Drawing.Point(24, 69)
        Me.lblCRoom1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCRoom1.Name = "lblCRoom1"
        Me.lblCRoom1.Size = New System.Drawing.Size(470, 28)
        Me.lblCRoom1.TabIndex = 3
        Me.lblCRoom1.Text = "        Manage Chat Rooms for communication"
        Me.lblCRoom1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlLinkserver
        '
        Me.pnlLinkserver.BackColor = System.Drawing.Color.White
        Me.pnlLinkserver.Controls.Add(Me.txtLinkserver)
        Me.pnlLinkserver.Controls.Add(Me.lblLSTitle)
        Me.pnlLinkserver.Controls.Add(Me.lblLinkserver4)
        Me.pnlLinkserver.Controls.Add(Me.lblLS2)
        Me.pnlLinkserver.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlLinkserver.Location = New System.Drawing.Point(0, 0)
        Me.pnlLinkserver.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlLinkserver.Name = "pnlLinkserver"
        Me.pnlLinkserver.Size = New System.Drawing.Size(818, 928)
        Me.pnlLinkserver.TabIndex = 31
        Me.pnlLinkserver.Visible = False
        '
        'txtLinkserver
        '
        Me.txtLinkserver.BackColor = System.Drawing.Color.LightGray
        Me.txtLinkserver.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtLinkserver.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLinkserver.Location = New System.Drawing.Point(272, 109)
        Me.txtLinkserver.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.txtLinkserver.Name = "txtLinkserver"
        Me.txtLinkserver.ReadOnly = False
        Me.txtLinkserver.ShowCloseIcon = False
        Me.txtLinkserver.ShowSearchIcon = False
        Me.txtLinkserver.Size = New System.Drawing.Size(237, 38)
        Me.txtLinkserver.TabIndex = 3
        Me.txtLinkserver.WaterMarkText = ""
        '
        'lblLSTitle
        '
        Me.lblLSTitle.AutoSize = True
        Me.lblLSTitle.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLSTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(209, Byte), Integer))
        Me.lblLSTitle.Location = New System.Drawing.Point(24, 15)
        Me.lblLSTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLSTitle.Name = "lblLSTitle"
        Me.lblLSTitle.Size = New System.Drawing.Size(155, 31)
        Me.lblLSTitle.TabIndex = 18
        Me.lblLSTitle.Text = "Server Service"
        '
        'lblLinkserver4
        '
        Me.lblLinkserver4.AutoSize = True
        Me.lblLinkserver4.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLinkserver4.Location = New System.Drawing.Point(24, 112)
        Me.lblLinkserver4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLinkserver4.Name = "lblLinkserver4"
        Me.lblLinkserver4.Size = New System.Drawing.Size(235, 23)
        Me.lblLinkserver4.TabIndex = 2
        Me.lblLinkserver4.Text = "Server IP Address/Host Name"
        '
        'lblLS2
        '
        Me.lblLS2.AutoSize = True
        Me.lblLS2.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLS2.ForeColor = System.Drawing.Color.Black
        Me.lblLS2.Location = New System.Drawing.Point(24, 69)
        Me.lblLS2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLS2.Name = "lblLS2"
        Me.lblLS2.Size = New System.Drawing.Size(463, 23)
        Me.lblLS2.TabIndex = 0
        Me.lblLS2.Text = "Provide the IP Address where the Server Service is running. "
        '
        'pnldisplayoptions
        '
        Me.pnldisplayoptions.BackColor = System.Drawing.Color.White
        Me.pnldisplayoptions.Controls.Add(Me.txtTitle)
        Me.pnldisplayoptions.Controls.Add(Me.lblUserTitle)
        Me.pnldisplayoptions.Controls.Add(Me.lblChatAppearance)
        Me.pnldisplayoptions.Controls.Add(Me.lnkChatAppearance)
        Me.pnldisplayoptions.Controls.Add(Me.lnkChatBackground)
        Me.pnldisplayoptions.Controls.Add(Me.cboChatView)
        Me.pnldisplayoptions.Controls.Add(Me.chkDarkTheme)
        Me.pnldisplayoptions.Controls.Add(Me.lblChooseTheme)
        Me.pnldisplayoptions.Controls.Add(Me.lblChatView)
        Me.pnldisplayoptions.Controls.Add(Me.chkRecentUsers)
        Me.pnldisplayoptions.Controls.Add(Me.chkFavouriteUsers)
        Me.pnldisplayoptions.Controls.Add(Me.cboWindowView)
        Me.pnldisplayoptions.Controls.Add(Me.pctPhoto)
        Me.pnldisplayoptions.Controls.Add(Me.lblClearPhoto)
        Me.pnldisplayoptions.Controls.Add(Me.lblChangePhoto)
        Me.pnldisplayoptions.Controls.Add(Me.txtPhone)
        Me.pnldisplayoptions.Controls.Add(Me.txtEmail)
        Me.pnldisplayoptions.Controls.Add(Me.lblVGroup)
        Me.pnldisplayoptions.Controls.Add(Me.lblVDisplayname)
        Me.pnldisplayoptions.Controls.Add(Me.lblWindowView)
        Me.pnldisplayoptions.Controls.Add(Me.chkShowPhoto)
        Me.pnldisplayoptions.Controls.Add(Me.lblChangePassword)
        Me.pnldisplayoptions.Controls.Add(Me.lblDisplayTitle)
        Me.pnldisplayoptions.Controls.Add(Me.lbldispPhoto)
        Me.pnldisplayoptions.Controls.Add(Me.lblPhone)
        Me.pnldisplayoptions.Controls.Add(Me.lblEmail)
        Me.pnldisplayoptions.Controls.Add(Me.lblGroup)
        Me.pnldisplayoptions.Controls.Add(Me.lblDisplayname)
        Me.pnldisplayoptions.AutoScroll = True
        Me.pnldisplayoptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnldisplayoptions.Location = New System.Drawing.Point(0, 0)
        Me.pnldisplayoptions.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnldisplayoptions.Name = "pnldisplayoptions"
        Me.pnldisplayoptions.Size = New System.Drawing.Size(818, 928)
        Me.pnldisplayoptions.TabIndex = 11
        '
        'txtTitle
        '
        Me.txtTitle.BackColor = System.Drawing.Color.LightGray
        Me.txtTitle.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtTitle.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.txtTitle.Location = New System.Drawing.Point(255, 201)
        Me.txtTitle.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.txtTitle.Name = "txtTitle"
        Me.txtTitle.ReadOnly = False
        Me.txtTitle.ShowCloseIcon = False
        Me.txtTitle.ShowSearchIcon = False
        Me.txtTitle.Size = New System.Drawing.Size(415, 38)
        Me.txtTitle.TabIndex = 8
        Me.txtTitle.Tag = "S"
        Me.txtTitle.WaterMarkText = ""
        '
        'lblUserTitle
        '
        Me.lblUserTitle.AutoSize = True
        Me.lblUserTitle.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.lblUserTitle.Location = New System.Drawing.Point(250, 173)
        Me.lblUserTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblUserTitle.Name = "lblUserTitle"
        Me.lblUserTitle.Size = New System.Drawing.Size(44, 25)
        Me.lblUserTitle.TabIndex = 64
        Me.lblUserTitle.Text = "Title"
        '
        'lblChatAppearance
        '
        Me.lblChatAppearance.BackColor = System.Drawing.Color.Transparent
        Me.lblChatAppearance.BorderColor = System.Drawing.Color.Transparent
        Me.lblChatAppearance.BorderWidth = 0.0!
        Me.lblChatAppearance.CornerRadius = 5
        Me.lblChatAppearance.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblChatAppearance.FillColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblChatAppearance.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblChatAppearance.ForeColor = System.Drawing.Color.White
        Me.lblChatAppearance.Image = Nothing
        Me.lblChatAppearance.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblChatAppearance.Location = New System.Drawing.Point(351, 699)
        Me.lblChatAppearance.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblChatAppearance.Name = "lblChatAppearance"
        Me.lblChatAppearance.Padding = New System.Windows.Forms.Padding(9, 5, 9, 5)
        Me.lblChatAppearance.Size = New System.Drawing.Size(179, 38)
        Me.lblChatAppearance.TabIndex = 63
        Me.lblChatAppearance.Text = "Chat Appearance"
        Me.lblChatAppearance.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lnkChatAppearance
        '
        Me.lnkChatAppearance.AutoSize = True
        Me.lnkChatAppearance.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkChatAppearance.Location = New System.Drawing.Point(470, 785)
        Me.lnkChatAppearance.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lnkChatAppearance.Name = "lnkChatAppearance"
        Me.lnkChatAppearance.Size = New System.Drawing.Size(142, 23)
        Me.lnkChatAppearance.TabIndex = 17
        Me.lnkChatAppearance.TabStop = True
        Me.lnkChatAppearance.Text = "Chat Appearance"
        Me.lnkChatAppearance.Visible = False
        '
        'lnkChatBackground
        '
        Me.lnkChatBackground.AutoSize = True
        Me.lnkChatBackground.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkChatBackground.Location = New System.Drawing.Point(628, 784)
        Me.lnkChatBackground.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lnkChatBackground.Name = "lnkChatBackground"
        Me.lnkChatBackground.Size = New System.Drawing.Size(101, 23)
        Me.lnkChatBackground.TabIndex = 18
        Me.lnkChatBackground.TabStop = True
        Me.lnkChatBackground.Text = "Background"
        Me.lnkChatBackground.Visible = False
        '
        'cboChatView
        '
        Me.cboChatView.BackColor = System.Drawing.Color.White
        Me.cboChatView.ComboBoxEnabled = True
        Me.cboChatView.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cboChatView.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboChatView.FlatBackColor = System.Drawing.Color.White
        Me.cboChatView.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.cboChatView.HideBottomBorder = False
        Me.cboChatView.Location = New System.Drawing.Point(347, 640)
        Me.cboChatView.Margin = New System.Windows.Forms.Padding(0)
        Me.cboChatView.MinimumSize = New System.Drawing.Size(200, 0)
        Me.cboChatView.Name = "cboChatView"
        Me.cboChatView.Size = New System.Drawing.Size(200, 39)
        Me.cboChatView.TabIndex = 16
        '
        'chkDarkTheme
        '
        Me.chkDarkTheme.AutoSize = True
        Me.chkDarkTheme.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.chkDarkTheme.Location = New System.Drawing.Point(24, 703)
        Me.chkDarkTheme.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkDarkTheme.Name = "chkDarkTheme"
        Me.chkDarkTheme.Size = New System.Drawing.Size(190, 29)
        Me.chkDarkTheme.TabIndex = 15
        Me.chkDarkTheme.Text = "Enable Theme Dark"
        Me.chkDarkTheme.UseVisualStyleBackColor = True
        '
        'lblChooseTheme
        '
        Me.lblChooseTheme.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblChooseTheme.Image = CType(resources.GetObject("lblChooseTheme.Image"), System.Drawing.Image)
        Me.lblChooseTheme.Location = New System.Drawing.Point(392, 743)
        Me.lblChooseTheme.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblChooseTheme.Name = "lblChooseTheme"
        Me.lblChooseTheme.Size = New System.Drawing.Size(33, 34)
        Me.lblChooseTheme.TabIndex = 58
        Me.lblChooseTheme.Visible = False
        '
        'lblChatView
        '
        Me.lblChatView.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.lblChatView.Location = New System.Drawing.Point(347, 615)
        Me.lblChatView.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblChatView.Name = "lblChatView"
        Me.lblChatView.Size = New System.Drawing.Size(195, 35)
        Me.lblChatView.TabIndex = 54
        Me.lblChatView.Text = "Message Display"
        '
        'chkRecentUsers
        '
        Me.chkRecentUsers.AutoSize = True
        Me.chkRecentUsers.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.chkRecentUsers.Location = New System.Drawing.Point(24, 536)
        Me.chkRecentUsers.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkRecentUsers.Name = "chkRecentUsers"
        Me.chkRecentUsers.Size = New System.Drawing.Size(242, 29)
        Me.chkRecentUsers.TabIndex = 13
        Me.chkRecentUsers.Text = "Show Recent User List Tab"
        Me.chkRecentUsers.UseVisualStyleBackColor = True
        '
        'chkFavouriteUsers
        '
        Me.chkFavouriteUsers.AutoSize = True
        Me.chkFavouriteUsers.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.chkFavouriteUsers.Location = New System.Drawing.Point(24, 493)
        Me.chkFavouriteUsers.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkFavouriteUsers.Name = "chkFavouriteUsers"
        Me.chkFavouriteUsers.Size = New System.Drawing.Size(215, 29)
        Me.chkFavouriteUsers.TabIndex = 12
        Me.chkFavouriteUsers.Text = "Show My User List Tab"
        Me.chkFavouriteUsers.UseVisualStyleBackColor = True
        '
        'cboWindowView
        '
        Me.cboWindowView.BackColor = System.Drawing.Color.White
        Me.cboWindowView.ComboBoxEnabled = True
        Me.cboWindowView.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cboWindowView.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboWindowView.FlatBackColor = System.Drawing.Color.White
        Me.cboWindowView.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.cboWindowView.HideBottomBorder = False
        Me.cboWindowView.Location = New System.Drawing.Point(24, 640)
        Me.cboWindowView.Margin = New System.Windows.Forms.Padding(0)
        Me.cboWindowView.MinimumSize = New System.Drawing.Size(200, 0)
        Me.cboWindowView.Name = "cboWindowView"
        Me.cboWindowView.Size = New System.Drawing.Size(200, 39)
        Me.cboWindowView.TabIndex = 14
        '
        'pctPhoto
        '
        Me.pctPhoto.BorderColor = System.Drawing.Color.LightGray
        Me.pctPhoto.BorderWidth = 1.0!
        Me.pctPhoto.CornerRadius = 5
        Me.pctPhoto.Location = New System.Drawing.Point(24, 90)
        Me.pctPhoto.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pctPhoto.Name = "pctPhoto"
        Me.pctPhoto.Size = New System.Drawing.Size(179, 184)
        Me.pctPhoto.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pctPhoto.TabIndex = 11
        Me.pctPhoto.TabStop = False
        '
        'lblClearPhoto
        '
        Me.lblClearPhoto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblClearPhoto.Image = CType(resources.GetObject("lblClearPhoto.Image"), System.Drawing.Image)
        Me.lblClearPhoto.Location = New System.Drawing.Point(145, 288)
        Me.lblClearPhoto.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblClearPhoto.Name = "lblClearPhoto"
        Me.lblClearPhoto.Size = New System.Drawing.Size(21, 20)
        Me.lblClearPhoto.TabIndex = 14
        '
        'lblChangePhoto
        '
        Me.lblChangePhoto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblChangePhoto.Image = CType(resources.GetObject("lblChangePhoto.Image"), System.Drawing.Image)
        Me.lblChangePhoto.Location = New System.Drawing.Point(103, 288)
        Me.lblChangePhoto.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblChangePhoto.Name = "lblChangePhoto"
        Me.lblChangePhoto.Size = New System.Drawing.Size(31, 20)
        Me.lblChangePhoto.TabIndex = 13
        '
        'txtPhone
        '
        Me.txtPhone.BackColor = System.Drawing.Color.LightGray
        Me.txtPhone.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtPhone.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.txtPhone.Location = New System.Drawing.Point(255, 345)
        Me.txtPhone.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.txtPhone.Name = "txtPhone"
        Me.txtPhone.ReadOnly = False
        Me.txtPhone.ShowCloseIcon = False
        Me.txtPhone.ShowSearchIcon = False
        Me.txtPhone.Size = New System.Drawing.Size(415, 38)
        Me.txtPhone.TabIndex = 9
        Me.txtPhone.WaterMarkText = ""
        '
        'txtEmail
        '
        Me.txtEmail.BackColor = System.Drawing.Color.LightGray
        Me.txtEmail.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtEmail.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.txtEmail.Location = New System.Drawing.Point(255, 273)
        Me.txtEmail.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.ReadOnly = False
        Me.txtEmail.ShowCloseIcon = False
        Me.txtEmail.ShowSearchIcon = False
        Me.txtEmail.Size = New System.Drawing.Size(415, 38)
        Me.txtEmail.TabIndex = 8
        Me.txtEmail.Tag = "S"
        Me.txtEmail.WaterMarkText = ""
        '
        'lblVGroup
        '
        Me.lblVGroup.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVGroup.Location = New System.Drawing.Point(469, 119)
        Me.lblVGroup.Margin = New System.Windows.Forms.Padding(8, 0, 4, 0)
        Me.lblVGroup.Name = "lblVGroup"
        Me.lblVGroup.Padding = New System.Windows.Forms.Padding(2)
        Me.lblVGroup.Size = New System.Drawing.Size(206, 34)
        Me.lblVGroup.TabIndex = 47
        Me.lblVGroup.Text = "Group Name"
        '
        'lblVDisplayname
        '
        Me.lblVDisplayname.AutoEllipsis = True
        Me.lblVDisplayname.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVDisplayname.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblVDisplayname.Location = New System.Drawing.Point(248, 119)
        Me.lblVDisplayname.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblVDisplayname.Name = "lblVDisplayname"
        Me.lblVDisplayname.Padding = New System.Windows.Forms.Padding(2)
        Me.lblVDisplayname.Size = New System.Drawing.Size(206, 34)
        Me.lblVDisplayname.TabIndex = 46
        Me.lblVDisplayname.Text = "Display"
        '
        'lblWindowView
        '
        Me.lblWindowView.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.lblWindowView.Location = New System.Drawing.Point(24, 615)
        Me.lblWindowView.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblWindowView.Name = "lblWindowView"
        Me.lblWindowView.Size = New System.Drawing.Size(128, 20)
        Me.lblWindowView.TabIndex = 51
        Me.lblWindowView.Text = "Window Mode"
        '
        'chkShowPhoto
        '
        Me.chkShowPhoto.AutoSize = True
        Me.chkShowPhoto.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.chkShowPhoto.Location = New System.Drawing.Point(24, 450)
        Me.chkShowPhoto.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkShowPhoto.Name = "chkShowPhoto"
        Me.chkShowPhoto.Size = New System.Drawing.Size(319, 29)
        Me.chkShowPhoto.TabIndex = 11
        Me.chkShowPhoto.Text = "Show Profile Picture in Contacts List"
        Me.chkShowPhoto.UseVisualStyleBackColor = True
        '
        'lblChangePassword
        '
        Me.lblChangePassword.AutoSize = True
        Me.lblChangePassword.Font = New System.Drawing.Font("Segoe UI", 7.25!)
        Me.lblChangePassword.Location = New System.Drawing.Point(252, 390)
        Me.lblChangePassword.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblChangePassword.Name = "lblChangePassword"
        Me.lblChangePassword.Size = New System.Drawing.Size(124, 20)
        Me.lblChangePassword.TabIndex = 10
        Me.lblChangePassword.TabStop = True
        Me.lblChangePassword.Text = "Change Password"
        Me.lblChangePassword.Visible = False
        '
        'lblDisplayTitle
        '
        Me.lblDisplayTitle.AutoSize = True
        Me.lblDisplayTitle.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.lblDisplayTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(209, Byte), Integer))
        Me.lblDisplayTitle.Location = New System.Drawing.Point(24, 15)
        Me.lblDisplayTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblDisplayTitle.Name = "lblDisplayTitle"
        Me.lblDisplayTitle.Size = New System.Drawing.Size(176, 31)
        Me.lblDisplayTitle.TabIndex = 17
        Me.lblDisplayTitle.Text = "Display Options"
        '
        'lbldispPhoto
        '
        Me.lbldispPhoto.AutoSize = True
        Me.lbldispPhoto.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.lbldispPhoto.ForeColor = System.Drawing.Color.DarkGray
        Me.lbldispPhoto.Location = New System.Drawing.Point(24, 54)
        Me.lbldispPhoto.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lbldispPhoto.Name = "lbldispPhoto"
        Me.lbldispPhoto.Size = New System.Drawing.Size(115, 25)
        Me.lbldispPhoto.TabIndex = 12
        Me.lbldispPhoto.Text = "Profile Photo"
        '
        'lblPhone
        '
        Me.lblPhone.AutoSize = True
        Me.lblPhone.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.lblPhone.Location = New System.Drawing.Point(250, 317)
        Me.lblPhone.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPhone.Name = "lblPhone"
        Me.lblPhone.Size = New System.Drawing.Size(62, 25)
        Me.lblPhone.TabIndex = 7
        Me.lblPhone.Text = "Phone"
        '
        'lblEmail
        '
        Me.lblEmail.AutoSize = True
        Me.lblEmail.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.lblEmail.Location = New System.Drawing.Point(250, 245)
        Me.lblEmail.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblEmail.Name = "lblEmail"
        Me.lblEmail.Size = New System.Drawing.Size(54, 25)
        Me.lblEmail.TabIndex = 6
        Me.lblEmail.Text = "Email"
        '
        'lblGroup
        '
        Me.lblGroup.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.lblGroup.Location = New System.Drawing.Point(471, 91)
        Me.lblGroup.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblGroup.Name = "lblGroup"
        Me.lblGroup.Size = New System.Drawing.Size(122, 23)
        Me.lblGroup.TabIndex = 1
        Me.lblGroup.Text = "Department"
        '
        'lblDisplayname
        '
        Me.lblDisplayname.AutoSize = True
        Me.lblDisplayname.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.lblDisplayname.Location = New System.Drawing.Point(248, 91)
        Me.lblDisplayname.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblDisplayname.Name = "lblDisplayname"
        Me.lblDisplayname.Size = New System.Drawing.Size(122, 25)
        Me.lblDisplayname.TabIndex = 0
        Me.lblDisplayname.Text = "Display Name"
        '
        'PnlCustomGroup
        '
        Me.PnlCustomGroup.BackColor = System.Drawing.Color.White
        Me.PnlCustomGroup.Controls.Add(Me.PnlBorderCustomgroup)
        Me.PnlCustomGroup.Controls.Add(Me.lblRefreshCusGroup)
        Me.PnlCustomGroup.Controls.Add(Me.picCustomGroupLoad)
        Me.PnlCustomGroup.Controls.Add(Me.lblAddCusGroup)
        Me.PnlCustomGroup.Controls.Add(Me.lblCustomGroup1)
        Me.PnlCustomGroup.Controls.Add(Me.lblCustomGroup2)
        Me.PnlCustomGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlCustomGroup.Location = New System.Drawing.Point(0, 0)
        Me.PnlCustomGroup.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.PnlCustomGroup.Name = "PnlCustomGroup"
        Me.PnlCustomGroup.Size = New System.Drawing.Size(818, 928)
        Me.PnlCustomGroup.TabIndex = 17
        Me.PnlCustomGroup.Visible = False
        '
        'PnlBorderCustomgroup
        '
        Me.PnlBorderCustomgroup.BackColor = System.Drawing.Color.Transparent
        Me.PnlBorderCustomgroup.BorderColor = System.Drawing.Color.LightGray
        Me.PnlBorderCustomgroup.BorderWidth = 1.0!
        Me.PnlBorderCustomgroup.Controls.Add(Me.flpCustomGroup)
        Me.PnlBorderCustomgroup.CornerRadius = 5
        Me.PnlBorderCustomgroup.FillColor = System.Drawing.Color.White
        Me.PnlBorderCustomgroup.HideBottomBorder = False
        Me.PnlBorderCustomgroup.Location = New System.Drawing.Point(29, 111)
        Me.PnlBorderCustomgroup.Name = "PnlBorderCustomgroup"
        Me.PnlBorderCustomgroup.Padding = New System.Windows.Forms.Padding(4)
        Me.PnlBorderCustomgroup.Size = New System.Drawing.Size(650, 334)
        Me.PnlBorderCustomgroup.TabIndex = 50
        '
        'flpCustomGroup
        '
        Me.flpCustomGroup.AutoScroll = True
        Me.flpCustomGroup.BackColor = System.Drawing.Color.White
        Me.flpCustomGroup.BorderColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.flpCustomGroup.CornerRadius = 5
        Me.flpCustomGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.flpCustomGroup.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.flpCustomGroup.Location = New System.Drawing.Point(4, 4)
        Me.flpCustomGroup.Name = "flpCustomGroup"
        Me.flpCustomGroup.Size = New System.Drawing.Size(642, 326)
        Me.flpCustomGroup.TabIndex = 49
        Me.flpCustomGroup.WrapContents = False
        '
        'lblRefreshCusGroup
        '
        Me.lblRefreshCusGroup.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRefreshCusGroup.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRefreshCusGroup.Image = CType(resources.GetObject("lblRefreshCusGroup.Image"), System.Drawing.Image)
        Me.lblRefreshCusGroup.Location = New System.Drawing.Point(585, 62)
        Me.lblRefreshCusGroup.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRefreshCusGroup.Name = "lblRefreshCusGroup"
        Me.lblRefreshCusGroup.Size = New System.Drawing.Size(32, 32)
        Me.lblRefreshCusGroup.TabIndex = 46
        Me.ToolTip1.SetToolTip(Me.lblRefreshCusGroup, "Sync")
        '
        'picCustomGroupLoad
        '
        Me.picCustomGroupLoad.Image = CType(resources.GetObject("picCustomGroupLoad.Image"), System.Drawing.Image)
        Me.picCustomGroupLoad.Location = New System.Drawing.Point(640, 64)
        Me.picCustomGroupLoad.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.picCustomGroupLoad.Name = "picCustomGroupLoad"
        Me.picCustomGroupLoad.Size = New System.Drawing.Size(30, 31)
        Me.picCustomGroupLoad.TabIndex = 45
        Me.picCustomGroupLoad.TabStop = False
        Me.picCustomGroupLoad.Visible = False
        '
        'lblAddCusGroup
        '
        Me.lblAddCusGroup.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAddCusGroup.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAddCusGroup.Image = CType(resources.GetObject("lblAddCusGroup.Image"), System.Drawing.Image)
        Me.lblAddCusGroup.Location = New System.Drawing.Point(530, 62)
        Me.lblAddCusGroup.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblAddCusGroup.Name = "lblAddCusGroup"
        Me.lblAddCusGroup.Size = New System.Drawing.Size(32, 32)
        Me.lblAddCusGroup.TabIndex = 9
        '
        'lblCustomGroup1
        '
        Me.lblCustomGroup1.Cursor = System.Windows.Forms.Cursors.No
        Me.lblCustomGroup1.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.lblCustomGroup1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(209, Byte), Integer))
        Me.lblCustomGroup1.Location = New System.Drawing.Point(24, 15)
        Me.lblCustomGroup1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCustomGroup1.Name = "lblCustomGroup1"
        Me.lblCustomGroup1.Size = New System.Drawing.Size(237, 31)
        Me.lblCustomGroup1.TabIndex = 8
        Me.lblCustomGroup1.Text = "Groups"
        '
        'lblCustomGroup2
        '
        Me.lblCustomGroup2.Font = New System.Drawing.Font("Segoe UI", 8.75!)
        Me.lblCustomGroup2.ForeColor = System.Drawing.Color.Black
        Me.lblCustomGroup2.Image = CType(resources.GetObject("lblCustomGroup2.Image"), System.Drawing.Image)
        Me.lblCustomGroup2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCustomGroup2.Location = New System.Drawing.Point(24, 62)
        Me.lblCustomGroup2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCustomGroup2.Name = "lblCustomGroup2"
        Me.lblCustomGroup2.Size = New System.Drawing.Size(520, 38)
        Me.lblCustomGroup2.TabIndex = 3
        Me.lblCustomGroup2.Text = "         Manage your own group of users for communication"
        Me.lblCustomGroup2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlGeneral
        '
        Me.pnlGeneral.BackColor = System.Drawing.Color.White
        Me.pnlGeneral.Controls.Add(Me.lblGeneralTitle)
        Me.pnlGeneral.Controls.Add(Me.chkGenexit)
        Me.pnlGeneral.Controls.Add(Me.chkGenpopup)
        Me.pnlGeneral.Controls.Add(Me.chkStatusPopup)
        Me.pnlGeneral.Controls.Add(Me.chkSpellCheck)
        Me.pnlGeneral.Controls.Add(Me.chkClickChat)
        Me.pnlGeneral.Controls.Add(Me.chkStartup)
        Me.pnlGeneral.Controls.Add(Me.chkOfflineUser)
        Me.pnlGeneral.Controls.Add(Me.chkSignOut)
        Me.pnlGeneral.Controls.Add(Me.pnlIdleCard)
        Me.pnlGeneral.Controls.Add(Me.lblSoundFiles)
    End Sub

End Class
