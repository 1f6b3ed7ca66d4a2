Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "One-to-one voice over P2P"

    ''' <summary>How long an outgoing P2P call request may ring unanswered (the ring length of the client).</summary>
    Private Const P2P_REQUEST_RING_MS As Integer = 45000

    ''' <summary>
    ''' Caller side (worker thread): the agent listens for the call; the request then goes out with
    ''' its pin and candidates (p2p=1). When the agent cannot start, the plain TeamTalk request goes.
    ''' </summary>
    Private Shared Sub PostVoiceCallRequest(key As String, channel As String, msg As OM.Packet.protocol.client.Message)
        Dim voice As BELREDOR.RDPro.RdProVoice = BELREDOR.RDPro.RdProVoice.StartCaller(key)
        RunP2PVoiceOnUi(Sub()
                            Try
                                If voice Is Nothing Then
                                    P2PVoiceLog("caller: P2P did not start - TeamTalk voice key=" & key)
                                    ExClient.Client().Send(msg)
                                    Return
                                End If
                                Dim c As New P2PVoiceCall() With {.Key = key, .Voice = voice, .Request = msg}
                                voice.Tag = c
                                SyncLock _p2pVoiceLock
                                    _p2pVoiceCalls(key) = c
                                End SyncLock
                                c.Expire = New Threading.Timer(AddressOf ExpireP2PVoiceRequest, c, P2P_REQUEST_RING_MS, Threading.Timeout.Infinite)
                                If voice.Candidates.Length > 0 Then c.Offered = True
                                SendVoiceCallOffer(c, voice.Candidates)
                                P2PVoiceLog("caller requested P2P voice key=" & key & " channel=" & channel)
                            Catch ex As Exception
                                LogData("PostVoiceCallRequest", ex)
                            End Try
                        End Sub)
    End Sub

    ''' <summary>
    ''' Sends the local candidates of a call: the caller's request (once), or the callee's answer
    ''' when the call was accepted here.
    ''' </summary>
    Private Shared Sub SendVoiceCallOffer(c As P2PVoiceCall, cand As String)
        Try
            If c Is Nothing OrElse c.LocalEnd Then Return
            If c.Answer IsNot Nothing Then
                SendP2PVoiceAnswer(c, cand)
                Return
            End If
            Dim msg = c.Request
            If msg Is Nothing Then Return
            c.Request = Nothing
            If c.Voice IsNot Nothing AndAlso Not String.IsNullOrEmpty(cand) Then
                msg.SetAttribute("p2p", "1")
                msg.SetAttribute("ppin", c.Voice.Pin)
                msg.SetAttribute("pcand", cand)
            End If
            msg.SetAttribute("os", "win")
            ExClient.Client().Send(msg)
            P2PVoiceLog("caller offered P2P key=" & c.Key & " cand=[" & cand & "]")
        Catch ex As Exception
            LogData("SendVoiceCallOffer", ex)
        End Try
    End Sub

    ''' <summary>Caller side (worker thread): punches toward the callee's candidates; a punch that cannot start falls back.</summary>
    Private Shared Sub P2PVoiceConnect(key As String, c As P2PVoiceCall, voice As BELREDOR.RDPro.RdProVoice, shell As OM.RD.RemoteDesktop, channel As String, cand As String)
        Try
            If voice Is Nothing OrElse Not voice.AddPeerCandidates(cand) Then
                RunP2PVoiceOnUi(Sub() P2PVoiceFallback(c, "punch could not start"))
                Return
            End If
            If shell IsNot Nothing Then shell.AddP2PVoiceCandidate(cand)
        Catch ex As Exception
            LogData("P2PVoiceConnect", ex)
        End Try
    End Sub

    ''' <summary>Callee side (worker thread): dials the caller's pin and candidates; the answer follows with this side's candidates.</summary>
    Private Shared Sub P2PVoiceAccept(key As String, c As P2PVoiceCall, pin As String, shell As OM.RD.RemoteDesktop, callerCandidates As String)
        Try
            Dim voice = BELREDOR.RDPro.RdProVoice.StartCallee(key, pin, callerCandidates)
            If voice Is Nothing Then
                RunP2PVoiceOnUi(Sub() P2PVoiceFallback(c, "callee could not start"))
                Return
            End If
            voice.Tag = c
            c.Voice = voice
            If c.LocalEnd Then voice.HangUp()
        Catch ex As Exception
            LogData("P2PVoiceAccept", ex)
        End Try
    End Sub

    ''' <summary>The P2P voice leg failed before it connected: the call carries on over TeamTalk on its channel.</summary>
    Private Shared Sub P2PVoiceFallback(key As String, c As P2PVoiceCall, peerName As String, channel As String, peerCandidates As String)
        Try
            Dim shell = c.Shell
            If shell Is Nothing Then Return
            ' The caller holds the callee's candidates; the callee has none.
            Dim isCaller As Boolean = peerCandidates IsNot Nothing
            shell.ConnectToServer(IS_SSL_VOIP_SERVER, ExClient.Client().ServerIP, isCaller, ExClient.Client().Displayname, peerName, channel,
                                  False, False, True, IntPtr.Zero, False, 0, False, Is_Above_1_9_22_Server())
            P2PVoiceLog("TeamTalk voice fallback started key=" & key & " asCaller=" & isCaller)
        Catch ex As Exception
            LogData("P2PVoiceFallback", ex)
        End Try
    End Sub

