<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChat
    Inherits ChatMaster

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmChat))
        Me.imglistclose = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlChatTool.SuspendLayout()
        Me.ChatPanel.SuspendLayout()
        CType(Me.picFileSend, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSnip, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlTitlebar.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlReceive
        '
        Me.pnlReceive.Size = New System.Drawing.Size(603, 260)
        '
        'pnlChatTool
        '
        Me.pnlChatTool.Location = New System.Drawing.Point(0, 260)
        Me.pnlChatTool.Padding = New System.Windows.Forms.Padding(2, 8, 3, 4)
        Me.pnlChatTool.Size = New System.Drawing.Size(603, 30)
        '
        'ChatPanel
        '
        Me.ChatPanel.Size = New System.Drawing.Size(603, 394)
        '
        'pnlChatToolContainer
        '
        Me.pnlChatToolContainer.Location = New System.Drawing.Point(2, 8)
        Me.pnlChatToolContainer.Size = New System.Drawing.Size(598, 18)
        '
        'SplitterEX1
        '
        Me.SplitterEX1.Location = New System.Drawing.Point(0, 290)
        Me.SplitterEX1.Size = New System.Drawing.Size(603, 5)
        '
        'lblnotifyRemind
        '
        Me.lblnotifyRemind.Location = New System.Drawing.Point(2, 8)
        '
        'pnlSendContainer
        '
        Me.pnlSendContainer.Location = New System.Drawing.Point(0, 295)
        Me.pnlSendContainer.Size = New System.Drawing.Size(603, 99)
        '
        'lblTitle
        '
        Me.lblTitle.Size = New System.Drawing.Size(463, 25)
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(503, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(528, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = CType(resources.GetObject("lblOMicon.Image"), System.Drawing.Image)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(553, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Size = New System.Drawing.Size(603, 25)
        '
        'imglistclose
        '
        Me.imglistclose.ImageStream = CType(resources.GetObject("imglistclose.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imglistclose.TransparentColor = System.Drawing.Color.Transparent
        Me.imglistclose.Images.SetKeyName(0, "close.png")
        '
        'frmChat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(613, 424)
        Me.MaximumSize = New System.Drawing.Size(1366, 728)
        Me.Name = "frmChat"
        Me.Text = "frmC"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.ChatPanel, 0)
        Me.pnlChatTool.ResumeLayout(False)
        Me.pnlChatTool.PerformLayout()
        Me.ChatPanel.ResumeLayout(False)
        CType(Me.picFileSend, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSnip, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlTitlebar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents imglistclose As System.Windows.Forms.ImageList
End Class
