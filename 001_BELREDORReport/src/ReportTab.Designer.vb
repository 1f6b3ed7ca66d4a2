<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReportTab
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.pnlTab = New System.Windows.Forms.Panel()
        Me.lblMyWorkTime = New System.Windows.Forms.Label()
        Me.lblAllWorkTime = New System.Windows.Forms.Label()
        Me.lblMyChat = New System.Windows.Forms.Label()
        Me.lblAllChats = New System.Windows.Forms.Label()
        Me.pnlTab.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlTab
        '
        Me.pnlTab.BackColor = System.Drawing.Color.White
        Me.pnlTab.Controls.Add(Me.lblMyWorkTime)
        Me.pnlTab.Controls.Add(Me.lblAllWorkTime)
        Me.pnlTab.Controls.Add(Me.lblMyChat)
        Me.pnlTab.Controls.Add(Me.lblAllChats)
        Me.pnlTab.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlTab.Location = New System.Drawing.Point(0, 0)
        Me.pnlTab.Name = "pnlTab"
        Me.pnlTab.Size = New System.Drawing.Size(462, 41)
        Me.pnlTab.TabIndex = 81
        '
        'lblMyWorkTime
        '
        Me.lblMyWorkTime.AutoSize = True
        Me.lblMyWorkTime.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblMyWorkTime.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblMyWorkTime.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMyWorkTime.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblMyWorkTime.Location = New System.Drawing.Point(258, 0)
        Me.lblMyWorkTime.Name = "lblMyWorkTime"
        Me.lblMyWorkTime.Padding = New System.Windows.Forms.Padding(12, 6, 12, 3)
        Me.lblMyWorkTime.Size = New System.Drawing.Size(108, 26)
        Me.lblMyWorkTime.TabIndex = 81
        Me.lblMyWorkTime.Text = "My WorkTime"
        Me.lblMyWorkTime.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblAllWorkTime
        '
        Me.lblAllWorkTime.AutoSize = True
        Me.lblAllWorkTime.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAllWorkTime.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblAllWorkTime.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAllWorkTime.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblAllWorkTime.Location = New System.Drawing.Point(154, 0)
        Me.lblAllWorkTime.Name = "lblAllWorkTime"
        Me.lblAllWorkTime.Padding = New System.Windows.Forms.Padding(12, 6, 12, 3)
        Me.lblAllWorkTime.Size = New System.Drawing.Size(104, 26)
        Me.lblAllWorkTime.TabIndex = 80
        Me.lblAllWorkTime.Text = "All WorkTime"
        Me.lblAllWorkTime.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblMyChat
        '
        Me.lblMyChat.AutoSize = True
        Me.lblMyChat.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblMyChat.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblMyChat.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMyChat.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(85, Byte), Integer))
        Me.lblMyChat.Location = New System.Drawing.Point(78, 0)
        Me.lblMyChat.Name = "lblMyChat"
        Me.lblMyChat.Padding = New System.Windows.Forms.Padding(12, 6, 12, 3)
        Me.lblMyChat.Size = New System.Drawing.Size(76, 26)
        Me.lblMyChat.TabIndex = 0
        Me.lblMyChat.Text = "My Chat"
        Me.lblMyChat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblAllChats
        '
        Me.lblAllChats.AutoSize = True
        Me.lblAllChats.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAllChats.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblAllChats.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAllChats.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.lblAllChats.Location = New System.Drawing.Point(0, 0)
        Me.lblAllChats.Name = "lblAllChats"
        Me.lblAllChats.Padding = New System.Windows.Forms.Padding(12, 6, 12, 3)
        Me.lblAllChats.Size = New System.Drawing.Size(78, 26)
        Me.lblAllChats.TabIndex = 0
        Me.lblAllChats.Text = "All Chats"
        Me.lblAllChats.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ReportTab
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlTab)
        Me.Name = "ReportTab"
        Me.Size = New System.Drawing.Size(462, 41)
        Me.pnlTab.ResumeLayout(False)
        Me.pnlTab.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlTab As System.Windows.Forms.Panel
    Friend WithEvents lblAllWorkTime As System.Windows.Forms.Label
    Friend WithEvents lblMyChat As System.Windows.Forms.Label
    Friend WithEvents lblAllChats As System.Windows.Forms.Label
    Friend WithEvents lblMyWorkTime As System.Windows.Forms.Label

End Class
