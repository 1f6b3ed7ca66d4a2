Namespace RD

    ''' <summary>
    ''' The small always-on-top call popup: mute, end call, end video, end remote desktop and share
    ''' cursor buttons, each raising its event.
    ''' </summary>
    Public Class frmVideoIcon
        Inherits Form

        Public Event MuteMicIcon()
        Public Event EndVoiceCall()
        Public Event EndVideoCall()
        Public Event EndRDCall()
        Public Event Sharecursor(allow As Boolean)

        Private ReadOnly _btnMute As New Button With {.Text = "Mute", .Dock = DockStyle.Left, .Width = 60}
        Private ReadOnly _btnVoice As New Button With {.Text = "End call", .Dock = DockStyle.Left, .Width = 70}
        Private ReadOnly _btnVideo As New Button With {.Text = "End video", .Dock = DockStyle.Left, .Width = 70}
        Private ReadOnly _btnRD As New Button With {.Text = "Stop sharing", .Dock = DockStyle.Left, .Width = 90}
        Private ReadOnly _chkCursor As New CheckBox With {.Text = "Share cursor", .Dock = DockStyle.Left, .Width = 100}

        ''' <summary>isRD: a TeamTalk share; isRDPro: an RD-Pro share, whose control box shows ALLOW_CONTROL as it stands at build.</summary>
        Public Sub New(chatKey As String, isMuted As Boolean, x As Integer, y As Integer, isCall As Boolean, isRD As Boolean, isRDPro As Boolean, voiceChatTag As String)
            FormBorderStyle = FormBorderStyle.FixedToolWindow
            TopMost = True
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            Location = New Point(x, y)
            Size = New Size(420, 60)
            Controls.AddRange(New Control() {_chkCursor, _btnRD, _btnVideo, _btnVoice, _btnMute})
            _btnRD.Visible = isRD OrElse isRDPro
            _chkCursor.Visible = isRD OrElse isRDPro
            _chkCursor.Checked = isRDPro AndAlso Common.Modcommon.ALLOW_CONTROL
            _btnVideo.Visible = isCall
            SetVoiceChatButton(isCall, voiceChatTag)
            ChangeMuteMicvideo(isMuted)
            AddHandler _btnMute.Click, Sub() RaiseEvent MuteMicIcon()
            AddHandler _btnVoice.Click, Sub() RaiseEvent EndVoiceCall()
            AddHandler _btnVideo.Click, Sub() RaiseEvent EndVideoCall()
            AddHandler _btnRD.Click, Sub() RaiseEvent EndRDCall()
            AddHandler _chkCursor.CheckedChanged, Sub() RaiseEvent Sharecursor(_chkCursor.Checked)
            ' The popup stands as soon as it is built; its callers only place and fill it.
            Show()
        End Sub

        Public Sub SetVoiceChatButton(visible As Boolean, voiceChatTag As String)
            _btnVoice.Visible = visible
            _btnMute.Visible = visible
        End Sub

        ''' <summary>Shows how the call is carried ("P2P" or the voice server) in the title.</summary>
        Public Sub SetConnectionInfo(kind As String, text As String)
            Me.Text = text
            Tag = kind
        End Sub

        ''' <summary>The call window leaves its place by the chat and stands as a window of its own.</summary>
        Public Sub detachwindow()
            TopMost = False
            ShowInTaskbar = True
            If Not Visible Then Show()
        End Sub

        Public Sub ChangeMuteMicvideo(isMuted As Boolean)
            _btnMute.Text = If(isMuted, "Unmute", "Mute")
        End Sub

    End Class

End Namespace
