<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WorkflowList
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
        Me.webWorkflow = New OM.Common.WebBrowserEx()
        Me.mnuWorkflow = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSync = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWorkflow.SuspendLayout()
        Me.SuspendLayout()
        '
        'webWorkflow
        '
        Me.webWorkflow.AllowWebBrowserDrop = False
        Me.webWorkflow.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webWorkflow.IsWebBrowserContextMenuEnabled = False
        Me.webWorkflow.Location = New System.Drawing.Point(0, 0)
        Me.webWorkflow.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webWorkflow.Name = "webWorkflow"
        Me.webWorkflow.ScriptErrorsSuppressed = True
        Me.webWorkflow.Size = New System.Drawing.Size(336, 312)
        Me.webWorkflow.TabIndex = 4
        '
        'mnuWorkflow
        '
        Me.mnuWorkflow.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuWorkflow.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRefresh, Me.mnuSync})
        Me.mnuWorkflow.Name = "mnuReminder"
        Me.mnuWorkflow.ShowImageMargin = False
        Me.mnuWorkflow.Size = New System.Drawing.Size(128, 70)
        '
        'mnuRefresh
        '
        Me.mnuRefresh.Name = "mnuRefresh"
        Me.mnuRefresh.Size = New System.Drawing.Size(127, 22)
        Me.mnuRefresh.Text = "Refresh"
        '
        'mnuSync
        '
        Me.mnuSync.Name = "mnuSync"
        Me.mnuSync.Size = New System.Drawing.Size(127, 22)
        Me.mnuSync.Text = "Sync"
        '
        'WorkflowList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(336, 312)
        Me.Controls.Add(Me.webWorkflow)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "WorkflowList"
        Me.Text = "WorkflowList"
        Me.mnuWorkflow.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents webWorkflow As OM.Common.WebBrowserEx
    Friend WithEvents mnuWorkflow As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuRefresh As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSync As System.Windows.Forms.ToolStripMenuItem
End Class
