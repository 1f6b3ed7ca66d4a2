<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReportMain
    Inherits OM.Plugin.frmBorder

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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReportMain))
        Me.ReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChatLogReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DailyReportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlExtension = New System.Windows.Forms.Panel()
        Me.pnlTitlebar.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(735, 25)
        Me.lblTitle.Text = "Report - PrivoRio"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(775, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(800, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = Global.BELREDOR.Report.My.Resources.Resources.bar_chart_white_16
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(825, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Size = New System.Drawing.Size(875, 25)
        '
        'ReportToolStripMenuItem
        '
        Me.ReportToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ChatLogReportToolStripMenuItem, Me.DailyReportToolStripMenuItem})
        Me.ReportToolStripMenuItem.Name = "ReportToolStripMenuItem"
        Me.ReportToolStripMenuItem.Size = New System.Drawing.Size(54, 20)
        Me.ReportToolStripMenuItem.Text = "Report"
        '
        'ChatLogReportToolStripMenuItem
        '
        Me.ChatLogReportToolStripMenuItem.Name = "ChatLogReportToolStripMenuItem"
        Me.ChatLogReportToolStripMenuItem.Size = New System.Drawing.Size(176, 22)
        Me.ChatLogReportToolStripMenuItem.Text = "Chat Log Summary"
        '
        'DailyReportToolStripMenuItem
        '
        Me.DailyReportToolStripMenuItem.Name = "DailyReportToolStripMenuItem"
        Me.DailyReportToolStripMenuItem.Size = New System.Drawing.Size(176, 22)
        Me.DailyReportToolStripMenuItem.Text = "Daily Report"
        '
        'pnlExtension
        '
        Me.pnlExtension.BackColor = System.Drawing.Color.White
        Me.pnlExtension.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlExtension.Location = New System.Drawing.Point(0, 25)
        Me.pnlExtension.Name = "pnlExtension"
        Me.pnlExtension.Size = New System.Drawing.Size(875, 728)
        Me.pnlExtension.TabIndex = 3
        '
        'ReportMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(875, 753)
        Me.Controls.Add(Me.pnlExtension)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "ReportMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Main"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlExtension, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