#End Region

#Region "P2P voice rooms"

    ''' <summary>Nobody answered our join in time: the room call moves to TeamTalk.</summary>
    Private Shared Sub P2PRoomJoinTimeout(c As P2PRoomCall)
        RunP2PVoiceOnUi(Sub()
                            If c Is Nothing OrElse c.Ended OrElse c.HasPeer() Then Return
                            SwitchP2PRoomToTeamTalk(c, "no member answered the join in 15 s")
                        End Sub)
    End Sub

    ''' <summary>A member joined (worker thread): this side listens for it and offers pin and candidates.</summary>
    Private Shared Sub WaitRoomPeerChannel(c As P2PRoomCall, name As String, p As P2PRoomPeer)
        Try
            If c Is Nothing OrElse c.Ended OrElse c.Room Is Nothing Then Return
            Dim r = c.Room.Listen(name)
            If r Is Nothing Then
                SetP2PRoomPeerState(c, name, "listen failed")
                Return
            End If
            SendP2PRoomDirect(c, name, "offer", r(0), r(1))
        Catch ex As Exception
            LogData("WaitRoomPeerChannel", ex)
        End Try
    End Sub

    ''' <summary>A member offered (worker thread): this side dials its pin and candidates.</summary>
    Private Shared Sub DialRoomPeer(c As P2PRoomCall, name As String, p As P2PRoomPeer, pin As String, cand As String)
        Try
            If c Is Nothing OrElse c.Ended OrElse c.Room Is Nothing Then Return
            If Not c.Room.Connect(name, pin, cand, ExClient.Client().Displayname) Then SetP2PRoomPeerState(c, name, "dial failed")
        Catch ex As Exception
            LogData("DialRoomPeer", ex)
        End Try
    End Sub

    ''' <summary>The member answered our offer (worker thread): the punch toward its candidates completes the link.</summary>
    Private Shared Sub WireRoomPeer(c As P2PRoomCall, name As String, p As P2PRoomPeer, cand As String)
        Try
            If c Is Nothing OrElse c.Ended OrElse c.Room Is Nothing Then Return
            If Not c.Room.AddPeerCandidates(name, cand) Then SetP2PRoomPeerState(c, name, "punch failed")
        Catch ex As Exception
            LogData("WireRoomPeer", ex)
        End Try
    End Sub

    ''' <summary>The link toward a member that offered gathered its candidates: they go back to it as the answer.</summary>
    Private Shared Sub WireRoomPeer(c As P2PRoomCall, name As String, shell As OM.RD.RemoteDesktop, cand As String)
        Try
            If c Is Nothing OrElse c.Ended Then Return
            Dim p As P2PRoomPeer = Nothing
            If c.Peers.TryGetValue(name, p) AndAlso Not p.WeOffered Then SendP2PRoomDirect(c, name, "answer", Nothing, cand)
        Catch ex As Exception
            LogData("WireRoomPeer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' A member's link changed: "Connected" joins it to the call; a hang-up or "left" drops it; any
    ''' other end of a link that never connected moves the room to TeamTalk.
    ''' </summary>
    Private Shared Sub SetP2PRoomPeerState(c As P2PRoomCall, name As String, state As String)
        RunP2PVoiceOnUi(Sub()
                            Try
                                If c Is Nothing OrElse c.Ended Then Return
                                Dim p As P2PRoomPeer = Nothing
                                c.Peers.TryGetValue(name, p)
                                If String.Equals(state, "Connected", StringComparison.OrdinalIgnoreCase) Then
                                    If p Is Nothing Then Return
                                    p.Connected = True
                                    c.StopJoinTimer()
                                    If c.Shell IsNot Nothing Then c.Shell.RaiseUserJoinedVoice(name)
                                    P2PVoiceLog("room connected to " & name & " key=" & c.Key)
                                    SendRoomRoster(c, True)
                                    RefreshVoiceTooltipFor(c.Key)
                                    Return
                                End If
                                Dim wasConnected As Boolean = p IsNot Nothing AndAlso p.Connected
                                Dim isHangUp As Boolean = state = "left" OrElse state = "hangup" OrElse state = "remote-hangup"
                                c.Peers.Remove(name)
                                If c.Room IsNot Nothing Then Threading.ThreadPool.QueueUserWorkItem(Sub() c.Room.HangUpPeer(name))
                                P2PVoiceLog("room link to " & name & " ended (" & state & ") key=" & c.Key & " connected=" & wasConnected)
                                If wasConnected AndAlso c.Shell IsNot Nothing Then c.Shell.RaiseUserLeftVoice(name)
                                If Not wasConnected AndAlso Not isHangUp Then
                                    SwitchP2PRoomToTeamTalk(c, "link to " & name & " failed (" & state & ")")
                                    Return
                                End If
                                If Not isHangUp AndAlso Not c.HasPeer() Then c.Interrupted = True
                                SendRoomRoster(c, True)
                                RefreshVoiceTooltipFor(c.Key)
                            Catch ex As Exception
                                LogData("SetP2PRoomPeerState", ex)
                            End Try
                        End Sub)
    End Sub

    ''' <summary>Rings a JavaScript member (cmd 157) with this room's pin and candidates for it.</summary>
    Private Shared Sub SendRoomRtcOffer(c As P2PRoomCall, peer As P2PRoomPeer)
        Try
            If c Is Nothing OrElse c.Ended OrElse c.Room Is Nothing OrElse peer Is Nothing Then Return
            Dim r = c.Room.Listen(peer.Name)
            If r Is Nothing Then
                P2PVoiceLog("room cmd 157 offer to " & peer.Name & " skipped - no candidates key=" & c.Key)
                Return
            End If
            SendVoiceCallRtcRingTo(peer.RtcJid, peer.RtcId, r(0), r(2), r(1), c.RoomJid.Bare, c.RoomName, True)
            P2PVoiceLog("room cmd 157 offer sent to " & peer.Name & " id=" & peer.RtcId & " key=" & c.Key)
        Catch ex As Exception
            LogData("SendRoomRtcOffer", ex)
        End Try
    End Sub

    ''' <summary>Confirms to a JavaScript member that its join of the room call was taken (cmd 157 K=1).</summary>
    Private Shared Sub SendJsCompatRoomAck(toBare As String, id As String, roomBare As String)
        SendVoiceCallRtc(New OM.Packet.Jid(toBare), "K", "1", id, "g", roomBare)
    End Sub

    ''' <summary>Drops one member from the room call; closeRing also closes its cmd 157 ring, refresh updates the shell.</summary>
    Private Shared Sub DisconnectRoomRtcPeer(c As P2PRoomCall, name As String, closeRing As Boolean, refresh As Boolean)
        Try
            If c Is Nothing Then Return
            Dim p As P2PRoomPeer = Nothing
            If c.Peers.TryGetValue(name, p) Then
                c.Peers.Remove(name)
                If closeRing Then CloseRoomRtcRing(c, p)
                If c.Room IsNot Nothing Then c.Room.HangUpPeer(name)
                If p.Connected AndAlso c.Shell IsNot Nothing Then RunP2PVoiceOnUi(Sub() c.Shell.RaiseUserLeftVoice(name))
            End If
            If refresh Then RefreshP2PRoomShell(c)
        Catch ex As Exception
            LogData("DisconnectRoomRtcPeer", ex)
        End Try
    End Sub

    ''' <summary>The call shell lists the members actually in the call again.</summary>
    Private Shared Sub RefreshP2PRoomShell(c As P2PRoomCall)
        RunP2PVoiceOnUi(Sub()
                            Try
                                If c Is Nothing OrElse c.Shell Is Nothing Then Return
                                Dim myName As String = ExClient.Client().Displayname
                                For Each u In c.Shell.Users.ToList()
                                    Dim p As P2PRoomPeer = Nothing
                                    If Not String.Equals(u, myName) AndAlso Not (c.Peers.TryGetValue(u, p) AndAlso p.Connected) AndAlso Not c.RtcRoster.Contains(u) Then c.Shell.RaiseUserLeftVoice(u)
                                Next
                                SendRoomRoster(c, True)
                                RefreshVoiceTooltipFor(c.Key)
                            Catch ex As Exception
                                LogData("RefreshP2PRoomShell", ex)
                            End Try
                        End Sub)
    End Sub

    ''' <summary>Shows the call popup of a room call joined as a guest.</summary>
    Private Shared Sub ShowP2PRoomCallForm(c As P2PRoomCall)
        Try
            If c Is Nothing OrElse c.Shell Is Nothing OrElse c.Ended Then Return
            c.Shell.ActivatePopup(If(c.Muted, "S", ""), False, True, False, c.RoomName)
        Catch ex As Exception
            LogData("ShowP2PRoomCallForm", ex)
        End Try
    End Sub

