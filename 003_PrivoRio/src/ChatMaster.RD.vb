Partial Public Class ChatMaster
    Inherits OM.Plugin.Details
    Implements IRemoteForm

#Region "Ringing and call status"

    ''' <summary>
    ''' One ring for the whole client: a call or share request rings until it is answered,
    ''' declined or cancelled.
    ''' </summary>
    Private Shared _ringPlayer As IPlaySound

    Public Sub Playring()
        Try
            If Not IS_RING_SOUND Then Exit Sub
            If _ringPlayer Is Nothing Then
                _ringPlayer = GetSoundDeviceInterface(MESSAGE_SOUND_DEVICE)
                _ringPlayer.IsLooping = True
            End If
            _ringPlayer.PlaySound(RING_SOUND)
        Catch ex As Exception
            LogData("Playring", ex)
        End Try
    End Sub

    Public Sub StopRinging()
        Try
            If _ringPlayer IsNot Nothing Then _ringPlayer.StopPlay()
        Catch ex As Exception
            LogData("StopRinging", ex)
        End Try
    End Sub

    ''' <summary>The "Calling..." text of the chat goes; the status line is hidden when it shows this chat.</summary>
    Public Sub ClearCallingMessage(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            xArg.CallingMessage = String.Empty
            If _sendKey IsNot Nothing AndAlso xArg.Key = _sendKey.Bare Then HideChatStatus(False)
        Catch ex As Exception
            LogData("ClearCallingMessage", ex)
        End Try
    End Sub

    ''' <summary>An outgoing call request stops waiting: its ring and calling state end.</summary>
    Public Sub StopVoiceRequestTimer()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If CALLREQUEST_KEY IsNot Nothing AndAlso xArg IsNot Nothing AndAlso CALLREQUEST_KEY.Equals(xArg.Key) Then
                ClearCallingMessage(xArg)
            End If
        Catch ex As Exception
            LogData("StopVoiceRequestTimer", ex)
        End Try
    End Sub

#End Region

