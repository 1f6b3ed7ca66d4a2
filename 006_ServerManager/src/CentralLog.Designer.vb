<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CentralLog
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
        Me.Label9 = New System.Windows.Forms.Label()
        Me.dtpCLTo = New System.Windows.Forms.DateTimePicker()
        Me.dtpCLFrom = New System.Windows.Forms.DateTimePicker()
        Me.cboCLUser = New System.Windows.Forms.ComboBox()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.webLog = New System.Windows.Forms.WebBrowser()
        Me.pnlSearch = New System.Windows.Forms.Panel()
        Me.pnlUserSearch = New System.Windows.Forms.Panel()
        Me.chkFileOnly = New System.Windows.Forms.CheckBox()
        Me.lblPrintLog = New System.Windows.Forms.Label()
        Me.btnCLGo = New System.Windows.Forms.Label()
        Me.pnlChatRoom = New System.Windows.Forms.Panel()
        Me.cboChatRooms = New System.Windows.Forms.ComboBox()
        Me.lblChatroom = New System.Windows.Forms.Label()
        Me.pnlContent = New System.Windows.Forms.Panel()
        Me.lblCLLoading = New System.Windows.Forms.Label()
        Me.lblCLFailure = New System.Windows.Forms.Label()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblSearchCount = New System.Windows.Forms.Label()
        Me.txtSearchLog = New System.Windows.Forms.TextBox()
        Me.lblCloseSearch = New System.Windows.Forms.Label()
        Me.lblSearchUp = New System.Windows.Forms.Label()
        Me.lblSearchDown = New System.Windows.Forms.Label()
        Me.lblSearchLog = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuViewLog = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCopyViewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrint = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSelectAllViewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlSearch.SuspendLayout()
        Me.pnlUserSearch.SuspendLayout()
        Me.pnlChatRoom.SuspendLayout()
        Me.pnlContent.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.mnuViewLog.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(370, 20)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(23, 17)
        Me.Label9.TabIndex = 72
        Me.Label9.Text = "To"
        '
        'dtpCLTo
        '
        Me.dtpCLTo.CustomFormat = "MM/dd/yyyy"
        Me.dtpCLTo.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.dtpCLTo.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpCLTo.Location = New System.Drawing.Point(395, 17)
        Me.dtpCLTo.Name = "dtpCLTo"
        Me.dtpCLTo.Size = New System.Drawing.Size(105, 25)
        Me.dtpCLTo.TabIndex = 71
        '
        'dtpCLFrom
        '
        Me.dtpCLFrom.CustomFormat = "MM/dd/yyyy"
        Me.dtpCLFrom.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpCLFrom.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpCLFrom.Location = New System.Drawing.Point(262, 17)
        Me.dtpCLFrom.Name = "dtpCLFrom"
        Me.dtpCLFrom.Size = New System.Drawing.Size(105, 25)
        Me.dtpCLFrom.TabIndex = 70
        '
        'cboCLUser
        '
        Me.cboCLUser.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCLUser.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboCLUser.FormattingEnabled = True
        Me.cboCLUser.Location = New System.Drawing.Point(43, 16)
        Me.cboCLUser.Name = "cboCLUser"
        Me.cboCLUser.Size = New System.Drawing.Size(212, 25)
        Me.cboCLUser.TabIndex = 68
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUser.Location = New System.Drawing.Point(3, 20)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(38, 17)
        Me.lblUser.TabIndex = 67
        Me.lblUser.Text = "User:"
        Me.lblUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'webLog
        '
        Me.webLog.AllowNavigation = False
        Me.webLog.AllowWebBrowserDrop = False
        Me.webLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webLog.IsWebBrowserContextMenuEnabled = False
        Me.webLog.Location = New System.Drawing.Point(0, 0)
        Me.webLog.MinimumSize = New System.Drawing.Size(23, 26)
        Me.webLog.Name = "webLog"
        Me.webLog.ScriptErrorsSuppressed = True
        Me.webLog.Size = New System.Drawing.Size(1093, 615)
        Me.webLog.TabIndex = 73
        Me.webLog.WebBrowserShortcutsEnabled = False
        '
        'pnlSearch
        '
        Me.pnlSearch.Controls.Add(Me.pnlUserSearch)
        Me.pnlSearch.Controls.Add(Me.pnlChatRoom)
        Me.pnlSearch.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSearch.Location = New System.Drawing.Point(0, 36)
        Me.pnlSearch.Name = "pnlSearch"
        Me.pnlSearch.Size = New System.Drawing.Size(1093, 59)
        Me.pnlSearch.TabIndex = 74
        '
        'pnlUserSearch
        '
        Me.pnlUserSearch.Controls.Add(Me.chkFileOnly)
        Me.pnlUserSearch.Controls.Add(Me.lblPrintLog)
        Me.pnlUserSearch.Controls.Add(Me.btnCLGo)
        Me.pnlUserSearch.Controls.Add(Me.cboCLUser)
        Me.pnlUserSearch.Controls.Add(Me.lblUser)
        Me.pnlUserSearch.Controls.Add(Me.dtpCLFrom)
        Me.pnlUserSearch.Controls.Add(Me.Label9)
        Me.pnlUserSearch.Controls.Add(Me.dtpCLTo)
        Me.pnlUserSearch.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlUserSearch.Location = New System.Drawing.Point(297, 0)
        Me.pnlUserSearch.Name = "pnlUserSearch"
        Me.pnlUserSearch.Size = New System.Drawing.Size(796, 59)
        Me.pnlUserSearch.TabIndex = 77
        '
        'chkFileOnly
        '
        Me.chkFileOnly.AutoSize = True
        Me.chkFileOnly.Location = New System.Drawing.Point(506, 20)
        Me.chkFileOnly.Name = "chkFileOnly"
        Me.chkFileOnly.Size = New System.Drawing.Size(76, 21)
        Me.chkFileOnly.TabIndex = 77
        Me.chkFileOnly.Text = "File Only"
        Me.chkFileOnly.UseVisualStyleBackColor = True
        '
        'lblPrintLog
        '
        Me.lblPrintLog.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPrintLog.BackColor = System.Drawing.Color.Transparent
        Me.lblPrintLog.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblPrintLog.Image = My.Resources.Resources.print2
        Me.lblPrintLog.Location = New System.Drawing.Point(768, 37)
        Me.lblPrintLog.Name = "lblPrintLog"
        Me.lblPrintLog.Size = New System.Drawing.Size(25, 19)
        Me.lblPrintLog.TabIndex = 74
        Me.lblPrintLog.Visible = False
        '
        'btnCLGo
        '
        Me.btnCLGo.BackColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.btnCLGo.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCLGo.Location = New System.Drawing.Point(590, 14)
        Me.btnCLGo.Name = "btnCLGo"
        Me.btnCLGo.Size = New System.Drawing.Size(52, 27)
        Me.btnCLGo.TabIndex = 73
        Me.btnCLGo.Text = "GO"
        Me.btnCLGo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlChatRoom
        '
        Me.pnlChatRoom.Controls.Add(Me.cboChatRooms)
        Me.pnlChatRoom.Controls.Add(Me.lblChatroom)
        Me.pnlChatRoom.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlChatRoom.Location = New System.Drawing.Point(0, 0)
        Me.pnlChatRoom.Name = "pnlChatRoom"
        Me.pnlChatRoom.Size = New System.Drawing.Size(297, 59)
        Me.pnlChatRoom.TabIndex = 76
        Me.pnlChatRoom.Visible = False
        '
        'cboChatRooms
        '
        Me.cboChatRooms.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboChatRooms.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboChatRooms.FormattingEnabled = True
        Me.cboChatRooms.Location = New System.Drawing.Point(82, 16)
        Me.cboChatRooms.Name = "cboChatRooms"
        Me.cboChatRooms.Size = New System.Drawing.Size(212, 25)
        Me.cboChatRooms.TabIndex = 70
        '
        'lblChatroom
        '
        Me.lblChatroom.AutoSize = True
        Me.lblChatroom.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblChatroom.Location = New System.Drawing.Point(5, 23)
        Me.lblChatroom.Name = "lblChatroom"
        Me.lblChatroom.Size = New System.Drawing.Size(76, 17)
        Me.lblChatroom.TabIndex = 69
        Me.lblChatroom.Text = "Chat Room:"
        Me.lblChatroom.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlContent
        '
        Me.pnlContent.Controls.Add(Me.lblCLLoading)
        Me.pnlContent.Controls.Add(Me.lblCLFailure)
        Me.pnlContent.Controls.Add(Me.webLog)
        Me.pnlContent.Controls.Add(Me.pnlBottom)
        Me.pnlContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContent.Location = New System.Drawing.Point(0, 95)
        Me.pnlContent.Name = "pnlContent"
        Me.pnlContent.Size = New System.Drawing.Size(1093, 655)
        Me.pnlContent.TabIndex = 75
        '
        'lblCLLoading
        '
        Me.lblCLLoading.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCLLoading.Location = New System.Drawing.Point(3, 11)
        Me.lblCLLoading.Name = "lblCLLoading"
        Me.lblCLLoading.Size = New System.Drawing.Size(70, 32)
        Me.lblCLLoading.TabIndex = 75
        Me.lblCLLoading.Text = "Loading..."
        Me.lblCLLoading.Visible = False
        '
        'lblCLFailure
        '
        Me.lblCLFailure.AutoSize = True
        Me.lblCLFailure.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCLFailure.Location = New System.Drawing.Point(3, 11)
        Me.lblCLFailure.Name = "lblCLFailure"
        Me.lblCLFailure.Size = New System.Drawing.Size(251, 17)
        Me.lblCLFailure.TabIndex = 74
        Me.lblCLFailure.Text = "There is no history information to display."
        Me.lblCLFailure.Visible = False
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.Color.White
        Me.pnlBottom.Controls.Add(Me.Panel1)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 615)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Padding = New System.Windows.Forms.Padding(3, 3, 3, 12)
        Me.pnlBottom.Size = New System.Drawing.Size(1093, 40)
        Me.pnlBottom.TabIndex = 76
        Me.pnlBottom.Visible = False
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.lblSearchCount)
        Me.Panel1.Controls.Add(Me.txtSearchLog)
        Me.Panel1.Controls.Add(Me.lblCloseSearch)
        Me.Panel1.Controls.Add(Me.lblSearchUp)
        Me.Panel1.Controls.Add(Me.lblSearchDown)
        Me.Panel1.Controls.Add(Me.lblSearchLog)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel1.Location = New System.Drawing.Point(802, 3)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(3, 3, 3, 10)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Padding = New System.Windows.Forms.Padding(1)
        Me.Panel1.Size = New System.Drawing.Size(288, 25)
        Me.Panel1.TabIndex = 14
        '
        'lblSearchCount
        '
        Me.lblSearchCount.AutoSize = True
        Me.lblSearchCount.BackColor = System.Drawing.Color.White
        Me.lblSearchCount.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSearchCount.Location = New System.Drawing.Point(204, 1)
        Me.lblSearchCount.Name = "lblSearchCount"
        Me.lblSearchCount.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.lblSearchCount.Size = New System.Drawing.Size(0, 21)
        Me.lblSearchCount.TabIndex = 5
        Me.lblSearchCount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtSearchLog
        '
        Me.txtSearchLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearchLog.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSearchLog.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSearchLog.ForeColor = System.Drawing.Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(148, Byte), Integer), CType(CType(147, Byte), Integer))
        Me.txtSearchLog.Location = New System.Drawing.Point(31, 3)
        Me.txtSearchLog.Name = "txtSearchLog"
        Me.txtSearchLog.Size = New System.Drawing.Size(172, 18)
        Me.txtSearchLog.TabIndex = 4
        Me.txtSearchLog.Text = "Search"
        '
        'lblCloseSearch
        '
        Me.lblCloseSearch.BackColor = System.Drawing.Color.White
        Me.lblCloseSearch.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblCloseSearch.Image = My.Resources.Resources.closegc
        Me.lblCloseSearch.Location = New System.Drawing.Point(204, 1)
        Me.lblCloseSearch.Name = "lblCloseSearch"
        Me.lblCloseSearch.Size = New System.Drawing.Size(26, 21)
        Me.lblCloseSearch.TabIndex = 2
        '
        'lblSearchUp
        '
        Me.lblSearchUp.BackColor = System.Drawing.Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(233, Byte), Integer))
        Me.lblSearchUp.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSearchUp.Image = My.Resources.Resources.uparrow
        Me.lblSearchUp.Location = New System.Drawing.Point(230, 1)
        Me.lblSearchUp.Name = "lblSearchUp"
        Me.lblSearchUp.Size = New System.Drawing.Size(26, 21)
        Me.lblSearchUp.TabIndex = 2
        '
        'lblSearchDown
        '
        Me.lblSearchDown.BackColor = System.Drawing.Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(233, Byte), Integer))
        Me.lblSearchDown.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSearchDown.Image = My.Resources.Resources.downarrow
        Me.lblSearchDown.Location = New System.Drawing.Point(256, 1)
        Me.lblSearchDown.Name = "lblSearchDown"
        Me.lblSearchDown.Size = New System.Drawing.Size(29, 21)
        Me.lblSearchDown.TabIndex = 1
        '
        'lblSearchLog
        '
        Me.lblSearchLog.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSearchLog.Image = My.Resources.Resources.search1
        Me.lblSearchLog.Location = New System.Drawing.Point(1, 1)
        Me.lblSearchLog.Name = "lblSearchLog"
        Me.lblSearchLog.Size = New System.Drawing.Size(30, 21)
        Me.lblSearchLog.TabIndex = 0
        '
        'lblTitle
        '
        Me.lblTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Padding = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.lblTitle.Size = New System.Drawing.Size(1093, 36)
        Me.lblTitle.TabIndex = 76
        Me.lblTitle.Text = "Chat History Log"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'mnuViewLog
        '
        Me.mnuViewLog.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopyViewLog, Me.mnuPrint, Me.ToolStripSeparator2, Me.mnuSelectAllViewLog})
        Me.mnuViewLog.Name = "mnuChatSend"
        Me.mnuViewLog.Size = New System.Drawing.Size(123, 76)
        '
        'mnuCopyViewLog
        '
        Me.mnuCopyViewLog.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCopyViewLog.Name = "mnuCopyViewLog"
        Me.mnuCopyViewLog.Size = New System.Drawing.Size(122, 22)
        Me.mnuCopyViewLog.Text = "Copy"
        '
        'mnuPrint
        '
        Me.mnuPrint.Name = "mnuPrint"
        Me.mnuPrint.Size = New System.Drawing.Size(122, 22)
        Me.mnuPrint.Text = "Print"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(119, 6)
        '
        'mnuSelectAllViewLog
        '
        Me.mnuSelectAllViewLog.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuSelectAllViewLog.Name = "mnuSelectAllViewLog"
        Me.mnuSelectAllViewLog.Size = New System.Drawing.Size(122, 22)
        Me.mnuSelectAllViewLog.Text = "Select All"
        '
        'CentralLog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(1093, 750)
        Me.Controls.Add(Me.pnlContent)
        Me.Controls.Add(Me.pnlSearch)
        Me.Controls.Add(Me.lblTitle)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "CentralLog"
        Me.Text = "CentralLog"
        Me.pnlSearch.ResumeLayout(False)
        Me.pnlUserSearch.ResumeLayout(False)
        Me.pnlUserSearch.PerformLayout()
        Me.pnlChatRoom.ResumeLayout(False)
        Me.pnlChatRoom.PerformLayout()
        Me.pnlContent.ResumeLayout(False)
        Me.pnlContent.PerformLayout()
        Me.pnlBottom.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.mnuViewLog.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label9 As Label
    Friend WithEvents dtpCLTo As DateTimePicker
    Friend WithEvents dtpCLFrom As DateTimePicker
    Friend WithEvents cboCLUser As ComboBox
    Friend WithEvents lblUser As Label
    Friend WithEvents webLog As WebBrowser
    Friend WithEvents pnlSearch As Panel
    Friend WithEvents pnlContent As Panel
    Friend WithEvents lblTitle As Label
    Friend WithEvents lblCLFailure As Label
    Friend WithEvents lblCLLoading As Label
    Friend WithEvents pnlChatRoom As Panel
    Friend WithEvents cboChatRooms As ComboBox
    Friend WithEvents lblChatroom As Label
    Friend WithEvents pnlUserSearch As Panel
    Friend WithEvents btnCLGo As Label
    Friend WithEvents pnlBottom As Panel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents lblSearchCount As Label
    Friend WithEvents txtSearchLog As TextBox
    Friend WithEvents lblCloseSearch As Label
    Friend WithEvents lblSearchUp As Label
    Friend WithEvents lblSearchDown As Label
    Friend WithEvents lblSearchLog As Label
    Friend WithEvents lblPrintLog As Label
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents mnuViewLog As ContextMenuStrip
    Friend WithEvents mnuCopyViewLog As ToolStripMenuItem
    Friend WithEvents mnuPrint As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents mnuSelectAllViewLog As ToolStripMenuItem
    Friend WithEvents chkFileOnly As CheckBox
End Class
