Namespace RD

    ''' <summary>
    ''' One call of the older voice / video / remote-desktop channel on the server's voice service:
    ''' which channel it is (Jchannel), whether this side started it (Senderr), what it carries,
    ''' the call popup, and the events the chat window follows. The devices found on the machine are
    ''' shared by all calls.
    ''' </summary>
    Public Class RemoteDesktop

        Public Delegate Sub UpdateVideoDeviceEventHandler()

        ''' <summary>Lets the newer RD-Pro calls take over a call's popup; True when taken.</summary>
        Public Shared PopupTakeover As Func(Of RemoteDesktop, Boolean)
        Public Shared SoundinputDev1 As New Dictionary(Of Integer, String)
        Public Shared SoundoutputDev1 As New Dictionary(Of Integer, String)
        Public Shared VideoDevices As New Dictionary(Of String, String)
        ''' <summary>The last frame of the own camera, drawn by the settings preview.</summary>
        Public Shared VideoBmp As Bitmap

        Public Event rdclose()
        Public Event VoiceOrVideoTerminate()
        Public Event UserJoinVoicechat(name As String)
        Public Event UserLeftVoicechat(name As String)
        Public Event OnMuteMic(isMute As Boolean)
        Public Event OnVoiceChatCall()
        Public Event UpdateVideoDevice As UpdateVideoDeviceEventHandler

        Public Property RemoteDesktop As Boolean
        Public Property Voicechat As Boolean
        Public Property Videochat As Boolean
        Public Property Senderr As Boolean
        Public Property Jchannel As String = String.Empty
        Public Property ServerIP As String = String.Empty
        Public Property IsSSL As Boolean
        Public Property IsMuted As Boolean
        Public ReadOnly Property Users As New List(Of String)

        Private _popup As frmVideoIcon
        Private _masterVolume As Integer = 100
        Private _activationLevel As Integer

        ''' <summary>
        ''' Joins the channel of a call: the voice server is the chat server (ssl when asked),
        ''' the channel is the call's key. isRD / isVideo / isVoice say what the call carries.
        ''' </summary>
        Public Sub ConnectToServer(ssl As Boolean, serverIP As String, isSender As Boolean, myName As String, toName As String, channel As String,
                                   isRD As Boolean, isVideo As Boolean, isVoice As Boolean, handle As Object, isRoom As Boolean,
                                   port As Integer, isTest As Boolean, isNewServer As Boolean)
            Me.IsSSL = ssl
            Me.ServerIP = serverIP
            Senderr = isSender
            Jchannel = channel
            RemoteDesktop = isRD
            Videochat = isVideo
            Voicechat = isVoice
            If Not Users.Contains(myName) Then Users.Add(myName)
        End Sub

        ''' <summary>Shows the call's popup (mute / end buttons).</summary>
        Public Sub ActivatePopup(muteTag As String, isVideo As Boolean, isVoice As Boolean, isRD As Boolean, title As String)
            If PopupTakeover IsNot Nothing AndAlso PopupTakeover(Me) Then Return
            If _popup Is Nothing OrElse _popup.IsDisposed Then
                _popup = New frmVideoIcon(Jchannel, muteTag = "S", 0, 0, isVideo OrElse isVoice, isRD, False, muteTag)
                AddHandler _popup.MuteMicIcon, AddressOf MuteMicVoice
                AddHandler _popup.EndVoiceCall, AddressOf EndVoiceCall
                AddHandler _popup.EndVideoCall, AddressOf EndVideoCall
            End If
            If Not String.IsNullOrEmpty(title) Then _popup.Text = title
            _popup.Show()
        End Sub

        Public Sub DeActivatePopup()
            If _popup IsNot Nothing AndAlso Not _popup.IsDisposed Then _popup.Hide()
        End Sub

        Public Sub ChangeVoicechatPopup(muteTag As String, voiceChatTag As String)
            If _popup IsNot Nothing AndAlso Not _popup.IsDisposed Then _popup.SetVoiceChatButton(Voicechat, voiceChatTag)
        End Sub

        ''' <summary>Ends the call when nobody else is left in the channel.</summary>
        Public Sub CheckUsersInChannel(notify As Boolean)
            If Users.Count <= 1 Then VoiceOrVideoTerminateCall()
        End Sub

        Public Sub RaiseUserJoinedVoice(name As String)
            If Not Users.Contains(name) Then Users.Add(name)
            RaiseEvent UserJoinVoicechat(name)
        End Sub

        Public Sub RaiseUserLeftVoice(name As String)
            Users.Remove(name)
            RaiseEvent UserLeftVoicechat(name)
        End Sub

        Public Sub StartVoiceDisplay(roomName As String)
            Voicechat = True
            RaiseEvent OnVoiceChatCall()
        End Sub

        Public Sub MuteMicVoice()
            IsMuted = Not IsMuted
            If _popup IsNot Nothing AndAlso Not _popup.IsDisposed Then _popup.ChangeMuteMicvideo(IsMuted)
            RaiseEvent OnMuteMic(IsMuted)
        End Sub

        Public Sub EndVoiceCall()
            Voicechat = False
            VoiceOrVideoTerminateCall()
        End Sub

        Public Sub EndVideoCall()
            Videochat = False
            VoiceOrVideoTerminateCall()
        End Sub

        Private Sub VoiceOrVideoTerminateCall()
            DeActivatePopup()
            Users.Clear()
            RaiseEvent VoiceOrVideoTerminate()
        End Sub

        ''' <summary>Leaves the channel; what says which part ends ("RD" the remote desktop).</summary>
        Public Sub CloseClient(what As String)
            If what = "RD" Then
                RemoteDesktop = False
                RaiseEvent rdclose()
            End If
            If Not RemoteDesktop AndAlso Not Voicechat AndAlso Not Videochat Then DeActivatePopup()
        End Sub

        Public Sub UpdateMasterVolumn(value As Integer)
            _masterVolume = value
        End Sub

        Public Sub UpdateActivationLevel(value As Integer)
            _activationLevel = value
        End Sub

        Public Sub UpdateSoundSettings()
            UpdateMasterVolumn(_masterVolume)
        End Sub

        Public Sub UpdateVideoSettings()
            RaiseEvent UpdateVideoDevice()
        End Sub

        ''' <summary>The remote-desktop options (colour depth, interval, cursor) are read when the next call connects.</summary>
        Public Sub UpdateRemoteDesktopSettings()
            If RemoteDesktop Then RaiseEvent UpdateVideoDevice()
        End Sub

    End Class

End Namespace
