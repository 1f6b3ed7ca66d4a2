<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class DeviceInfo
    Inherits System.Windows.Forms.UserControl

    'Control overrides dispose to clean up the component list.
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblHostIP = New System.Windows.Forms.Label()
        Me.lblUsername = New System.Windows.Forms.Label()
        Me.lblNetwork = New System.Windows.Forms.Label()
        Me.lnkSignout = New System.Windows.Forms.LinkLabel()
        Me.lblTerminalClient = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblHostIP
        '
        Me.lblHostIP.AutoEllipsis = True
        Me.lblHostIP.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblHostIP.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHostIP.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblHostIP.Location = New System.Drawing.Point(38, 5)
        Me.lblHostIP.Name = "lblHostIP"
        Me.lblHostIP.Size = New System.Drawing.Size(286, 20)
        Me.lblHostIP.TabIndex = 6
        Me.lblHostIP.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUsername
        '
        Me.lblUsername.AutoEllipsis = True
        Me.lblUsername.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblUsername.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUsername.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblUsername.Location = New System.Drawing.Point(38, 20)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Size = New System.Drawing.Size(286, 20)
        Me.lblUsername.TabIndex = 7
        '
        'lblNetwork
        '
        Me.lblNetwork.AutoEllipsis = True
        Me.lblNetwork.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNetwork.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblNetwork.Location = New System.Drawing.Point(0, 5)
        Me.lblNetwork.Name = "lblNetwork"
        Me.lblNetwork.Size = New System.Drawing.Size(25, 20)
        Me.lblNetwork.TabIndex = 8
        Me.lblNetwork.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lnkSignout
        '
        Me.lnkSignout.Dock = System.Windows.Forms.DockStyle.Right
        Me.lnkSignout.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkSignout.LinkBehavior = System.Windows.Forms.LinkBehavior.NeverUnderline
        Me.lnkSignout.Location = New System.Drawing.Point(324, 5)
        Me.lnkSignout.Name = "lnkSignout"
        Me.lnkSignout.Size = New System.Drawing.Size(50, 40)
        Me.lnkSignout.TabIndex = 9
        Me.lnkSignout.TabStop = True
        Me.lnkSignout.Text = "Signout"
        Me.lnkSignout.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lnkSignout.Visible = False
        '
        'lblTerminalClient
        '
        Me.lblTerminalClient.AutoEllipsis = True
        Me.lblTerminalClient.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTerminalClient.Image = My.Resources.Resources.terminal_client_10
        Me.lblTerminalClient.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblTerminalClient.Location = New System.Drawing.Point(12, 5)
        Me.lblTerminalClient.Name = "lblTerminalClient"
        Me.lblTerminalClient.Size = New System.Drawing.Size(13, 20)
        Me.lblTerminalClient.TabIndex = 10
        Me.lblTerminalClient.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblTerminalClient.Visible = False
        '
        'DeviceInfo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblUsername)
        Me.Controls.Add(Me.lblHostIP)
        Me.Controls.Add(Me.lnkSignout)
        Me.Controls.Add(Me.lblTerminalClient)
        Me.Controls.Add(Me.lblNetwork)
        Me.Name = "DeviceInfo"
        Me.Padding = New System.Windows.Forms.Padding(25, 5, 0, 5)
        Me.Size = New System.Drawing.Size(374, 50)
        Me.ResumeLayout(False)

    End Sub

End Class
