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
        Me.webLog = New System.Windows.Forms.WebBrowser()
        Me.pnlContent = New System.Windows.Forms.Panel()
        Me.lblCLLoading = New OM.Common.LoadingPill()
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
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.picImage = New System.Windows.Forms.PictureBox()
        Me.lblEmpty = New System.Windows.Forms.Label()
        Me.lblBack = New OM.Common.LabelEx(Me.components)
        Me.lblFilesOnly = New OM.Common.LabelEx(Me.components)
        Me.lblRefresh = New OM.Common.LabelEx(Me.components)
        Me.lblClose = New OM.Common.LabelEx(Me.components)
        Me.pnlContent.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.mnuViewLog.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        CType(Me.picImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'webLog
        '
        Me.webLog.AllowNavigation = False
        Me.webLog.AllowWebBrowserDrop = False
        Me.webLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webLog.IsWebBrowserContextMenuEnabled = False
        Me.webLog.Location = New System.Drawing.Point(10, 0)
        Me.webLog.MinimumSize = New System.Drawing.Size(23, 26)
        Me.webLog.Name = "webLog"
        Me.webLog.ScriptErrorsSuppressed = True
        Me.webLog.Size = New System.Drawing.Size(1073, 651)
        Me.webLog.TabIndex = 73
        Me.webLog.WebBrowserShortcutsEnabled = False
        '
        'pnlContent
        '
        Me.pnlContent.BackColor = System.Drawing.Color.White
        Me.pnlContent.Controls.Add(Me.lblCLLoading)
        Me.pnlContent.Controls.Add(Me.lblCLFailure)
        Me.pnlContent.Controls.Add(Me.webLog)
        Me.pnlContent.Controls.Add(Me.pnlBottom)
        Me.pnlContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContent.Location = New System.Drawing.Point(0, 62)
        Me.pnlContent.Name = "pnlContent"
        Me.pnlContent.Padding = New System.Windows.Forms.Padding(10, 0, 10, 10)
        Me.pnlContent.Size = New System.Drawing.Size(1093, 701)
        Me.pnlContent.TabIndex = 75
        '
        'lblCLLoading
        '
        Me.lblCLLoading.Name = "lblCLLoading"
        Me.lblCLLoading.Placement = OM.Common.LoadingPill.PillPlacement.Center
        Me.lblCLLoading.TabIndex = 75
        Me.lblCLLoading.Text = "Loading..."
        Me.lblCLLoading.Visible = False
        '
        'lblCLFailure
        '
        Me.lblCLFailure.AutoSize = True
        Me.lblCLFailure.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCLFailure.Location = New System.Drawing.Point(12, 11)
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
        Me.pnlBottom.Location = New System.Drawing.Point(10, 651)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Padding = New System.Windows.Forms.Padding(3, 3, 3, 12)
        Me.pnlBottom.Size = New System.Drawing.Size(1073, 40)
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
        Me.Panel1.Location = New System.Drawing.Point(782, 3)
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
        Me.lblTitle.AutoEllipsis = True
        Me.lblTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(77, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(707, 31)
        Me.lblTitle.TabIndex = 76
        Me.lblTitle.Text = "Chat History Log"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'mnuViewLog
        '
        Me.mnuViewLog.ImageScalingSize = New System.Drawing.Size(24, 24)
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
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.lblTitle)
        Me.pnlTop.Controls.Add(Me.picImage)
        Me.pnlTop.Controls.Add(Me.lblBack)
        Me.pnlTop.Controls.Add(Me.lblEmpty)
        Me.pnlTop.Controls.Add(Me.lblFilesOnly)
        Me.pnlTop.Controls.Add(Me.lblRefresh)
        Me.pnlTop.Controls.Add(Me.lblClose)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 10)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Padding = New System.Windows.Forms.Padding(0)
        Me.pnlTop.Size = New System.Drawing.Size(1093, 52)
        Me.pnlTop.TabIndex = 77
        '
        'picImage
        '
        Me.picImage.Dock = System.Windows.Forms.DockStyle.Left
        Me.picImage.Location = New System.Drawing.Point(46, 0)
        Me.picImage.Name = "picImage"
        Me.picImage.Size = New System.Drawing.Size(31, 31)
        Me.picImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picImage.TabIndex = 80
        Me.picImage.TabStop = False
        Me.picImage.Visible = False
        '
        'lblEmpty
        '
        Me.lblEmpty.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblEmpty.Location = New System.Drawing.Point(784, 0)
        Me.lblEmpty.Name = "lblEmpty"
        Me.lblEmpty.Size = New System.Drawing.Size(193, 31)
        Me.lblEmpty.TabIndex = 82
        '
        'lblBack
        '
        Me.lblBack.BackColor = System.Drawing.Color.White
        Me.lblBack.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblBack.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblBack.Image = My.Resources.Resources.arrow_back3
        Me.lblBack.IsSelected = False
        Me.lblBack.Location = New System.Drawing.Point(0, 0)
        Me.lblBack.Name = "lblBack"
        Me.lblBack.NormalImg = Nothing
        Me.lblBack.SelectedImg = Nothing
        Me.lblBack.Size = New System.Drawing.Size(46, 31)
        Me.lblBack.TabIndex = 77
        Me.lblBack.Visible = False
        '
        'lblFilesOnly
        '
        Me.lblFilesOnly.BackColor = System.Drawing.Color.White
        Me.lblFilesOnly.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFilesOnly.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblFilesOnly.Image = My.Resources.Resources.document_20
        Me.lblFilesOnly.IsSelected = False
        Me.lblFilesOnly.Location = New System.Drawing.Point(977, 0)
        Me.lblFilesOnly.Name = "lblFilesOnly"
        Me.lblFilesOnly.NormalImg = My.Resources.Resources.document_20
        Me.lblFilesOnly.SelectedImg = My.Resources.Resources.document_20_w
        Me.lblFilesOnly.Size = New System.Drawing.Size(36, 31)
        Me.lblFilesOnly.TabIndex = 84
        Me.ToolTip1.SetToolTip(Me.lblFilesOnly, "Files Only")
        Me.lblFilesOnly.Visible = False
        '
        'lblRefresh
        '
        Me.lblRefresh.BackColor = System.Drawing.Color.White
        Me.lblRefresh.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRefresh.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblRefresh.Image = My.Resources.Resources.refresh_20
        Me.lblRefresh.IsSelected = False
        Me.lblRefresh.Location = New System.Drawing.Point(1013, 0)
        Me.lblRefresh.Name = "lblRefresh"
        Me.lblRefresh.NormalImg = Nothing
        Me.lblRefresh.SelectedImg = Nothing
        Me.lblRefresh.Size = New System.Drawing.Size(36, 31)
        Me.lblRefresh.TabIndex = 83
        Me.ToolTip1.SetToolTip(Me.lblRefresh, "Refresh")
        Me.lblRefresh.Visible = False
        '
        'lblClose
        '
        Me.lblClose.BackColor = System.Drawing.Color.White
        Me.lblClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblClose.Image = My.Resources.Resources.close_18
        Me.lblClose.IsSelected = False
        Me.lblClose.Location = New System.Drawing.Point(1049, 0)
        Me.lblClose.Name = "lblClose"
        Me.lblClose.NormalImg = Nothing
        Me.lblClose.SelectedImg = Nothing
        Me.lblClose.Size = New System.Drawing.Size(36, 31)
        Me.lblClose.TabIndex = 78
        Me.ToolTip1.SetToolTip(Me.lblClose, "Close")
        Me.lblClose.Visible = False
        '
        'CentralLog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(1093, 750)
        Me.Controls.Add(Me.pnlContent)
        Me.Controls.Add(Me.pnlTop)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "CentralLog"
        Me.Padding = New System.Windows.Forms.Padding(0, 10, 0, 0)
        Me.Text = "CentralLog"
        Me.pnlContent.ResumeLayout(False)
        Me.pnlContent.PerformLayout()
        Me.pnlBottom.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.mnuViewLog.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        CType(Me.picImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents webLog As System.Windows.Forms.WebBrowser
    Friend WithEvents pnlContent As System.Windows.Forms.Panel
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lblCLFailure As System.Windows.Forms.Label
    Friend WithEvents lblCLLoading As OM.Common.LoadingPill
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblSearchCount As System.Windows.Forms.Label
    Friend WithEvents txtSearchLog As System.Windows.Forms.TextBox
    Friend WithEvents lblCloseSearch As System.Windows.Forms.Label
    Friend WithEvents lblSearchUp As System.Windows.Forms.Label
    Friend WithEvents lblSearchDown As System.Windows.Forms.Label
    Friend WithEvents lblSearchLog As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents mnuViewLog As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCopyViewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSelectAllViewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents lblBack As OM.Common.LabelEx
    Friend WithEvents lblClose As OM.Common.LabelEx
    Friend WithEvents picImage As System.Windows.Forms.PictureBox
    Friend WithEvents lblEmpty As System.Windows.Forms.Label
    Friend WithEvents lblRefresh As OM.Common.LabelEx
    Friend WithEvents lblFilesOnly As OM.Common.LabelEx
End Class
