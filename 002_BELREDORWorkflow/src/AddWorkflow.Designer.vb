<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AddWorkflow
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
        Me.webWorkflow = New OM.Common.WebBrowserEx()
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
        Me.webWorkflow.Size = New System.Drawing.Size(284, 261)
        Me.webWorkflow.TabIndex = 3
        '
        'AddWorkflow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 261)
        Me.Controls.Add(Me.webWorkflow)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "AddWorkflow"
        Me.Text = "AddWorkflow"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents webWorkflow As OM.Common.WebBrowserEx
End Class
