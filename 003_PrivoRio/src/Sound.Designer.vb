<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Sound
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PnlSound = New System.Windows.Forms.Panel
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.lblOkSound = New System.Windows.Forms.Label
        Me.lblCancelSound = New System.Windows.Forms.Label
        Me.lblMessageBrowse = New System.Windows.Forms.Label
        Me.lblLogoutBrowse = New System.Windows.Forms.Label
        Me.lblLoginBrowse = New System.Windows.Forms.Label
        Me.lblMessagePlay = New System.Windows.Forms.Label
        Me.lblLogoutPlay = New System.Windows.Forms.Label
        Me.lblLoginPlay = New System.Windows.Forms.Label
        Me.txtMessage = New System.Windows.Forms.TextBox
        Me.lblRestoreDefault = New System.Windows.Forms.LinkLabel
        Me.txtLogout = New System.Windows.Forms.TextBox
        Me.lblSdMessage = New System.Windows.Forms.Label
        Me.lblSdLogout = New System.Windows.Forms.Label
        Me.txtLogin = New System.Windows.Forms.TextBox
        Me.lblSdLogin = New System.Windows.Forms.Label
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel
        Me.OFDSound = New System.Windows.Forms.OpenFileDialog
        Me.PnlSound.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(278, 25)
        Me.lblTitle.Text = "Select Sound Files"
        '
        'lblMin
        '
        Me.lblMin.Visible = False
        '
        'lblMax
        '
        Me.lblMax.Visible = False
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.sound2
        '
        'PnlSound
        '
        Me.PnlSound.BackColor = System.Drawing.Color.White
        Me.PnlSound.Controls.Add(Me.TableLayoutPanel1)
        Me.PnlSound.Controls.Add(Me.lblMessageBrowse)
        Me.PnlSound.Controls.Add(Me.lblLogoutBrowse)
        Me.PnlSound.Controls.Add(Me.lblLoginBrowse)
        Me.PnlSound.Controls.Add(Me.lblMessagePlay)
        Me.PnlSound.Controls.Add(Me.lblLogoutPlay)
        Me.PnlSound.Controls.Add(Me.lblLoginPlay)
        Me.PnlSound.Controls.Add(Me.txtMessage)
        Me.PnlSound.Controls.Add(Me.lblRestoreDefault)
        Me.PnlSound.Controls.Add(Me.txtLogout)
        Me.PnlSound.Controls.Add(Me.lblSdMessage)
        Me.PnlSound.Controls.Add(Me.lblSdLogout)
        Me.PnlSound.Controls.Add(Me.txtLogin)
        Me.PnlSound.Controls.Add(Me.lblSdLogin)
        Me.PnlSound.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlSound.Location = New System.Drawing.Point(5, 30)
        Me.PnlSound.Name = "PnlSound"
        Me.PnlSound.Size = New System.Drawing.Size(418, 146)
        Me.PnlSound.TabIndex = 2
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.lblOkSound, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblCancelSound, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(310, 120)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(108, 23)
        Me.TableLayoutPanel1.TabIndex = 44
        '
        'lblOkSound
        '
        Me.lblOkSound.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblOkSound.AutoSize = True
        Me.lblOkSound.BackColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblOkSound.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOkSound.ForeColor = System.Drawing.Color.White
        Me.lblOkSound.Location = New System.Drawing.Point(3, 0)
        Me.lblOkSound.Name = "lblOkSound"
        Me.lblOkSound.Padding = New System.Windows.Forms.Padding(8, 3, 8, 3)
        Me.lblOkSound.Size = New System.Drawing.Size(40, 23)
        Me.lblOkSound.TabIndex = 40
        Me.lblOkSound.Text = "Ok"
        Me.lblOkSound.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCancelSound
        '
        Me.lblCancelSound.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancelSound.AutoSize = True
        Me.lblCancelSound.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblCancelSound.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancelSound.Location = New System.Drawing.Point(49, 0)
        Me.lblCancelSound.Name = "lblCancelSound"
        Me.lblCancelSound.Padding = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.lblCancelSound.Size = New System.Drawing.Size(56, 23)
        Me.lblCancelSound.TabIndex = 41
        Me.lblCancelSound.Text = "Cancel"
        Me.lblCancelSound.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblMessageBrowse
        '
        Me.lblMessageBrowse.AutoEllipsis = True
        Me.lblMessageBrowse.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessageBrowse.Image = My.Resources.Resources.more
        Me.lblMessageBrowse.Location = New System.Drawing.Point(380, 79)
        Me.lblMessageBrowse.Name = "lblMessageBrowse"
        Me.lblMessageBrowse.Size = New System.Drawing.Size(32, 22)
        Me.lblMessageBrowse.TabIndex = 14
        '
        'lblLogoutBrowse
        '
        Me.lblLogoutBrowse.AutoEllipsis = True
        Me.lblLogoutBrowse.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLogoutBrowse.Image = My.Resources.Resources.more
        Me.lblLogoutBrowse.Location = New System.Drawing.Point(380, 45)
        Me.lblLogoutBrowse.Name = "lblLogoutBrowse"
        Me.lblLogoutBrowse.Size = New System.Drawing.Size(32, 22)
        Me.lblLogoutBrowse.TabIndex = 13
        '
        'lblLoginBrowse
        '
        Me.lblLoginBrowse.AutoEllipsis = True
        Me.lblLoginBrowse.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLoginBrowse.Image = My.Resources.Resources.more
        Me.lblLoginBrowse.Location = New System.Drawing.Point(380, 13)
        Me.lblLoginBrowse.Name = "lblLoginBrowse"
        Me.lblLoginBrowse.Size = New System.Drawing.Size(32, 22)
        Me.lblLoginBrowse.TabIndex = 12
        '
        'lblMessagePlay
        '
        Me.lblMessagePlay.AutoEllipsis = True
        Me.lblMessagePlay.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessagePlay.Image = My.Resources.Resources.play
        Me.lblMessagePlay.Location = New System.Drawing.Point(346, 81)
        Me.lblMessagePlay.Name = "lblMessagePlay"
        Me.lblMessagePlay.Size = New System.Drawing.Size(32, 20)
        Me.lblMessagePlay.TabIndex = 11
        '
        'lblLogoutPlay
        '
        Me.lblLogoutPlay.AutoEllipsis = True
        Me.lblLogoutPlay.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLogoutPlay.Image = My.Resources.Resources.play
        Me.lblLogoutPlay.Location = New System.Drawing.Point(346, 47)
        Me.lblLogoutPlay.Name = "lblLogoutPlay"
        Me.lblLogoutPlay.Size = New System.Drawing.Size(32, 22)
        Me.lblLogoutPlay.TabIndex = 10
        '
        'lblLoginPlay
        '
        Me.lblLoginPlay.AutoEllipsis = True
        Me.lblLoginPlay.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLoginPlay.Image = My.Resources.Resources.play
        Me.lblLoginPlay.Location = New System.Drawing.Point(346, 13)
        Me.lblLoginPlay.Name = "lblLoginPlay"
        Me.lblLoginPlay.Size = New System.Drawing.Size(32, 22)
        Me.lblLoginPlay.TabIndex = 9
        '
        'txtMessage
        '
        Me.txtMessage.Location = New System.Drawing.Point(69, 81)
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.Size = New System.Drawing.Size(271, 20)
        Me.txtMessage.TabIndex = 8
        '
        'lblRestoreDefault
        '
        Me.lblRestoreDefault.AutoSize = True
        Me.lblRestoreDefault.Location = New System.Drawing.Point(9, 118)
        Me.lblRestoreDefault.Name = "lblRestoreDefault"
        Me.lblRestoreDefault.Size = New System.Drawing.Size(81, 13)
        Me.lblRestoreDefault.TabIndex = 6
        Me.lblRestoreDefault.TabStop = True
        Me.lblRestoreDefault.Text = "Restore Default"
        '
        'txtLogout
        '
        Me.txtLogout.Location = New System.Drawing.Point(69, 47)
        Me.txtLogout.Name = "txtLogout"
        Me.txtLogout.Size = New System.Drawing.Size(271, 20)
        Me.txtLogout.TabIndex = 4
        '
        'lblSdMessage
        '
        Me.lblSdMessage.AutoEllipsis = True
        Me.lblSdMessage.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSdMessage.Location = New System.Drawing.Point(9, 84)
        Me.lblSdMessage.Name = "lblSdMessage"
        Me.lblSdMessage.Size = New System.Drawing.Size(59, 21)
        Me.lblSdMessage.TabIndex = 3
        Me.lblSdMessage.Text = "Message"
        '
        'lblSdLogout
        '
        Me.lblSdLogout.AutoEllipsis = True
        Me.lblSdLogout.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSdLogout.Location = New System.Drawing.Point(9, 50)
        Me.lblSdLogout.Name = "lblSdLogout"
        Me.lblSdLogout.Size = New System.Drawing.Size(51, 21)
        Me.lblSdLogout.TabIndex = 2
        Me.lblSdLogout.Text = "Logout"
        '
        'txtLogin
        '
        Me.txtLogin.Location = New System.Drawing.Point(69, 15)
        Me.txtLogin.Name = "txtLogin"
        Me.txtLogin.Size = New System.Drawing.Size(271, 20)
        Me.txtLogin.TabIndex = 1
        '
        'lblSdLogin
        '
        Me.lblSdLogin.AutoEllipsis = True
        Me.lblSdLogin.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSdLogin.Location = New System.Drawing.Point(9, 18)
        Me.lblSdLogin.Name = "lblSdLogin"
        Me.lblSdLogin.Size = New System.Drawing.Size(51, 22)
        Me.lblSdLogin.TabIndex = 0
        Me.lblSdLogin.Text = "Login"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(5, 148)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(81, 13)
        Me.LinkLabel1.TabIndex = 6
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "Restore Default"
        '
        'OFDSound
        '
        '
        'Sound
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(428, 181)
        Me.Controls.Add(Me.PnlSound)
        Me.Name = "Sound"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.Text = "Sound"
        Me.Controls.SetChildIndex(Me.PnlSound, 0)
        Me.PnlSound.ResumeLayout(False)
        Me.PnlSound.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PnlSound As System.Windows.Forms.Panel
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents lblRestoreDefault As System.Windows.Forms.LinkLabel
    Friend WithEvents txtLogout As System.Windows.Forms.TextBox
    Friend WithEvents lblSdMessage As System.Windows.Forms.Label
    Friend WithEvents lblSdLogout As System.Windows.Forms.Label
    Friend WithEvents txtLogin As System.Windows.Forms.TextBox
    Friend WithEvents lblSdLogin As System.Windows.Forms.Label
    Friend WithEvents txtMessage As System.Windows.Forms.TextBox
    Friend WithEvents lblLoginPlay As System.Windows.Forms.Label
    Friend WithEvents lblMessagePlay As System.Windows.Forms.Label
    Friend WithEvents lblLogoutPlay As System.Windows.Forms.Label
    Friend WithEvents lblMessageBrowse As System.Windows.Forms.Label
    Friend WithEvents lblLogoutBrowse As System.Windows.Forms.Label
    Friend WithEvents lblLoginBrowse As System.Windows.Forms.Label
    Friend WithEvents lblCancelSound As System.Windows.Forms.Label
    Friend WithEvents lblOkSound As System.Windows.Forms.Label
    Friend WithEvents OFDSound As System.Windows.Forms.OpenFileDialog
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
End Class