#End Region

#Region "One-to-one video over P2P"

    ''' <summary>
    ''' Caller side (worker thread): the video agent listens; the request then goes out with its pin
    ''' and candidates (p2p=1). When the agent cannot start, the plain TeamTalk request goes.
    ''' </summary>
    Private Sub RunP2PVideoRequest(opt As BELREDOR.RDPro.RdProVideoOptions, key As String, chan As String, xArg As ExtendsChatArgs, msg As OM.Packet.protocol.client.Message)
        Dim video As BELREDOR.RDPro.RdProVideo = BELREDOR.RDPro.RdProVideo.StartCaller(key, opt)
        RunP2PVoiceOnUi(Sub()
                            Try
                                If video Is Nothing Then
                                    P2PVideoLog("caller: P2P did not start - TeamTalk video key=" & key)
                                    ExClient.Client().Send(msg)
                                    Return
                                End If
                                Dim c As New P2PVideoCall() With {.Key = key, .Video = video, .Channel = chan, .Caller = True,
                                                                   .PeerName = If(xArg.ToUser Is Nothing, key, xArg.ToUser.Name)}
                                video.Tag = c
                                SyncLock _p2pVideoLock
                                    _p2pVideoCalls(key) = c
                                End SyncLock
                                c.Expire = New Threading.Timer(AddressOf ExpireP2PVideoRequest, c, P2P_REQUEST_RING_MS, Threading.Timeout.Infinite)
                                msg.SetAttribute("p2p", "1")
                                msg.SetAttribute("ppin", video.Pin)
                                msg.SetAttribute("pcand", video.Candidates)
                                msg.SetAttribute("os", "win")
                                ExClient.Client().Send(msg)
                                P2PVideoLog("caller requested P2P video key=" & key & " cand=[" & video.Candidates & "]")
                            Catch ex As Exception
                                LogData("RunP2PVideoRequest", ex)
                            End Try
                        End Sub)
    End Sub

    ''' <summary>The P2P video leg (caller) failed after the answer: the call connects over TeamTalk on its channel.</summary>
    Private Sub SendVideoCallRequestByTeamTalk(xArg As ExtendsChatArgs, channel As String)
        RunP2PVoiceOnUi(Sub() StartTeamTalkVideoFallback(xArg, channel, True))
    End Sub

    ''' <summary>The P2P video leg (callee) failed: the answer went plainly, the call connects over TeamTalk.</summary>
    Private Sub SendVideoCallRequestByTeamTalk(xArg As ExtendsChatArgs, answer As OM.Packet.protocol.client.Message)
        Dim channel As String = If(answer IsNot Nothing AndAlso answer.HasAttribute("K"), answer.GetAttribute("K"), xArg.Vchannel)
        RunP2PVoiceOnUi(Sub() StartTeamTalkVideoFallback(xArg, channel, False))
    End Sub

