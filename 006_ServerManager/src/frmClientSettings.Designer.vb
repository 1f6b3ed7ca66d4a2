<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmClientSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.chkChangePassword = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cboIdle = New System.Windows.Forms.ComboBox()
        Me.chkIdle = New System.Windows.Forms.CheckBox()
        Me.chkVideoChat = New System.Windows.Forms.CheckBox()
        Me.chkVoiceChat = New System.Windows.Forms.CheckBox()
        Me.chkRemoteDesktop = New System.Windows.Forms.CheckBox()
        Me.chkChangePhone = New System.Windows.Forms.CheckBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.chkConfidentialMessage = New System.Windows.Forms.CheckBox()
        Me.chkDisplayMobileStatusOnline = New System.Windows.Forms.CheckBox()
        Me.chkChangeProfilePicture = New System.Windows.Forms.CheckBox()
        Me.chkDisableSignout = New System.Windows.Forms.CheckBox()
        Me.chkBuzz = New System.Windows.Forms.CheckBox()
        Me.chkPrevGroupChatMessage = New System.Windows.Forms.CheckBox()
        Me.chkServerLessCommunication = New System.Windows.Forms.CheckBox()
        Me.chkAcknowledgementMessage = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'chkChangePassword
        '
        Me.chkChangePassword.AutoSize = True
        Me.chkChangePassword.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkChangePassword.Location = New System.Drawing.Point(15, 79)
        Me.chkChangePassword.Name = "chkChangePassword"
        Me.chkChangePassword.Size = New System.Drawing.Size(202, 19)
        Me.chkChangePassword.TabIndex = 36
        Me.chkChangePassword.Text = "Allow clients to change Password"
        Me.chkChangePassword.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(326, 53)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(50, 15)
        Me.Label6.TabIndex = 35
        Me.Label6.Text = "minutes"
        '
        'cboIdle
        '
        Me.cboIdle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboIdle.Enabled = False
        Me.cboIdle.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboIdle.FormattingEnabled = True
        Me.cboIdle.Location = New System.Drawing.Point(255, 47)
        Me.cboIdle.Name = "cboIdle"
        Me.cboIdle.Size = New System.Drawing.Size(67, 23)
        Me.cboIdle.TabIndex = 34
        '
        'chkIdle
        '
        Me.chkIdle.AutoSize = True
        Me.chkIdle.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkIdle.Location = New System.Drawing.Point(15, 50)
        Me.chkIdle.Name = "chkIdle"
        Me.chkIdle.Size = New System.Drawing.Size(236, 19)
        Me.chkIdle.TabIndex = 33
        Me.chkIdle.Text = "Show User Status as  'Idle' if inactive for "
        Me.chkIdle.UseVisualStyleBackColor = True
        '
        'chkVideoChat
        '
        Me.chkVideoChat.AutoSize = True
        Me.chkVideoChat.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkVideoChat.Location = New System.Drawing.Point(15, 251)
        Me.chkVideoChat.Name = "chkVideoChat"
        Me.chkVideoChat.Size = New System.Drawing.Size(122, 19)
        Me.chkVideoChat.TabIndex = 55
        Me.chkVideoChat.Text = "Enable Video Chat"
        Me.chkVideoChat.UseVisualStyleBackColor = True
        '
        'chkVoiceChat
        '
        Me.chkVoiceChat.AutoSize = True
        Me.chkVoiceChat.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkVoiceChat.Location = New System.Drawing.Point(15, 223)
        Me.chkVoiceChat.Name = "chkVoiceChat"
        Me.chkVoiceChat.Size = New System.Drawing.Size(120, 19)
        Me.chkVoiceChat.TabIndex = 54
        Me.chkVoiceChat.Text = "Enable Voice Chat"
        Me.chkVoiceChat.UseVisualStyleBackColor = True
        '
        'chkRemoteDesktop
        '
        Me.chkRemoteDesktop.AutoSize = True
        Me.chkRemoteDesktop.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkRemoteDesktop.Location = New System.Drawing.Point(15, 195)
        Me.chkRemoteDesktop.Name = "chkRemoteDesktop"
        Me.chkRemoteDesktop.Size = New System.Drawing.Size(150, 19)
        Me.chkRemoteDesktop.TabIndex = 53
        Me.chkRemoteDesktop.Text = "Enable Desktop Sharing"
        Me.chkRemoteDesktop.UseVisualStyleBackColor = True
        '
        'chkChangePhone
        '
        Me.chkChangePhone.AutoSize = True
        Me.chkChangePhone.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkChangePhone.Location = New System.Drawing.Point(15, 108)
        Me.chkChangePhone.Name = "chkChangePhone"
        Me.chkChangePhone.Size = New System.Drawing.Size(233, 19)
        Me.chkChangePhone.TabIndex = 52
        Me.chkChangePhone.Text = "Allow clients to change Phone Number"
        Me.chkChangePhone.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(10, 8)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(133, 25)
        Me.Label10.TabIndex = 51
        Me.Label10.Text = "Client Settings"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(247, 478)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 26)
        Me.btnCancel.TabIndex = 78
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(166, 478)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 26)
        Me.btnOK.TabIndex = 77
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'chkConfidentialMessage
        '
        Me.chkConfidentialMessage.AutoSize = True
        Me.chkConfidentialMessage.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkConfidentialMessage.Location = New System.Drawing.Point(15, 280)
        Me.chkConfidentialMessage.Name = "chkConfidentialMessage"
        Me.chkConfidentialMessage.Size = New System.Drawing.Size(205, 19)
        Me.chkConfidentialMessage.TabIndex = 79
        Me.chkConfidentialMessage.Text = "Enable Off-the-Record Messaging"
        Me.chkConfidentialMessage.UseVisualStyleBackColor = True
        '
        'chkDisplayMobileStatusOnline
        '
        Me.chkDisplayMobileStatusOnline.AutoSize = True
        Me.chkDisplayMobileStatusOnline.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDisplayMobileStatusOnline.Location = New System.Drawing.Point(15, 367)
        Me.chkDisplayMobileStatusOnline.Name = "chkDisplayMobileStatusOnline"
        Me.chkDisplayMobileStatusOnline.Size = New System.Drawing.Size(190, 19)
        Me.chkDisplayMobileStatusOnline.TabIndex = 80
        Me.chkDisplayMobileStatusOnline.Text = "Display mobile status as Online"
        Me.chkDisplayMobileStatusOnline.UseVisualStyleBackColor = True
        '
        'chkChangeProfilePicture
        '
        Me.chkChangeProfilePicture.AutoSize = True
        Me.chkChangeProfilePicture.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkChangeProfilePicture.Location = New System.Drawing.Point(15, 137)
        Me.chkChangeProfilePicture.Name = "chkChangeProfilePicture"
        Me.chkChangeProfilePicture.Size = New System.Drawing.Size(226, 19)
        Me.chkChangeProfilePicture.TabIndex = 81
        Me.chkChangeProfilePicture.Text = "Allow clients to change Profile Picture"
        Me.chkChangeProfilePicture.UseVisualStyleBackColor = True
        '
        'chkDisableSignout
        '
        Me.chkDisableSignout.AutoSize = True
        Me.chkDisableSignout.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDisableSignout.Location = New System.Drawing.Point(15, 166)
        Me.chkDisableSignout.Name = "chkDisableSignout"
        Me.chkDisableSignout.Size = New System.Drawing.Size(148, 19)
        Me.chkDisableSignout.TabIndex = 82
        Me.chkDisableSignout.Text = "Disable Signout Option"
        Me.chkDisableSignout.UseVisualStyleBackColor = True
        '
        'chkBuzz
        '
        Me.chkBuzz.AutoSize = True
        Me.chkBuzz.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkBuzz.Location = New System.Drawing.Point(15, 338)
        Me.chkBuzz.Name = "chkBuzz"
        Me.chkBuzz.Size = New System.Drawing.Size(124, 19)
        Me.chkBuzz.TabIndex = 83
        Me.chkBuzz.Text = "Allow Buzz in Chat"
        Me.chkBuzz.UseVisualStyleBackColor = True
        '
        'chkPrevGroupChatMessage
        '
        Me.chkPrevGroupChatMessage.AutoSize = True
        Me.chkPrevGroupChatMessage.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPrevGroupChatMessage.Location = New System.Drawing.Point(15, 396)
        Me.chkPrevGroupChatMessage.Name = "chkPrevGroupChatMessage"
        Me.chkPrevGroupChatMessage.Size = New System.Drawing.Size(471, 19)
        Me.chkPrevGroupChatMessage.TabIndex = 84
        Me.chkPrevGroupChatMessage.Text = "Allow the newly added participant in Group chat,  to read the previous conversatio" &
    "ns"
        Me.chkPrevGroupChatMessage.UseVisualStyleBackColor = True
        '
        'chkServerLessCommunication
        '
        Me.chkServerLessCommunication.AutoSize = True
        Me.chkServerLessCommunication.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkServerLessCommunication.Location = New System.Drawing.Point(15, 425)
        Me.chkServerLessCommunication.Name = "chkServerLessCommunication"
        Me.chkServerLessCommunication.Size = New System.Drawing.Size(327, 19)
        Me.chkServerLessCommunication.TabIndex = 85
        Me.chkServerLessCommunication.Text = "Enable Server-less communication, while Server is Offline"
        Me.chkServerLessCommunication.UseVisualStyleBackColor = True
        '
        'chkAcknowledgementMessage
        '
        Me.chkAcknowledgementMessage.AutoSize = True
        Me.chkAcknowledgementMessage.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAcknowledgementMessage.Location = New System.Drawing.Point(15, 309)
        Me.chkAcknowledgementMessage.Name = "chkAcknowledgementMessage"
        Me.chkAcknowledgementMessage.Size = New System.Drawing.Size(224, 19)
        Me.chkAcknowledgementMessage.TabIndex = 86
        Me.chkAcknowledgementMessage.Text = "Enable Acknowledgement Messaging"
        Me.chkAcknowledgementMessage.UseVisualStyleBackColor = True
        '
        'frmClientSettings
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(496, 537)
        Me.Controls.Add(Me.chkAcknowledgementMessage)
        Me.Controls.Add(Me.chkServerLessCommunication)
        Me.Controls.Add(Me.chkPrevGroupChatMessage)
        Me.Controls.Add(Me.chkBuzz)
        Me.Controls.Add(Me.chkDisableSignout)
        Me.Controls.Add(Me.chkChangeProfilePicture)
        Me.Controls.Add(Me.chkDisplayMobileStatusOnline)
        Me.Controls.Add(Me.chkConfidentialMessage)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.chkVideoChat)
        Me.Controls.Add(Me.chkVoiceChat)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.chkRemoteDesktop)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.chkChangePhone)
        Me.Controls.Add(Me.chkIdle)
        Me.Controls.Add(Me.cboIdle)
        Me.Controls.Add(Me.chkChangePassword)
        Me.Controls.Add(Me.Label6)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmClientSettings"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Client Settings"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label6 As Label
    Friend WithEvents cboIdle As ComboBox
    Friend WithEvents chkIdle As CheckBox
    Friend WithEvents chkChangePassword As CheckBox
    Friend WithEvents Label10 As Label
    Friend WithEvents chkChangePhone As CheckBox
    Friend WithEvents chkVideoChat As CheckBox
    Friend WithEvents chkVoiceChat As CheckBox
    Friend WithEvents chkRemoteDesktop As CheckBox
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnOK As Button
    Friend WithEvents chkConfidentialMessage As CheckBox
    Friend WithEvents chkDisplayMobileStatusOnline As CheckBox
    Friend WithEvents chkChangeProfilePicture As CheckBox
    Friend WithEvents chkDisableSignout As CheckBox
    Friend WithEvents chkBuzz As CheckBox
    Friend WithEvents chkPrevGroupChatMessage As CheckBox
    Friend WithEvents chkServerLessCommunication As CheckBox
    Friend WithEvents chkAcknowledgementMessage As CheckBox
End Class