#Region "RDPro helpers"

    ''' <summary>
    ''' A screen-share signal (cmd 154) from another user: with RD-Pro switched off the sharer is told
    ''' so; otherwise the chat it belongs to handles it (a one-to-one offer or view request opens the
    ''' chat when it is not open).
    ''' </summary>
    Public Shared Sub ReceiveRDProSignal(msg As OM.Packet.protocol.client.Message)
        Try
            If msg Is Nothing OrElse msg.From Is Nothing Then Exit Sub
            If Not BELREDOR.RDPro.RdProSettings.Enabled Then
                ReplyRDProSwitchedOff(msg)
                Exit Sub
            End If
            If UserID(msg.From) = CStr(ExClient.Client().UserId) Then Exit Sub
            Dim u As LUser = UserCollection.GetUser(CInt(UserID(msg.From)))
            If u Is Nothing Then Exit Sub
            Dim key As String = If(msg.HasAttribute("g"), msg.GetAttribute("g"), msg.From.Bare)
            Dim f As ChatMaster = GetCallForm(key)
            If f Is Nothing AndAlso Not msg.HasAttribute("g") AndAlso (msg.HasAttribute("P") OrElse msg.HasAttribute("R")) Then
                f = ICHAT_TABS.OpenChatWindow(u, True, True)
            End If
            If f Is Nothing Then
                LogData("RDPro: signal from " & u.Name & " dropped - no chat open for " & key)
                Exit Sub
            End If
            f.HandleRDProSignal(ICHAT_TABS.GetExtendsArg(f, key), msg, u.Name)
        Catch ex As Exception
            LogData("ReceiveRDProSignal", ex)
        End Try
    End Sub

    Private Shared Sub SetRDProRemoteOs(chatKey As String, os As String)
        If String.IsNullOrEmpty(chatKey) Then Return
        SyncLock _rdProFallbackLock
            _rdProRemoteOs(chatKey) = If(os, String.Empty).ToLowerInvariant()
        End SyncLock
    End Sub

    ''' <summary>The OS the peer advertised in its screen-share signals ("" when unknown).</summary>
    Private Shared Function GetRDProRemoteOs(chatKey As String) As String
        If String.IsNullOrEmpty(chatKey) Then Return String.Empty
        SyncLock _rdProFallbackLock
            Dim os As String = Nothing
            If _rdProRemoteOs.TryGetValue(chatKey, os) Then Return os
        End SyncLock
        Return String.Empty
    End Function

    ''' <summary>True only for a peer known to run something else than Windows; an unknown OS counts as Windows.</summary>
    Private Shared Function IsRemoteOsNonWindows(chatKey As String) As Boolean
        Dim os As String = GetRDProRemoteOs(chatKey)
        Return Not String.IsNullOrEmpty(os) AndAlso Not os.StartsWith("win")
    End Function

    ''' <summary>The tag of one direction of the chat's share ("" when none).</summary>
    Private Function RDProDirTag(chatKey As String, role As BELREDOR.RDPro.RdProRole) As String
        Dim tag As String = Nothing
        If role = BELREDOR.RDPro.RdProRole.Host Then
            _rdProHostTag.TryGetValue(chatKey, tag)
        Else
            _rdProViewerTag.TryGetValue(chatKey, tag)
        End If
        Return If(tag, String.Empty)
    End Function

    ''' <summary>After a started share: the host direction shows as sharing and the share popup comes up.</summary>
    Private Function PresentRDProView(xArg As ExtendsChatArgs) As Action
        Dim key As String = xArg.Key
        Return Sub()
                   SetRDProDirTag(key, BELREDOR.RDPro.RdProRole.Host, "G")
                   ShowRDProHostPopup(key)
               End Sub
    End Function

    ''' <summary>
    ''' With a session already running, its popup is rebuilt for the new share (hide = the old
    ''' layout goes first).
    ''' </summary>
    Private Function HideRDProView(chatKey As String, hide As Boolean) As Action
        Return Sub()
                   If hide Then HideRDProHostPopup(chatKey)
                   SetRDProDirTag(chatKey, BELREDOR.RDPro.RdProRole.Host, "G")
                   ShowRDProHostPopup(chatKey)
               End Sub
    End Function

    Private Sub CloseRDProOption()
        Try
            Dim f = fdesktoptest
            fdesktoptest = Nothing
            If f Is Nothing Then Return
            RemoveHandler f.OnShareMyScreen, AddressOf OnRDProShareMyScreen
            RemoveHandler f.OnViewTheirScreen, AddressOf OnRDProViewTheirScreen
            RemoveHandler f.OnClose, AddressOf OnRDProOptionClose
            If Not f.IsDisposed Then f.Close()
        Catch ex As Exception
            LogData("CloseRDProOption", ex)
        End Try
    End Sub

    ''' <summary>Shows the option popup beside the chat tools, its choices handled here.</summary>
    Private Sub ShowRDProOption(f As BELREDOR.RDPro.frmRDProOption)
        fdesktoptest = f
        AddHandler f.OnShareMyScreen, AddressOf OnRDProShareMyScreen
        AddHandler f.OnViewTheirScreen, AddressOf OnRDProViewTheirScreen
        AddHandler f.OnClose, AddressOf OnRDProOptionClose
        f.Location = GetChatToolLocation(f.Width, f.Height)
        f.Show()
    End Sub

    Private Sub OnRDProOptionClose()
        CloseRDProOption()
    End Sub

    ''' <summary>The tooltip of the screen-share icon tells how a running share is carried; False when no share runs.</summary>
    Private Function RefreshRDTooltip() As Boolean
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Return False
            Dim tip As String
            If BELREDOR.RDPro.RdProSessions.IsActive(xArg.Key) Then
                tip = If(AggregateRDProTag(xArg.Key) = "G", TipDirectP2P, TipEstablishingP2P)
            ElseIf IsTeamTalkShareLive(xArg.Key) OrElse "G".Equals(xArg.remotedesktopTag) Then
                tip = TipVoipServer
            Else
                Return False
            End If
            ToolTip1.SetToolTip(picViewDesktopTest, ChangeLanguageForText(tip))
            Return True
        Catch ex As Exception
            LogData("RefreshRDTooltip", ex)
            Return False
        End Try
    End Function

    ''' <summary>The peer told which share it can offer: the share icon of the chat is shown or hidden again.</summary>
    Private Sub UpdateScreensharingMenus(chatKey As String, enabled As Boolean)
        Try
            Dim xArg As ExtendsChatArgs = GetRDProArg(chatKey)
            If xArg IsNot Nothing Then EnforceRDProIconVisibility(xArg)
        Catch ex As Exception
            LogData("UpdateScreensharingMenus", ex)
        End Try
    End Sub

    ''' <summary>The peer's view request is accepted: this screen is shared with the control it asked for.</summary>
    Private Sub AcceptScreenShare(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Return
            HookRDProEvents()
            Dim allow As Boolean = BELREDOR.RDPro.RdProSessions.Host(xArg.Key).OfferViewCapability
            Dim who As String = GetRDProPeerName(xArg)
            RunRDProInBackground("host.start (view request)",
                Sub()
                    If StartRDProHost(xArg, allow, who) <> 0 Then Throw New InvalidOperationException(ChangeLanguageForText("RDPro remote browser start failed."))
                End Sub, PresentRDProView(xArg), xArg.Key)
        Catch ex As Exception
            LogData("AcceptScreenShare", ex)
        End Try
    End Sub

    ''' <summary>The host moved the share to TeamTalk after its wait ran out: this side drops its RD-Pro view state.</summary>
    Private Sub CancelRDProAfterTimeoutFallback(xArg As ExtendsChatArgs, reason As String)
        Try
            If xArg Is Nothing Then Return
            _rdProPendingViewOffers.Remove(xArg.Key)
            BELREDOR.RDPro.RdProSessions.TakeViewRequestPending(xArg.Key)
            EndRDProCallingUi(xArg.Key)
            LogData("RDPro: host fell back to TeamTalk (" & reason & ") for " & xArg.Key)
            ShowRDProStatus(ChangeLanguageForText("The other side switched the screen share to TeamTalk."))
        Catch ex As Exception
            LogData("CancelRDProAfterTimeoutFallback", ex)
        End Try
    End Sub

    ''' <summary>The peer signed off while this side viewed its screen.</summary>
    Private Sub StopViewerOnPeerSignoff(xArg As ExtendsChatArgs)
        StopRDProViewerSession(xArg, False, "peer signed off")
    End Sub

    Private Sub StopRDProViewerSession(xArg As ExtendsChatArgs, notifyPeer As Boolean, Optional reason As String = "")
        StopRDProSession(xArg, notifyPeer, reason, "", BELREDOR.RDPro.RdProRole.Viewer)
    End Sub

    ''' <summary>Kinds of the notices the client shows itself about a refused screen-share step.</summary>
    Private Enum PacketType
        PRIVILEGE_VIOLATION = 1
        StopRemoteScreen = 2
    End Enum

    ''' <summary>The share icon, shown next to a notice about the screen share.</summary>
    Private ReadOnly Property twinkleImage As Image
        Get
            Return GetRDProIcon(False)
        End Get
    End Property

    ''' <summary>Shows the user a notice of this client (a step the user's privileges refuse).</summary>
    Private Sub SendMessageToClient(icon As Image, kind As String, state As String, what As String)
        Try
            LogData("RDPro: notice " & kind & " " & state & " " & what)
            ShowErrornotification(ChangeLanguageForText("You are not allowed to stop the remote screen."))
        Catch ex As Exception
            LogData("SendMessageToClient", ex)
        End Try
    End Sub

    ''' <summary>The share popup's control box: the running share lets the viewer's mouse and keyboard act ("1") or not ("0").</summary>
    Private Sub ShareRDProCursorToCurrentSession(chatKey As String, allow As String)
        Try
            Dim applied As Boolean = BELREDOR.RDPro.RdProSessions.SetHostAllowControl(chatKey, allow = "1")
            LogData("RDPro: allow control " & allow & " for " & chatKey & " applied=" & applied)
        Catch ex As Exception
            LogData("ShareRDProCursorToCurrentSession", ex)
        End Try
    End Sub

    ''' <summary>A background RD-Pro step failed: a TeamTalk fallback takes it over when one is pending, else the error shows.</summary>
    Private Sub OnRDProStepFailed(what As String, fallbackChatKey As String, message As String)
        Try
            If Not String.IsNullOrEmpty(fallbackChatKey) Then
                If String.Equals(_rdProGroupHostRoom, fallbackChatKey) Then _rdProGroupHostRoom = Nothing
                If RunRDProTeamTalkFallbackNow(fallbackChatKey, what & " failed: " & message) Then Return
            End If
            ShowRDProError(message)
        Catch ex As Exception
            LogData("OnRDProStepFailed", ex)
        End Try
    End Sub

#End Region

#Region "RDPro group viewer"

    ''' <summary>The agent shows the remote screen in its own window; the chat tells whose screen it is.</summary>
    Private Sub ShowRDProViewerWindow(roomKey As String, hostName As String)
        LogData("RDPro group: viewer window of " & hostName & " open for " & roomKey)
        ShowRDProStatus(String.Format("{0} {1}", ChangeLanguageForText("You are viewing the screen of"), hostName))
    End Sub

    ''' <summary>Host side: punches the direct route toward a viewer that answered the group offer.</summary>
    Private Sub StartRDProGroupHostViewer(roomKey As String, viewerCandidates As String)
        Try
            BELREDOR.RDPro.RdProSessions.AddPeerCandidates(roomKey, viewerCandidates)
        Catch ex As Exception
            LogData("StartRDProGroupHostViewer", ex)
        End Try
    End Sub

    ''' <summary>Forgets every view state of a room (offers, pending request, viewer) and resets its icon.</summary>
    Private Sub ClearRDProGroupSession(roomKey As String, reason As String)
        Try
            _rdProGroupJoining.Remove(roomKey)
            _rdProGroupViewHost.Remove(roomKey)
            _rdProGroupRejoinHost.Remove(roomKey)
            _rdProGroupRequestHost.Remove(roomKey)
            BELREDOR.RDPro.RdProSessions.TakeViewRequestPending(roomKey)
            If BELREDOR.RDPro.RdProSessions.IsViewing(roomKey) Then BELREDOR.RDPro.RdProSessions.StopDirection(roomKey, BELREDOR.RDPro.RdProRole.Viewer)
            Dim xArg As ExtendsChatArgs = GetRDProArg(roomKey)
            If xArg IsNot Nothing Then ResetRDProUiToDefault(xArg, reason)
        Catch ex As Exception
            LogData("ClearRDProGroupSession", ex)
        End Try
    End Sub

#End Region

#Region "TeamTalk remote desktop"

    ''' <summary>The RD-Pro share could not run: the same screen is shared over TeamTalk when that fallback is on.</summary>
    Private Sub StartTeamTalkDesktopFallback(xArg As ExtendsChatArgs, hShareWnd As IntPtr, shareDesktop As Boolean, why As String)
        Try
            If xArg Is Nothing Then Return
            If Not BELREDOR.RDPro.RdProSettings.FallbackToTeamTalk Then
                LogData("RDPro: TeamTalk fallback is off - no share for " & xArg.Key & " (" & why & ")")
                ShowRDProStatus(ChangeLanguageForText("Remote Desktop could not connect."))
                Return
            End If
            SendTeamTalkDesktopShareDirect(xArg, hShareWnd, shareDesktop)
        Catch ex As Exception
            LogData("StartTeamTalkDesktopFallback", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shares this screen (or one window) over TeamTalk: in a group the members join the channel at
    ''' once (D), in a one-to-one chat the peer is asked (R) and joins when it accepts.
    ''' </summary>
    Private Sub SendTeamTalkDesktopShareDirect(xArg As ExtendsChatArgs, hShareWnd As IntPtr, shareDesktop As Boolean)
        Try
            If xArg Is Nothing OrElse xArg.SendKey Is Nothing Then Return
            Dim isGroup As Boolean = xArg.IsGroupChat OrElse xArg.IsChatRoom
            Dim channel As String
            If isGroup Then
                channel = xArg.Key & "^" & GetUniqueAlphaNumericID()
            Else
                channel = CStr(ExClient.Client().UserId) & "^" & CStr(xArg.ToUser.UserId) & "^" & GetUniqueAlphaNumericID()
            End If
            xArg.Dchannel = channel
            xArg.Dsender = ExClient.Client().Displayname
            If isGroup Then
                xArg.RD = New OM.RD.RemoteDesktop()
                ADDRDhandler(xArg)
                REMOTEDESK = True
                REMOTEDESK_KEY = xArg.Key
                xArg.RD.ConnectToServer(IS_SSL_VOIP_SERVER, ExClient.Client().ServerIP, True, ExClient.Client().Displayname, GetRDProGroupName(xArg), channel,
                                        True, False, False, If(shareDesktop, IntPtr.Zero, hShareWnd), True, 0, False, Is_Above_1_9_22_Server())
                For Each member As RdProGroupMember In GetOnlineGroupMembers(xArg)
                    Dim m As New OM.Packet.protocol.client.Message()
                    m.Type = OM.Packet.protocol.client.MessageType.chat
                    m.To = member.ToJid
                    m.SetAttribute("cmd", 54)
                    m.SetAttribute("D", "1")
                    m.SetAttribute("K", channel)
                    m.SetAttribute("gkey", xArg.Key)
                    If xArg.IsChatRoom Then m.SetAttribute("chatroom", "1")
                    ExClient.Client().Send(m)
                Next
                ChangeRemoteDesktopImage(xArg, "G")
            Else
                Dim m As New OM.Packet.protocol.client.Message()
                m.Type = OM.Packet.protocol.client.MessageType.chat
                m.To = xArg.SendKey
                m.SetAttribute("mt", 2)
                m.SetAttribute("cmd", 54)
                m.SetAttribute("R", "1")
                m.SetAttribute("K", channel)
                ExClient.Client().Send(m)
                CALLREQUEST = True
                CALLREQUEST_KEY = xArg.Key
                ChangeRemoteDesktopImage(xArg, "R", False, True)
            End If
            LogData("RDPro: TeamTalk desktop share sent for " & xArg.Key & " channel=" & channel)
        Catch ex As Exception
            LogData("SendTeamTalkDesktopShareDirect", ex)
        End Try
    End Sub

    ''' <summary>
    ''' One part of a TeamTalk call leaves its channel: "V" voice, "E" video, "RD" the remote
    ''' desktop (closeSecond: the second one, RDB).
    ''' </summary>
    Public Sub CloseRD(xArg As ExtendsChatArgs, what As String, Optional name As String = "", Optional notify As Boolean = False, Optional closeSecond As Boolean = False)
        Try
            If xArg Is Nothing Then Exit Sub
            Select Case what
                Case "V"
                    If xArg.RDVC IsNot Nothing Then
                        RemoveRDVChandler(xArg)
                        xArg.RDVC.ClearP2PVoice()
                        xArg.RDVC.DeActivatePopup()
                        xArg.RDVC.Voicechat = False
                        xArg.RDVC = Nothing
                    End If
                    If VOICECALL_KEY = xArg.Key Then VOICECALL = False
                    ChangeVoicechatImage(xArg, "", False, False)
                Case "E"
                    If xArg.RDV IsNot Nothing Then
                        xArg.RDV.DeActivatePopup()
                        xArg.RDV.Videochat = False
                        xArg.RDV = Nothing
                    End If
                    If VOICECALL_KEY = xArg.Key Then VIDEOCALL = False
                    ChangeVideochatImage(xArg, "", False, False)
                Case Else
                    If closeSecond Then
                        If xArg.RDB IsNot Nothing Then xArg.RDB.CloseClient("RD")
                        xArg.RDB = Nothing
                    Else
                        If xArg.RD IsNot Nothing Then xArg.RD.CloseClient("RD")
                        xArg.RD = Nothing
                        If REMOTEDESK_KEY = xArg.Key Then REMOTEDESK = False
                        ChangeRemoteDesktopImage(xArg, "", False, False)
                    End If
            End Select
            If xArg.RDVC Is Nothing AndAlso xArg.RDV Is Nothing Then AddMuteMicIcon(xArg, False)
        Catch ex As Exception
            LogData("CloseRD", ex)
        End Try
    End Sub

    ''' <summary>Ends the calls that still run before a new one starts (one call at a time).</summary>
    Public Sub ClosePreviousRD()
        Try
            For Each key As String In New String() {VOICECALL_KEY, REMOTEDESK_KEY}
                If String.IsNullOrEmpty(key) Then Continue For
                DropP2PVoice(key)
                DropP2PVideo(key)
                DropP2PVideoRoom(key)
                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(key)
                Dim f As ChatMaster = GetCallForm(key)
                If xArg Is Nothing OrElse f Is Nothing Then Continue For
                f.CloseRD(xArg, "V")
                f.CloseRD(xArg, "E")
                f.CloseRD(xArg, "RD")
            Next
            VOICECALL = False
            VIDEOCALL = False
            REMOTEDESK = False
        Catch ex As Exception
            LogData("ClosePreviousRD", ex)
        End Try
    End Sub

    ''' <summary>The chat window of a chat key (one-to-one or group), or Nothing.</summary>
    Private Shared Function GetCallForm(key As String) As ChatMaster
        If String.IsNullOrEmpty(key) Then Return Nothing
        If ICHAT_TABS.IsChatFormExsits(key) Then Return ICHAT_TABS.GetChatForm(key)
        If ICHAT_TABS.IsGroupChatFormExsits(key) Then Return ICHAT_TABS.GetGroupChatForm(key)
        Return Nothing
    End Function

    Public Sub ADDRDhandler(xArg As ExtendsChatArgs)
        Try
            AddHandler xArg.RD.rdclose, AddressOf OnRemoteDesktopClose
            AddHandler xArg.RD.VoiceOrVideoTerminate, AddressOf OnRemoteDesktopClose
        Catch ex As Exception
            LogData("ADDRDhandler", ex)
        End Try
    End Sub

    Public Sub ADDRDBhandler(xArg As ExtendsChatArgs)
        Try
            AddHandler xArg.RDB.rdclose, AddressOf OnRemoteDesktopClose
        Catch ex As Exception
            LogData("ADDRDBhandler", ex)
        End Try
    End Sub

    Public Sub ADDRDVhandler(xArg As ExtendsChatArgs)
        Try
            AddHandler xArg.RDV.OnMuteMic, AddressOf OnMuteMicIcon
            AddHandler xArg.RDV.VoiceOrVideoTerminate, AddressOf OnVoiceVideoTerminate
            AddHandler xArg.RDV.UserJoinVoicechat, AddressOf OnUserJoinedVoiceChat
            AddHandler xArg.RDV.UserLeftVoicechat, AddressOf OnUserLeftVoicechat
        Catch ex As Exception
            LogData("ADDRDVhandler", ex)
        End Try
    End Sub

    Private Sub OnRemoteDesktopClose()
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                              Dim xArg As ExtendsChatArgs = If(String.IsNullOrEmpty(REMOTEDESK_KEY), GetExtendsArg(), ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY))
                                              If xArg IsNot Nothing Then CloseRD(xArg, "RD")
                                          End Sub))
        Catch ex As Exception
            LogData("OnRemoteDesktopClose", ex)
        End Try
    End Sub

    Private Sub OnMuteMicIcon(isMute As Boolean)
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                              Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                                              If xArg IsNot Nothing Then xArg.MuteChatTag = If(isMute, "S", "")
                                              picMicMute.Image = GetmuteImage(False)
                                          End Sub))
        Catch ex As Exception
            LogData("OnMuteMicIcon", ex)
        End Try
    End Sub

    Private Sub OnVoiceChatcall()
        Try
            BeginInvoke(New MethodInvoker(Sub() RefreshVoiceTooltip()))
        Catch ex As Exception
            LogData("OnVoiceChatcall", ex)
        End Try
    End Sub

    Private Sub OnUserJoinedVoiceChat(name As String)
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                              Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                                              If xArg Is Nothing Then Return
                                              If VIDEOCALL Then ICHAT_TABS.UserJoinedVideoChat(Me, xArg, name) Else ICHAT_TABS.UserJoinedVoiceChat(Me, xArg, name)
                                          End Sub))
        Catch ex As Exception
            LogData("OnUserJoinedVoiceChat", ex)
        End Try
    End Sub

    Private Sub OnUserLeftVoicechat(name As String)
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                              Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                                              If xArg Is Nothing Then Return
                                              If VIDEOCALL Then ICHAT_TABS.UserLeftVideochat(Me, xArg, name) Else ICHAT_TABS.UserLeftVoicechat(Me, xArg, name)
                                          End Sub))
        Catch ex As Exception
            LogData("OnUserLeftVoicechat", ex)
        End Try
    End Sub

