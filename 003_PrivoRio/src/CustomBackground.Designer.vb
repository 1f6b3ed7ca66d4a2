<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CustomBackground
    Inherits frmResize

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
        Me.PanelEx1 = New PanelEx()
        Me.lblBGTitle = New OM.Common.DragLabel()
        Me.lblBGClose = New System.Windows.Forms.Label()
        Me.webTheme = New WebBrowserEx()
        Me.PanelEx1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelEx1
        '
        Me.PanelEx1.BackColor = System.Drawing.Color.White
        Me.PanelEx1.Controls.Add(Me.lblBGTitle)
        Me.PanelEx1.Controls.Add(Me.lblBGClose)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelEx1.Location = New System.Drawing.Point(1, 0)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(658, 40)
        Me.PanelEx1.TabIndex = 2
        '
        'lblBGTitle
        '
        Me.lblBGTitle.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblBGTitle.ContainerForm = Me
        Me.lblBGTitle.CopyTextOnDoubleClick = False
        Me.lblBGTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblBGTitle.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBGTitle.ForeColor = System.Drawing.Color.White
        Me.lblBGTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblBGTitle.Name = "lblBGTitle"
        Me.lblBGTitle.Padding = New System.Windows.Forms.Padding(11, 0, 0, 0)
        Me.lblBGTitle.Size = New System.Drawing.Size(623, 40)
        Me.lblBGTitle.TabIndex = 0
        Me.lblBGTitle.Text = "Chat Appearance"
        Me.lblBGTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBGClose
        '
        Me.lblBGClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblBGClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblBGClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblBGClose.Image = My.Resources.Resources.closegc2
        Me.lblBGClose.Location = New System.Drawing.Point(623, 0)
        Me.lblBGClose.Name = "lblBGClose"
        Me.lblBGClose.Size = New System.Drawing.Size(35, 40)
        Me.lblBGClose.TabIndex = 1
        '
        'webTheme
        '
        Me.webTheme.AllowWebBrowserDrop = False
        Me.webTheme.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webTheme.IsWebBrowserContextMenuEnabled = False
        Me.webTheme.Location = New System.Drawing.Point(1, 40)
        Me.webTheme.Name = "webTheme"
        Me.webTheme.Size = New System.Drawing.Size(658, 513)
        Me.webTheme.TabIndex = 3
        Me.webTheme.WebBrowserShortcutsEnabled = False
        '
        'CustomBackground
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(660, 554)
        Me.Controls.Add(Me.webTheme)
        Me.Controls.Add(Me.PanelEx1)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.MinimumSize = New System.Drawing.Size(660, 530)
        Me.Name = "CustomBackground"
        Me.Padding = New System.Windows.Forms.Padding(1, 0, 1, 1)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CustomBackground"
        Me.PanelEx1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PanelEx1 As PanelEx
    Friend WithEvents lblBGTitle As OM.Common.DragLabel
    Friend WithEvents lblBGClose As System.Windows.Forms.Label
    Friend WithEvents webTheme As WebBrowserEx
End Class
