<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Information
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
        Me.pnlTitle = New System.Windows.Forms.Panel()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblTitleI = New System.Windows.Forms.Label()
        Me.lblIamgeI = New System.Windows.Forms.Label()
        Me.pnlLine1 = New System.Windows.Forms.Panel()
        Me.pnlRegis = New System.Windows.Forms.Panel()
        Me.lblCompanyName = New System.Windows.Forms.Label()
        Me.lblReg1 = New System.Windows.Forms.Label()
        Me.pnlCenter = New System.Windows.Forms.Panel()
        Me.lblWebsite = New System.Windows.Forms.Label()
        Me.PnlLine2 = New System.Windows.Forms.Panel()
        Me.lnkLog = New System.Windows.Forms.LinkLabel()
        Me.lnkRecommendUS = New System.Windows.Forms.LinkLabel()
        Me.lblHelp = New System.Windows.Forms.LinkLabel()
        Me.lblCheckForUpdates = New System.Windows.Forms.LinkLabel()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblInformation = New System.Windows.Forms.Label()
        Me.tlpInformation = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlTitle.SuspendLayout()
        Me.pnlRegis.SuspendLayout()
        Me.pnlCenter.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.tlpInformation.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlTitle
        '
        Me.pnlTitle.Controls.Add(Me.lblVersion)
        Me.pnlTitle.Controls.Add(Me.lblTitleI)
        Me.pnlTitle.Controls.Add(Me.lblIamgeI)
        Me.pnlTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTitle.Location = New System.Drawing.Point(10, 26)
        Me.pnlTitle.Name = "pnlTitle"
        Me.pnlTitle.Size = New System.Drawing.Size(274, 36)
        Me.pnlTitle.TabIndex = 0
        '
        'lblVersion
        '
        Me.lblVersion.AutoEllipsis = True
        Me.lblVersion.BackColor = System.Drawing.Color.Transparent
        Me.lblVersion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblVersion.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersion.Location = New System.Drawing.Point(24, 0)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(250, 36)
        Me.lblVersion.TabIndex = 4
        Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTitleI
        '
        Me.lblTitleI.AutoEllipsis = True
        Me.lblTitleI.BackColor = System.Drawing.Color.Transparent
        Me.lblTitleI.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblTitleI.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitleI.Location = New System.Drawing.Point(24, 0)
        Me.lblTitleI.Name = "lblTitleI"
        Me.lblTitleI.Size = New System.Drawing.Size(250, 36)
        Me.lblTitleI.TabIndex = 3
        Me.lblTitleI.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblIamgeI
        '
        Me.lblIamgeI.AutoEllipsis = True
        Me.lblIamgeI.BackColor = System.Drawing.Color.Transparent
        Me.lblIamgeI.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblIamgeI.Image = My.Resources.Resources.OM_icon
        Me.lblIamgeI.Location = New System.Drawing.Point(0, 0)
        Me.lblIamgeI.Name = "lblIamgeI"
        Me.lblIamgeI.Size = New System.Drawing.Size(24, 36)
        Me.lblIamgeI.TabIndex = 2
        '
        'pnlLine1
        '
        Me.pnlLine1.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlLine1.Location = New System.Drawing.Point(10, 62)
        Me.pnlLine1.Name = "pnlLine1"
        Me.pnlLine1.Size = New System.Drawing.Size(274, 3)
        Me.pnlLine1.TabIndex = 1
        '
        'pnlRegis
        '
        Me.pnlRegis.BackColor = System.Drawing.Color.White
        Me.pnlRegis.Controls.Add(Me.lblCompanyName)
        Me.pnlRegis.Controls.Add(Me.lblReg1)
        Me.pnlRegis.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlRegis.Location = New System.Drawing.Point(10, 65)
        Me.pnlRegis.Name = "pnlRegis"
        Me.pnlRegis.Size = New System.Drawing.Size(274, 52)
        Me.pnlRegis.TabIndex = 2
        '
        'lblCompanyName
        '
        Me.lblCompanyName.AutoEllipsis = True
        Me.lblCompanyName.BackColor = System.Drawing.Color.Transparent
        Me.lblCompanyName.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblCompanyName.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCompanyName.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblCompanyName.Location = New System.Drawing.Point(0, 21)
        Me.lblCompanyName.Name = "lblCompanyName"
        Me.lblCompanyName.Size = New System.Drawing.Size(274, 21)
        Me.lblCompanyName.TabIndex = 6
        Me.lblCompanyName.Text = "Example Corp"
        Me.lblCompanyName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblReg1
        '
        Me.lblReg1.AutoEllipsis = True
        Me.lblReg1.BackColor = System.Drawing.Color.Transparent
        Me.lblReg1.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblReg1.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReg1.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblReg1.Location = New System.Drawing.Point(0, 0)
        Me.lblReg1.Name = "lblReg1"
        Me.lblReg1.Size = New System.Drawing.Size(274, 21)
        Me.lblReg1.TabIndex = 5
        Me.lblReg1.Text = "Registered to:"
        Me.lblReg1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlCenter
        '
        Me.pnlCenter.Controls.Add(Me.lblWebsite)
        Me.pnlCenter.Controls.Add(Me.PnlLine2)
        Me.pnlCenter.Controls.Add(Me.lnkLog)
        Me.pnlCenter.Controls.Add(Me.lnkRecommendUS)
        Me.pnlCenter.Controls.Add(Me.lblHelp)
        Me.pnlCenter.Controls.Add(Me.lblCheckForUpdates)
        Me.pnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCenter.Location = New System.Drawing.Point(10, 117)
        Me.pnlCenter.Name = "pnlCenter"
        Me.pnlCenter.Size = New System.Drawing.Size(274, 213)
        Me.pnlCenter.TabIndex = 3
        '
        'lblWebsite
        '
        Me.lblWebsite.AutoEllipsis = True
        Me.lblWebsite.BackColor = System.Drawing.Color.Transparent
        Me.lblWebsite.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblWebsite.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblWebsite.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWebsite.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblWebsite.Location = New System.Drawing.Point(0, 88)
        Me.lblWebsite.Name = "lblWebsite"
        Me.lblWebsite.Size = New System.Drawing.Size(274, 21)
        Me.lblWebsite.TabIndex = 6
        Me.lblWebsite.Text = "www.vendor-site.example"
        Me.lblWebsite.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PnlLine2
        '
        Me.PnlLine2.Dock = System.Windows.Forms.DockStyle.Top
        Me.PnlLine2.Location = New System.Drawing.Point(0, 85)
        Me.PnlLine2.Name = "PnlLine2"
        Me.PnlLine2.Size = New System.Drawing.Size(274, 3)
        Me.PnlLine2.TabIndex = 4
        '
        'lnkLog
        '
        Me.lnkLog.AutoEllipsis = True
        Me.lnkLog.Dock = System.Windows.Forms.DockStyle.Top
        Me.lnkLog.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkLog.Location = New System.Drawing.Point(0, 65)
        Me.lnkLog.Name = "lnkLog"
        Me.lnkLog.Size = New System.Drawing.Size(274, 20)
        Me.lnkLog.TabIndex = 7
        Me.lnkLog.TabStop = True
        Me.lnkLog.Text = "Logs"
        '
        'lnkRecommendUS
        '
        Me.lnkRecommendUS.AutoEllipsis = True
        Me.lnkRecommendUS.Dock = System.Windows.Forms.DockStyle.Top
        Me.lnkRecommendUS.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkRecommendUS.Location = New System.Drawing.Point(0, 45)
        Me.lnkRecommendUS.Name = "lnkRecommendUS"
        Me.lnkRecommendUS.Size = New System.Drawing.Size(274, 20)
        Me.lnkRecommendUS.TabIndex = 7
        Me.lnkRecommendUS.TabStop = True
        Me.lnkRecommendUS.Text = "Recommend Us"
        '
        'lblHelp
        '
        Me.lblHelp.AutoEllipsis = True
        Me.lblHelp.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblHelp.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHelp.Location = New System.Drawing.Point(0, 25)
        Me.lblHelp.Name = "lblHelp"
        Me.lblHelp.Size = New System.Drawing.Size(274, 20)
        Me.lblHelp.TabIndex = 1
        Me.lblHelp.TabStop = True
        Me.lblHelp.Text = "Help"
        '
        'lblCheckForUpdates
        '
        Me.lblCheckForUpdates.AutoEllipsis = True
        Me.lblCheckForUpdates.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblCheckForUpdates.Location = New System.Drawing.Point(0, 0)
        Me.lblCheckForUpdates.Name = "lblCheckForUpdates"
        Me.lblCheckForUpdates.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.lblCheckForUpdates.Size = New System.Drawing.Size(274, 25)
        Me.lblCheckForUpdates.TabIndex = 8
        Me.lblCheckForUpdates.TabStop = True
        Me.lblCheckForUpdates.Text = "Update Client From Server"
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.White
        Me.pnlTop.Controls.Add(Me.tlpInformation)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(10, 0)
        Me.pnlTop.MaximumSize = New System.Drawing.Size(0, 26)
        Me.pnlTop.MinimumSize = New System.Drawing.Size(0, 26)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(274, 26)
        Me.pnlTop.TabIndex = 7
        '
        'lblInformation
        '
        Me.lblInformation.AutoSize = True
        Me.lblInformation.BackColor = System.Drawing.Color.Transparent
        Me.lblInformation.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInformation.ForeColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(159, Byte), Integer), CType(CType(213, Byte), Integer))
        Me.lblInformation.Location = New System.Drawing.Point(3, 0)
        Me.lblInformation.Name = "lblInformation"
        Me.lblInformation.Padding = New System.Windows.Forms.Padding(5, 5, 0, 5)
        Me.lblInformation.Size = New System.Drawing.Size(87, 26)
        Me.lblInformation.TabIndex = 6
        Me.lblInformation.Text = "Information"
        Me.lblInformation.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tlpInformation
        '
        Me.tlpInformation.AutoSize = True
        Me.tlpInformation.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpInformation.ColumnCount = 1
        Me.tlpInformation.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50!))
        Me.tlpInformation.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50!))
        Me.tlpInformation.Controls.Add(Me.lblInformation, 0, 0)
        Me.tlpInformation.Dock = System.Windows.Forms.DockStyle.Right
        Me.tlpInformation.Location = New System.Drawing.Point(181, 0)
        Me.tlpInformation.Name = "tlpInformation"
        Me.tlpInformation.RowCount = 1
        Me.tlpInformation.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50!))
        Me.tlpInformation.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50!))
        Me.tlpInformation.Size = New System.Drawing.Size(93, 26)
        Me.tlpInformation.TabIndex = 7
        '
        'Information
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(284, 330)
        Me.Controls.Add(Me.pnlCenter)
        Me.Controls.Add(Me.pnlRegis)
        Me.Controls.Add(Me.pnlLine1)
        Me.Controls.Add(Me.pnlTitle)
        Me.Controls.Add(Me.pnlTop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "Information"
        Me.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.ShowInTaskbar = False
        Me.Text = "Information"
        Me.pnlTitle.ResumeLayout(False)
        Me.pnlRegis.ResumeLayout(False)
        Me.pnlCenter.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        Me.tlpInformation.ResumeLayout(False)
        Me.tlpInformation.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlTitle As System.Windows.Forms.Panel
    Friend WithEvents lblTitleI As System.Windows.Forms.Label
    Friend WithEvents lblIamgeI As System.Windows.Forms.Label
    Friend WithEvents pnlLine1 As System.Windows.Forms.Panel
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents pnlRegis As System.Windows.Forms.Panel
    Friend WithEvents lblCompanyName As System.Windows.Forms.Label
    Friend WithEvents lblReg1 As System.Windows.Forms.Label
    Friend WithEvents pnlCenter As System.Windows.Forms.Panel
    Friend WithEvents lblWebsite As System.Windows.Forms.Label
    Friend WithEvents PnlLine2 As System.Windows.Forms.Panel
    Friend WithEvents lblHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents lblInformation As System.Windows.Forms.Label
    Friend WithEvents lnkRecommendUS As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkLog As System.Windows.Forms.LinkLabel
    Friend WithEvents lblCheckForUpdates As System.Windows.Forms.LinkLabel
    Friend WithEvents tlpInformation As System.Windows.Forms.TableLayoutPanel
End Class
