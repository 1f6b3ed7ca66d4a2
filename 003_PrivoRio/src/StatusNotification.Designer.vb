<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StatusNotification
    Inherits OM.Common.Notification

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
        Me.pnlStatus = New System.Windows.Forms.Panel()
        Me.pnlContent.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlContent
        '
        Me.pnlContent.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.pnlContent.Location = New System.Drawing.Point(6, 0)
        Me.pnlContent.Size = New System.Drawing.Size(264, 25)
        '
        'lblContent
        '
        Me.lblContent.AutoEllipsis = True
        Me.lblContent.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.lblContent.ForeColor = System.Drawing.Color.White
        Me.lblContent.Size = New System.Drawing.Size(264, 25)
        '
        'pnlStatus
        '
        Me.pnlStatus.BackColor = System.Drawing.Color.Silver
        Me.pnlStatus.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlStatus.Location = New System.Drawing.Point(0, 0)
        Me.pnlStatus.Name = "pnlStatus"
        Me.pnlStatus.Size = New System.Drawing.Size(6, 25)
        Me.pnlStatus.TabIndex = 7
        '
        'StatusNotification
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(270, 25)
        Me.Controls.Add(Me.pnlStatus)
        Me.Name = "StatusNotification"
        Me.Controls.SetChildIndex(Me.pnlStatus, 0)
        Me.Controls.SetChildIndex(Me.pnlContent, 0)
        Me.pnlContent.ResumeLayout(False)
        Me.pnlContent.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlStatus As Panel
End Class
