<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WallImagePopup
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WallImagePopup))
        Me.mnuImage = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCopyImage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveImage = New System.Windows.Forms.ToolStripMenuItem()
        Me.saveImageDialog = New System.Windows.Forms.SaveFileDialog()
        Me.webImage = New PrivoRio.WebBrowserEx()
        Me.pnlTitlebar.SuspendLayout()
        Me.mnuImage.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(558, 25)
        Me.lblTitle.Text = "Wall - Image Preview"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(598, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(623, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.wallnew_16
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(648, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(2, 2)
        Me.pnlTitlebar.Size = New System.Drawing.Size(698, 25)
        '
        'mnuImage
        '
        Me.mnuImage.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopyImage, Me.mnuSaveImage})
        Me.mnuImage.Name = "mnuChatSend"
        Me.mnuImage.Size = New System.Drawing.Size(139, 48)
        '
        'mnuCopyImage
        '
        Me.mnuCopyImage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCopyImage.Name = "mnuCopyImage"
        Me.mnuCopyImage.Size = New System.Drawing.Size(138, 22)
        Me.mnuCopyImage.Text = "Copy Image"
        Me.mnuCopyImage.Visible = False
        '
        'mnuSaveImage
        '
        Me.mnuSaveImage.Name = "mnuSaveImage"
        Me.mnuSaveImage.Size = New System.Drawing.Size(138, 22)
        Me.mnuSaveImage.Text = "Save Image"
        '
        'webImage
        '
        Me.webImage.AllowWebBrowserDrop = False
        Me.webImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webImage.IsWebBrowserContextMenuEnabled = False
        Me.webImage.Location = New System.Drawing.Point(2, 27)
        Me.webImage.MinimumSize = New System.Drawing.Size(23, 23)
        Me.webImage.Name = "webImage"
        Me.webImage.ScriptErrorsSuppressed = True
        Me.webImage.Size = New System.Drawing.Size(698, 525)
        Me.webImage.TabIndex = 18
        Me.webImage.WebBrowserShortcutsEnabled = False
        '
        'WallImagePopup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(702, 554)
        Me.Controls.Add(Me.webImage)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "WallImagePopup"
        Me.Padding = New System.Windows.Forms.Padding(2)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Wall - Image Preview"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.webImage, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.mnuImage.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
