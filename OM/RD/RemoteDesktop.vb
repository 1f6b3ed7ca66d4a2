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
        ''' <summary>A new frame of the own camera is in VideoBmp (settings preview).</summary>
        Public Event SendLocalVideo()
        ''' <summary>Capture formats of the cameras: key "device|format", value the text shown.</summary>
        Public Shared captureformats As New Dictionary(Of String, String)

        Public Property RemoteDesktop As Boolean
        Public Property Voicechat As Boolean
        Public Property Videochat As Boolean
        Public Property Senderr As Boolean
        Public Property Jchannel As String = String.Empty
        Public Property IsMuted As Boolean
        Public ReadOnly Property Users As New List(Of String)

        Private _popup As frmVideoIcon
        Private _masterVolume As Integer = 100
        Private _activationLevel As Integer
        Private _p2pHangUp As Action
        Private _p2pSetMuted As Action(Of Boolean)
        Private _p2pHasPeer As Func(Of Boolean)
        Private ReadOnly _p2pCandidates As New List(Of String)
        Private _p2pVideoEnd As Action
        Private _p2pVideoMute As Action(Of Boolean)

        ''' <summary>
        ''' Joins the channel of a call: the channel is the call's key. isRD / isVideo / isVoice
        ''' say what the call carries.
        ''' </summary>
        Public Sub ConnectToServer(ssl As Boolean, serverIP As String, isSender As Boolean, myName As String, toName As String, channel As String,
                                   isRD As Boolean, isVideo As Boolean, isVoice As Boolean, handle As Object, isRoom As Boolean,
                                   port As Integer, isTest As Boolean, isNewServer As Boolean)
            Senderr = isSender
            Jchannel = channel
            RemoteDesktop = isRD
            Videochat = isVideo
            Voicechat = isVoice
            If Not Users.Contains(myName) Then Users.Add(myName)
        End Sub

        ''' <summary>Shows the call's popup (mute / end buttons).</summary>
        Public Sub ActivatePopup(muteTag As String, isVideo As Boolean, isVoice As Boolean, isRD As Boolean, Optional title As String = "")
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

        ''' <summary>True while someone besides this user is in the channel (a P2P call: while its peer is connected).</summary>
        Public Function CheckUsersInChannel(Optional notify As Boolean = False) As Boolean
            If _p2pHasPeer IsNot Nothing Then Return _p2pHasPeer()
            Return Users.Count > 1
        End Function

        ''' <summary>The first camera found with its first capture format, as "camera|format key|format" (TEXT_SEPARATOR); "" without a camera.</summary>
        Public Function InitializeVideodevicesfirst() As String
            If VideoDevices.Count = 0 Then Return String.Empty
            Dim camera As String = VideoDevices.Keys.First()
            Dim formatKey As String = captureformats.Keys.FirstOrDefault(Function(k) k.StartsWith(camera & "|"))
            If formatKey Is Nothing Then Return camera
            Return String.Join(Common.Modcommon.TEXT_SEPARATOR, {camera, formatKey, captureformats(formatKey)})
        End Function

        ''' <summary>The video window of this call (its popup).</summary>
        Public ReadOnly Property dlgv As frmVideoIcon
            Get
                Return _popup
            End Get
        End Property

        ''' <summary>The call popup of this call, Nothing while none is shown.</summary>
        Public ReadOnly Property frmpopup As frmVideoIcon
            Get
                Return _popup
            End Get
        End Property

        ''' <summary>True while the voice of this call runs peer to peer (RD-Pro) instead of on the channel.</summary>
        Public ReadOnly Property IsP2PVoice As Boolean
            Get
                Return _p2pHangUp IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Lets a peer-to-peer voice call drive this shell: the popup's end and mute buttons act on it,
        ''' and the channel counts as busy while hasPeer says the peer is there.
        ''' </summary>
        Public Sub PrepareP2PVoice(myName As String, toName As String, channel As String, isRoom As Boolean,
                                   hangUp As Action, setMuted As Action(Of Boolean), hasPeer As Func(Of Boolean))
            Jchannel = channel
            Voicechat = True
            _p2pHangUp = hangUp
            _p2pSetMuted = setMuted
            _p2pHasPeer = hasPeer
            _p2pCandidates.Clear()
            If Not Users.Contains(myName) Then Users.Add(myName)
            If Not isRoom AndAlso Not String.IsNullOrEmpty(toName) AndAlso Not Users.Contains(toName) Then Users.Add(toName)
        End Sub

        ''' <summary>The voice goes back to the channel (fallback or end of the P2P call).</summary>
        Public Sub ClearP2PVoice()
            _p2pHangUp = Nothing
            _p2pSetMuted = Nothing
            _p2pHasPeer = Nothing
            _p2pCandidates.Clear()
        End Sub

        ''' <summary>Remembers the candidates the P2P voice link gathered.</summary>
        Public Sub AddP2PVoiceCandidate(candidates As String)
            If String.IsNullOrEmpty(candidates) Then Return
            For Each c In candidates.Split(","c)
                If c.Trim().Length > 0 AndAlso Not _p2pCandidates.Contains(c.Trim()) Then _p2pCandidates.Add(c.Trim())
            Next
        End Sub

        ''' <summary>Makes this shell the popup of a peer-to-peer video call: End and Mute act on that call.</summary>
        Public Sub PrepareP2PVideo(toName As String, onEnd As Action, onMute As Action(Of Boolean))
            Videochat = True
            _p2pVideoEnd = onEnd
            _p2pVideoMute = onMute
            If Not String.IsNullOrEmpty(toName) AndAlso Not Users.Contains(toName) Then Users.Add(toName)
        End Sub

        Public Sub ClearP2PVideo()
            _p2pVideoEnd = Nothing
            _p2pVideoMute = Nothing
        End Sub

        ''' <summary>Where the popup stands, as "x,y,w,h" (empty while none is shown).</summary>
        Public Function P2PVideoPopupBounds() As String
            If _popup Is Nothing OrElse _popup.IsDisposed Then Return String.Empty
            Dim b = _popup.Bounds
            Return b.X & "," & b.Y & "," & b.Width & "," & b.Height
        End Function

        ''' <summary>Brings the popup in front of the other windows.</summary>
        Public Sub RaiseP2PVideoPopup()
            If _popup IsNot Nothing AndAlso Not _popup.IsDisposed Then _popup.BringToFront()
        End Sub

        ''' <summary>Closes the popup at once; the call itself is ended by its owner.</summary>
        Public Sub CloseNow()
            ClearP2PVideo()
            If _popup IsNot Nothing AndAlso Not _popup.IsDisposed Then _popup.Close()
            _popup = Nothing
        End Sub

        ''' <summary>The call ended elsewhere: the popup goes without ending anything else.</summary>
        Public Sub HangupShell()
            Videochat = False
            CloseNow()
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
            If _p2pSetMuted IsNot Nothing Then _p2pSetMuted(IsMuted)
            If _p2pVideoMute IsNot Nothing Then _p2pVideoMute(IsMuted)
            If _popup IsNot Nothing AndAlso Not _popup.IsDisposed Then _popup.ChangeMuteMicvideo(IsMuted)
            RaiseEvent OnMuteMic(IsMuted)
        End Sub

        Public Sub EndVoiceCall()
            Voicechat = False
            If _p2pHangUp IsNot Nothing Then _p2pHangUp()
            VoiceOrVideoTerminateCall()
        End Sub

        Public Sub EndVideoCall()
            Videochat = False
            If _p2pVideoEnd IsNot Nothing Then _p2pVideoEnd()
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

        ''' <summary>
        ''' Readies the device side of a call or a test. This build has no sound or camera capture
        ''' engine (it was Windows-only), so the device lists stay as found: empty.
        ''' </summary>
        Public Sub Init()
            Users.Clear()
        End Sub

        ''' <summary>Lists the cameras (VideoDevices, captureformats) and tells the listeners (UpdateVideoDevice).</summary>
        Public Sub GetVideodevices()
            RaiseEvent UpdateVideoDevice()
        End Sub

        ''' <summary>Plays the microphone back on the speaker; False with errMessage when it cannot.</summary>
        Public Function TestVoiceChat(inputDeviceID As String, outputDeviceID As String, echoCancel As Boolean, ByRef errMessage As String) As Boolean
            If Not SoundinputDev1.Keys.Any(Function(k) CStr(k) = inputDeviceID) OrElse Not SoundoutputDev1.Keys.Any(Function(k) CStr(k) = outputDeviceID) Then
                errMessage = "No sound device found"
                Return False
            End If
            Voicechat = True
            Return True
        End Function

        Public Sub CloseTestVoiceChat()
            Voicechat = False
        End Sub

        ''' <summary>Shows the own camera (SendLocalVideo per frame); False when there is no camera.</summary>
        Public Function TestVideo() As Boolean
            If VideoDevices.Count = 0 Then Return False
            Videochat = True
            Return True
        End Function

        Public Sub closeVideo()
            Videochat = False
            VideoBmp = Nothing
        End Sub

        ''' <summary>The remote-desktop options (colour depth, interval, cursor) are read when the next call connects.</summary>
        Public Sub UpdateRemoteDesktopSettings()
            If RemoteDesktop Then RaiseEvent UpdateVideoDevice()
        End Sub

    End Class

End Namespace
