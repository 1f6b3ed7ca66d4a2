<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChooseTheme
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
        Me.components = New System.ComponentModel.Container()
        Me.webTheme = New OM.Common.WebBrowserEx()
        Me.PanelEx1 = New PrivoRio.PanelEx()
        Me.lblTitle = New OM.Common.DragLabel()
        Me.lblClose = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.PanelEx1.SuspendLayout()
        Me.SuspendLayout()
        '
        'webTheme
        '
        Me.webTheme.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webTheme.Location = New System.Drawing.Point(1, 41)
        Me.webTheme.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webTheme.Name = "webTheme"
        Me.webTheme.Size = New System.Drawing.Size(365, 245)
        Me.webTheme.TabIndex = 0
        '
        'PanelEx1
        '
        Me.PanelEx1.BackColor = System.Drawing.Color.White
        Me.PanelEx1.Controls.Add(Me.lblTitle)
        Me.PanelEx1.Controls.Add(Me.lblClose)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelEx1.Location = New System.Drawing.Point(1, 1)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(365, 40)
        Me.PanelEx1.TabIndex = 1
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.CopyTextOnDoubleClick = False
        Me.lblTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Padding = New System.Windows.Forms.Padding(11, 0, 0, 0)
        Me.lblTitle.Size = New System.Drawing.Size(330, 40)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "Pick a image for conversation"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblClose
        '
        Me.lblClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblClose.Image = My.Resources.Resources.closegc
        Me.lblClose.Location = New System.Drawing.Point(330, 0)
        Me.lblClose.Name = "lblClose"
        Me.lblClose.Size = New System.Drawing.Size(35, 40)
        Me.lblClose.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.lblClose, "Close")
        '
        'ChooseTheme
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(367, 287)
        Me.Controls.Add(Me.webTheme)
        Me.Controls.Add(Me.PanelEx1)
        Me.Name = "ChooseTheme"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "ChooseTheme"
        Me.PanelEx1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents webTheme As OM.Common.WebBrowserEx
    Friend WithEvents PanelEx1 As PrivoRio.PanelEx
    Friend WithEvents lblClose As System.Windows.Forms.Label
    Friend WithEvents lblTitle As OM.Common.DragLabel
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