#End Region

#Region "P2P video rooms"

    ''' <summary>
    ''' Worker thread: toward a member that joined (weOffer) this side listens and offers; toward a
    ''' member that offered, it dials (replacing: the old link goes first).
    ''' </summary>
    Private Shared Sub RunP2PVideoRoomDial(c As P2PVideoRoomCall, peerName As String, weOffer As Boolean, replacing As Boolean, pin As String, cand As String)
        Try
            If c Is Nothing OrElse c.Ended OrElse c.Room Is Nothing Then Return
            If weOffer Then
                If replacing Then c.Room.HangUpPeer(peerName)
                Dim r = c.Room.Listen(peerName)
                If r Is Nothing Then
                    RunP2PVoiceOnUi(Sub() SwitchP2PVideoRoomToTeamTalk(c, "could not listen for " & peerName))
                    Return
                End If
                SendP2PVideoRoomDirect(c, peerName, "offer", r(0), r(1))
                Return
            End If
            Dim peer As P2PVideoRoomPeer = Nothing
            c.Peers.TryGetValue(peerName, peer)
            Dim dial As New PeerDialClosure() With {.Replacing = replacing, .Pin = pin, .Candidates = cand, .Entry = peer,
                                       .Peer = New PeerDialTarget() With {.RoomCall = c, .PeerName = peerName}}
            dial.ConnectPeer()
        Catch ex As Exception
            LogData("RunP2PVideoRoomDial", ex)
        End Try
    End Sub

    ''' <summary>Worker thread: the member answered our offer; the punch toward its candidates completes the link.</summary>
    Private Shared Sub RunP2PVideoRoomAccept(c As P2PVideoRoomCall, peerName As String, cand As String)
        Try
            If c Is Nothing OrElse c.Ended OrElse c.Room Is Nothing Then Return
            Dim add As New PeerCandidatesClosure() With {.Candidates = cand, .Peer = New PeerDialTarget() With {.RoomCall = c, .PeerName = peerName}}
            add.AddCandidates()
        Catch ex As Exception
            LogData("RunP2PVideoRoomAccept", ex)
        End Try
    End Sub

    ''' <summary>A link gathered its candidates: a member that offered gets them as the answer. Returns the member's row.</summary>
    Private Shared Function AnswerP2PVideoRoomPeer(c As P2PVideoRoomCall, peerName As String, candidates As String) As P2PVideoRoomPeer
        Dim owner As New PeerLinkClosure() With {.PeerName = peerName, .RoomCall = c}
        Dim answer As New PeerAnswerClosure() With {.Sdp = candidates, .Owner = owner}
        answer.SendAnswer()
        Dim peer As P2PVideoRoomPeer = Nothing
        If c IsNot Nothing Then c.Peers.TryGetValue(peerName, peer)
        Return peer
    End Function

    ''' <summary>A member's link ended.</summary>
    Private Shared Sub FinishP2PVideoRoomPeer(c As P2PVideoRoomCall, peerName As String, peer As P2PVideoRoomPeer, reason As String)
        Dim ended As New PeerLinkEndedClosure() With {.Reason = reason, .Owner = New PeerLinkClosure() With {.PeerName = peerName, .RoomCall = c}}
        ended.HandleLinkEnded()
    End Sub

    ''' <summary>The room's agent ended the whole call.</summary>
    Private Shared Sub FinishP2PVideoRoomCall(c As P2PVideoRoomCall, key As String)
        If c Is Nothing OrElse c.Ended Then Return
        P2PVideoLog("room ended by the agent key=" & key)
        EndP2PVideoRoomCall(c, key)
    End Sub

