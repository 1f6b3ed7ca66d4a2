<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DriveFilesChooser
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
        Me.webDriveFile = New OM.Common.WebBrowserEx()
        Me.SuspendLayout()
        '
        'webDriveFile
        '
        Me.webDriveFile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webDriveFile.Location = New System.Drawing.Point(0, 0)
        Me.webDriveFile.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webDriveFile.Name = "webDriveFile"
        Me.webDriveFile.Size = New System.Drawing.Size(622, 302)
        Me.webDriveFile.TabIndex = 0
        '
        'DriveFilesChooser
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(622, 302)
        Me.Controls.Add(Me.webDriveFile)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "DriveFilesChooser"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "SharedFiles"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents webDriveFile As WebBrowserEx
End Class
