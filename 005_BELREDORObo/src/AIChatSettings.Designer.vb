<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AIChatSettings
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
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AIChatSettings))
        Me.pnlSettings = New System.Windows.Forms.Panel()
        Me.webSettings = New OM.Common.WebBrowserEx()
        Me.pnlTitlebar.SuspendLayout()
        Me.pnlSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(261, 30)
        Me.lblTitle.Text = "Assistant Settings"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(301, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(326, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = Global.BELREDOR.Obo.My.Resources.Resources.ai_22
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(351, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(2, 0)
        Me.pnlTitlebar.Size = New System.Drawing.Size(401, 30)
        '
        'pnlSettings
        '
        Me.pnlSettings.BackColor = System.Drawing.Color.White
        Me.pnlSettings.Controls.Add(Me.webSettings)
        Me.pnlSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSettings.Location = New System.Drawing.Point(2, 30)
        Me.pnlSettings.Name = "pnlSettings"
        Me.pnlSettings.Size = New System.Drawing.Size(401, 578)
        Me.pnlSettings.TabIndex = 16
        '
        'webSettings
        '
        Me.webSettings.AllowWebBrowserDrop = False
        Me.webSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webSettings.IsWebBrowserContextMenuEnabled = False
        Me.webSettings.Location = New System.Drawing.Point(0, 0)
        Me.webSettings.Name = "webSettings"
        Me.webSettings.ScriptErrorsSuppressed = True
        Me.webSettings.Size = New System.Drawing.Size(401, 578)
        Me.webSettings.TabIndex = 0
        '
        'AIChatSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(405, 605)
        Me.Controls.Add(Me.pnlSettings)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AIChatSettings"
        Me.Padding = New System.Windows.Forms.Padding(2, 0, 2, 2)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "AI Assistant Settings"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlSettings, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlSettings.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlSettings As System.Windows.Forms.Panel
    Friend WithEvents webSettings As OM.Common.WebBrowserEx
End Class