#End Region

#Region "Voice and video in the chat"

    ''' <summary>The call of the chat in view ended: its P2P legs, TeamTalk shells and icons go.</summary>
    Public Sub VoiceVideoTerminate()
        Try
            Dim xArg As ExtendsChatArgs = If(String.IsNullOrEmpty(VOICECALL_KEY), GetExtendsArg(), ICHAT_TABS.GetExtendsArg(VOICECALL_KEY))
            If xArg Is Nothing Then xArg = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub
            StopRinging()
            DropP2PVoice(xArg.Key)
            DropP2PVideo(xArg.Key)
            CloseRD(xArg, "V")
            CloseRD(xArg, "E")
            xArg.Iscallmsg = False
            CALLREQUEST = False
            ICHAT_TABS.RemoveVoiceChatIcon(Me, xArg)
            ClearStaleCallFlags()
        Catch ex As Exception
            LogData("VoiceVideoTerminate", ex)
        End Try
    End Sub

    ''' <summary>The video of the chat closes in the chat window: the video icon and its call state reset.</summary>
    Public Sub VideoCloseInChat(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            If xArg.RDV IsNot Nothing Then xArg.RDV.DeActivatePopup()
            If VOICECALL_KEY = xArg.Key Then VIDEOCALL = False
            ClearCallingMessage(xArg)
            ChangeVideochatImage(xArg, "", False, False)
            If xArg.RDVC Is Nothing Then AddMuteMicIcon(xArg, False)
        Catch ex As Exception
            LogData("VideoCloseInChat", ex)
        End Try
    End Sub

    ''' <summary>The video button: a ringing or running video call is cancelled or ended, else a video call is requested.</summary>
    Public Sub Video_click(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            If xArg.VideoChatTag.Equals("G") OrElse xArg.VideoChatTag.Equals("R") Then
                StopVoiceRequestTimer()
                StopRinging()
                DropP2PVideo(xArg.Key)
                DropP2PVideoRoom(xArg.Key)
                CancelVideoChatcmd()
                CloseRD(xArg, "E")
                CALLREQUEST = False
                Exit Sub
            End If
            If VOICECALL OrElse VIDEOCALL OrElse CALLREQUEST Then Exit Sub
            xArg.Vchannel = GetUniqueChannelname()
            xArg.Vsender = ExClient.Client().Displayname
            Actions.GetVoiceCodecSettingsFromServer(xArg, CAD.RB_VIDEO_CALL)
        Catch ex As Exception
            LogData("Video_click", ex)
        End Try
    End Sub

    ''' <summary>The voice button: a ringing or running voice call is cancelled or ended, else a voice call is requested.</summary>
    Public Sub Voicechat_click(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            If xArg.VoiceChatTag.Equals("G") OrElse xArg.VoiceChatTag.Equals("R") Then
                StopVoiceRequestTimer()
                StopRinging()
                DropP2PVoice(xArg.Key)
                CancelVoiceChatcmd(xArg)
                CloseRD(xArg, "V")
                CALLREQUEST = False
                Exit Sub
            End If
            If VOICECALL OrElse VIDEOCALL OrElse CALLREQUEST Then Exit Sub
            xArg.Vchannel = GetUniqueChannelname()
            xArg.Vsender = ExClient.Client().Displayname
            Actions.GetVoiceCodecSettingsFromServer(xArg, CAD.None)
        Catch ex As Exception
            LogData("Voicechat_click", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The server answered a voice call request with its codec settings: the request rings the peer
    ''' (one-to-one: with P2P pin and candidates when RD-Pro voice is on) or the room.
    ''' </summary>
    Public Sub SendVoiceCallRequest(xArg As ExtendsChatArgs, codecMsg As OM.Packet.protocol.client.Message)
        Try
            If xArg Is Nothing OrElse xArg.SendKey Is Nothing Then Exit Sub
            Dim isGroup As Boolean = xArg.IsGroupChat OrElse xArg.IsChatRoom
            Dim msg As OM.Packet.protocol.client.Message = NewCallRequest(xArg, codecMsg, 56, If(isGroup, OM.Packet.protocol.client.MessageType.groupchat, OM.Packet.protocol.client.MessageType.groupvoicechat))
            xArg.RDVC = New OM.RD.RemoteDesktop()
            ADDRDVChandler(xArg)
            ChangeVoicechatImage(xArg, "R", False, True)
            StartRingingForVoiceCall()
            If isGroup Then
                ICHAT_TABS.AddCallRequsers(Me, xArg)
                MarkP2PRoomInvite(xArg, msg)
            ElseIf TrySendVoiceCallRequestP2P(xArg, msg) Then
                Exit Sub
            End If
            ExClient.Client().Send(msg)
        Catch ex As Exception
            LogData("SendVoiceCallRequest", ex)
        End Try
    End Sub

    ''' <summary>As SendVoiceCallRequest, for a video call.</summary>
    Public Sub SendVideoCallRequest(xArg As ExtendsChatArgs, codecMsg As OM.Packet.protocol.client.Message)
        Try
            If xArg Is Nothing OrElse xArg.SendKey Is Nothing Then Exit Sub
            Dim isGroup As Boolean = xArg.IsGroupChat OrElse xArg.IsChatRoom
            Dim msg As OM.Packet.protocol.client.Message = NewCallRequest(xArg, codecMsg, 55, If(isGroup, OM.Packet.protocol.client.MessageType.MChat, OM.Packet.protocol.client.MessageType.Voice))
            ChangeVideochatImage(xArg, "R", False, True)
            StartRingingForVoiceCall()
            If isGroup Then
                ICHAT_TABS.AddCallRequsers(Me, xArg)
            ElseIf TrySendVideoCallRequestP2P(xArg, msg) Then
                Exit Sub
            End If
            ExClient.Client().Send(msg)
        Catch ex As Exception
            LogData("SendVideoCallRequest", ex)
        End Try
    End Sub

    ''' <summary>As SendVoiceCallRequest, for a TeamTalk screen share the peer (or room) is asked to watch.</summary>
    Public Sub SendDesktopShareRequest(xArg As ExtendsChatArgs, codecMsg As OM.Packet.protocol.client.Message, name As String)
        Try
            If xArg Is Nothing OrElse xArg.SendKey Is Nothing Then Exit Sub
            Dim isGroup As Boolean = xArg.IsGroupChat OrElse xArg.IsChatRoom
            xArg.Dchannel = If(String.IsNullOrEmpty(xArg.Vchannel), GetUniqueChannelname(), xArg.Vchannel)
            xArg.Dsender = ExClient.Client().Displayname
            Dim msg As OM.Packet.protocol.client.Message = NewCallRequest(xArg, codecMsg, 54, If(isGroup, OM.Packet.protocol.client.MessageType.groupchat, OM.Packet.protocol.client.MessageType.chat))
            msg.SetAttribute("K", xArg.Dchannel)
            ChangeRemoteDesktopImage(xArg, "R", False, True)
            StartRingingForVoiceCall()
            If isGroup Then ICHAT_TABS.AddCallRequsers(Me, xArg)
            ExClient.Client().Send(msg)
        Catch ex As Exception
            LogData("SendDesktopShareRequest", ex)
        End Try
    End Sub

    ''' <summary>A call request (R=1) on the chat's channel; the chat now waits for the answer (CALLREQUEST).</summary>
    Private Function NewCallRequest(xArg As ExtendsChatArgs, codecMsg As OM.Packet.protocol.client.Message, cmd As Integer, type As OM.Packet.protocol.client.MessageType) As OM.Packet.protocol.client.Message
        Dim msg As New OM.Packet.protocol.client.Message()
        msg.Type = type
        msg.To = xArg.SendKey
        If Not (xArg.IsGroupChat OrElse xArg.IsChatRoom) Then msg.SetAttribute("mt", 2)
        msg.SetAttribute("cmd", cmd)
        msg.SetAttribute("R", "1")
        msg.SetAttribute("K", xArg.Vchannel)
        If xArg.IsChatRoom Then msg.SetAttribute("chatroom", "1")
        If codecMsg IsNot Nothing AndAlso Not String.IsNullOrEmpty(codecMsg.Body) Then msg.SetAttribute("codecsettings", codecMsg.Body)
        CALLREQUEST = True
        CALLREQUEST_KEY = xArg.Key
        xArg.Iscallmsg = False
        Return msg
    End Function

    ''' <summary>How many members of a group call request have not answered yet.</summary>
    Public Function CheckCallRequestUsersCount(xArg As ExtendsChatArgs) As Integer
        If xArg Is Nothing OrElse xArg.CallRequsers Is Nothing Then Return 0
        Return xArg.CallRequsers.Count
    End Function

    ''' <summary>A member declined a group call (kind "voice", "video" or "remotedesktop"): its call icon in the member list goes back to its presence.</summary>
    Public Sub GreyIconCmd(xArg As ExtendsChatArgs, userId As String, kind As String)
        Try
            If xArg Is Nothing OrElse (Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom) Then Exit Sub
            Dim u As LUser = UserCollection.GetUser(CInt(userId))
            If u Is Nothing Then Exit Sub
            Dim s As String = GetStatusImagePath(u)
            webChat.Document.InvokeScript("changeuserstatusingroup", New String() {xArg.Key, StringHelper.EscapeSingleQuotesOnly(u.Name), s, s, "D"})
            LogData("call request (" & kind & ") declined by " & u.Name & " in " & xArg.Key)
        Catch ex As Exception
            LogData("GreyIconCmd", ex)
        End Try
    End Sub

    ''' <summary>A call request of the chat is over (declined, answered elsewhere or withdrawn): its panel, alert and ring go, and no request waits.</summary>
    Public Sub HideVoiceVideoRequestPanel(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            StopRinging()
            CALLREQUEST = False
            xArg.reqPanel = False
            reqPanel.Controls.Clear()
            reqPanel.Visible = False
            ToggleVoipNotification(xArg, False)
            CloseSystemTrayCallalert()
        Catch ex As Exception
            LogData("HideVoiceVideoRequestPanel", ex)
        End Try
    End Sub

    ''' <summary>The tooltip of the voice icon tells how the call of the chat in view is carried.</summary>
    Private Sub RefreshVoiceTooltip()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub
            Dim tip As String = "Voice Call"
            Dim c As P2PVoiceCall = GetP2PVoice(xArg.Key)
            Dim rc As P2PRoomCall = GetP2PRoom(xArg.Key)
            If c IsNot Nothing Then
                tip = If(c.HasPeer(), TipDirectP2P, TipEstablishingP2P)
            ElseIf rc IsNot Nothing AndAlso Not rc.Ended Then
                tip = If(rc.HasPeer(), TipDirectP2P, TipEstablishingP2P)
            ElseIf xArg.RDVC IsNot Nothing AndAlso xArg.RDVC.Voicechat Then
                tip = TipVoipServer
            End If
            ToolTip1.SetToolTip(picVoiceChat, ChangeLanguageForText(tip))
        Catch ex As Exception
            LogData("RefreshVoiceTooltip", ex)
        End Try
    End Sub

    ''' <summary>Refreshes the voice tooltip of the window that shows this chat.</summary>
    Private Shared Sub RefreshVoiceTooltip(key As String)
        Dim f As ChatMaster = GetCallForm(key)
        If f IsNot Nothing AndAlso f._sendKey IsNot Nothing AndAlso String.Equals(f._sendKey.Bare, key) Then f.RefreshVoiceTooltip()
    End Sub

    ''' <summary>The mute state of the running call shows on the mic icon of its window.</summary>
    Private Shared Sub UpdateMuteImage(muted As Boolean)
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
            If xArg Is Nothing Then Return
            xArg.MuteChatTag = If(muted, "S", "")
            Dim f As ChatMaster = GetCallForm(VOICECALL_KEY)
            If f IsNot Nothing Then f.picMicMute.Image = f.GetmuteImage(False)
        Catch ex As Exception
            LogData("UpdateMuteImage", ex)
        End Try
    End Sub

    ''' <summary>The chat's own mic state (MuteChatTag "S" = muted) is applied to a P2P video call.</summary>
    Private Sub MuteOrResumeStream(key As String, vc As P2PVideoCall)
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(key)
            If xArg Is Nothing OrElse vc Is Nothing OrElse vc.Video Is Nothing Then Return
            vc.Video.SetMuted(String.Equals(xArg.MuteChatTag, "S"))
        Catch ex As Exception
            LogData("MuteOrResumeStream", ex)
        End Try
    End Sub

    Private Function GetChatArgs() As ExtendsChatArgs
        Return GetExtendsArg()
    End Function

    ''' <summary>The picture of the video button for a video tag (the popup shows it until the stream starts).</summary>
    Private Function GetVideoImage(xArg As ExtendsChatArgs, videoTag As String) As Bitmap
        Select Case videoTag
            Case "G" : Return My.Resources.video_stop
            Case "RE" : Return My.Resources.video_play
            Case "R", "E" : Return My.Resources.video_o
            Case Else : Return My.Resources.video_grey
        End Select
    End Function

    ''' <summary>A member joined or left a P2P video room: its icon in the group's member list changes.</summary>
    Private Shared Sub SetVideoRoomParticipantIcon(frm As ChatMaster, xArg As ExtendsChatArgs, name As String, isJoin As Boolean)
        Try
            If isJoin Then
                ICHAT_TABS.UserJoinedVideoChat(frm, xArg, name)
            Else
                Dim u As LUser = UserCollection.GetUserByName(name)
                Dim s As String = frm.GetStatusImagePath(u)
                frm.webChat.Document.InvokeScript("changeuserstatusingroup", New String() {xArg.Key, StringHelper.EscapeSingleQuotesOnly(name), s, s, "D"})
            End If
        Catch ex As Exception
            LogData("SetVideoRoomParticipantIcon", ex)
        End Try
    End Sub

#End Region

#Region "Chat tool icons"

    Private Sub picVoiceChat_Click(sender As Object, e As EventArgs) Handles picVoiceChat.Click
        Voicechat_click(GetExtendsArg())
    End Sub

    Private Sub picVideoChat_Click(sender As Object, e As EventArgs) Handles picVideoChat.Click
        Video_click(GetExtendsArg())
    End Sub

    ''' <summary>
    ''' The RD-Pro icon: groups get their own popup; a one-to-one chat asks to stop a running
    ''' session, else opens the option popup (share, view, allow control) while the peer is online.
    ''' </summary>
    Private Sub RemoteDesktopTest_click(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Return
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                RemoteDesktopTestGroup_click(xArg)
                Return
            End If
            If BELREDOR.RDPro.RdProSessions.IsActive(xArg.Key) Then
                If AskRDPro(Modcommon.ChangeLanguageForText("Stop the Remote Desktop session?")) = 1 Then
                    StopRDProSession(xArg, True, "", "", BELREDOR.RDPro.RdProSessions.RoleOf(xArg.Key))
                    ShowRDProStatus(Modcommon.ChangeLanguageForText("Remote Desktop session stopped."))
                End If
                Return
            End If
            Dim peer As LUser = If(xArg.ToUser Is Nothing, Nothing, UserCollection.GetUser(CInt(xArg.ToUser.UserId)))
            Dim online As Boolean = peer IsNot Nothing AndAlso peer.UserStatus <> OM.User.UserStatus.Logoff AndAlso peer.UserStatus <> OM.User.UserStatus.Offline
            CloseRDProOption()
            ShowRDProOption(New BELREDOR.RDPro.frmRDProOption(online))
        Catch ex As Exception
            LogData("RemoteDesktopTest_click", ex)
        End Try
    End Sub

#End Region

End Class
