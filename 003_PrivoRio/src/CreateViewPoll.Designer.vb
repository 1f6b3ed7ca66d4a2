<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CreateViewPoll
    Inherits OM.Plugin.Details

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CreateViewPoll))
        Me.webPoll = New OM.Common.WebBrowserEx()
        Me.pnlTitlebar.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(552, 25)
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(592, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(617, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = CType(resources.GetObject("lblOMicon.Image"), System.Drawing.Image)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(642, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(1, 1)
        Me.pnlTitlebar.Size = New System.Drawing.Size(692, 25)
        '
        'webPoll
        '
        Me.webPoll.AllowWebBrowserDrop = False
        Me.webPoll.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webPoll.IsWebBrowserContextMenuEnabled = False
        Me.webPoll.Location = New System.Drawing.Point(1, 26)
        Me.webPoll.MinimumSize = New System.Drawing.Size(23, 23)
        Me.webPoll.Name = "webPoll"
        Me.webPoll.ScriptErrorsSuppressed = True
        Me.webPoll.Size = New System.Drawing.Size(692, 426)
        Me.webPoll.TabIndex = 13
        '
        'CreatePoll
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(694, 453)
        Me.Controls.Add(Me.webPoll)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "CreatePoll"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CreatePoll"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.webPoll, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents webPoll As WebBrowserEx
End Class