#End Region

#Region "Mobile video"

    ''' <summary>Worker thread: the caller's video agent listens, then the peer is rung with its pin and candidates.</summary>
    Private Shared Sub CallerStart(state As Object)
        Try
            Dim a = DirectCast(state, Object())
            Dim key = CStr(a(0)), id = CStr(a(1)), peerName = CStr(a(3))
            Dim opts = DirectCast(a(2), BELREDOR.RDPro.RdProVideoOptions)
            Dim video = BELREDOR.RDPro.RdProVideo.StartCaller(key, opts)
            If video Is Nothing Then
                MobileVideoLog("caller could not start key=" & key)
                Return
            End If
            Dim c As New MobileVideoCall() With {.Key = key, .Id = id, .IsCaller = True, .PeerName = peerName, .PeerJid = New OM.Packet.Jid(key),
                                                 .Video = video, .Pin = video.Pin, .Candidates = video.Candidates}
            video.Tag = c
            SyncLock _mvLock
                _mvCalls(key) = c
            End SyncLock
            c.Ring = New Threading.Timer(AddressOf MobileVideoRingExpired, c, P2P_REQUEST_RING_MS, Threading.Timeout.Infinite)
            Dim body As New Newtonsoft.Json.Linq.JObject()
            body("media") = "video"
            body("pin") = video.Pin
            body("cand") = New Newtonsoft.Json.Linq.JArray(video.Candidates.Split(","c))
            SendMobileVideoSignal(c.PeerJid, "ring", id, body)
            MobileVideoLog("ring sent id=" & id & " key=" & key)
        Catch ex As Exception
            LogData("CallerStart", ex)
        End Try
    End Sub

    ''' <summary>Worker thread: the callee's video agent dials the caller; the accept carries this side's candidates.</summary>
    Private Shared Sub CalleeStart(state As Object)
        Try
            Dim a = DirectCast(state, Object())
            Dim key = CStr(a(0)), id = CStr(a(1)), pin = CStr(a(3)), cands = CStr(a(4))
            Dim opts = DirectCast(a(2), BELREDOR.RDPro.RdProVideoOptions)
            Dim c = GetMobileVideo(key)
            If c Is Nothing Then Return
            Dim video = BELREDOR.RDPro.RdProVideo.StartCallee(key, pin, cands, opts)
            If video Is Nothing Then
                MobileVideoLog("callee could not start key=" & key)
                RunP2PVoiceOnUi(Sub() DeclineMobileVideoCall(key))
                Return
            End If
            video.Tag = c
            c.Video = video
            Dim body As New Newtonsoft.Json.Linq.JObject()
            body("cand") = New Newtonsoft.Json.Linq.JArray(If(video.Candidates, String.Empty).Split(","c))
            body("dev") = MobileVideoDeviceId
            SendMobileVideoSignal(c.PeerJid, "accept", id, body)
        Catch ex As Exception
            LogData("CalleeStart", ex)
        End Try
    End Sub

    ''' <summary>The ring ran out unanswered: the caller cancels, the callee declines.</summary>
    Private Shared Sub CalleeDeclined(c As MobileVideoCall)
        If c Is Nothing OrElse c.Connected Then Return
        MobileVideoLog("ring expired key=" & c.Key & " id=" & c.Id)
        If c.IsCaller Then HangUpMobileVideoCall(c.Key) Else DeclineMobileVideoCall(c.Key)
    End Sub

    ''' <summary>Worker thread: the caller punches toward the candidates of the accepting peer.</summary>
    Private Shared Sub ApplyPeerCand(state As Object)
        Try
            Dim a = DirectCast(state, Object())
            DirectCast(a(0), BELREDOR.RDPro.RdProVideo).AddPeerCandidates(CStr(a(1)))
        Catch ex As Exception
            LogData("ApplyPeerCand", ex)
        End Try
    End Sub

#End Region

End Class
