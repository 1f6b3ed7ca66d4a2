Imports OM.Common
Imports OM.Network
Imports OM.User
Imports OM.Client
Imports System.Threading
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.extends
Imports OM.OMDB
Imports OM.Db
Imports Newtonsoft.Json.Linq
Imports OM.RD
Imports BELREDOR.RDPro


Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "P2P voice calls negotiated over RtcSignalling"
    ' Pending cmd-157 P2P voice-call offers, keyed by the peer's bare JID.

#End Region

#Region "P2P video calls negotiated over RtcSignalling"
    ' P2P video calls driven by OM.RDPro.RdProVideo, keyed by chat. The callee parks the
    ' caller's offer until it accepts the call.

#End Region

    ' Applies the room/group roster carried by a cmd-157 signal: updates the offer's roster
    ' and, for an answered call, the call's roster, and raises the joined/left events for
    ' the members that changed.
    Private Shared Sub ApplyRtcGroupRoster(ByVal o As RtcGroupOffer, ByVal pJson As String, ByVal c As P2PRoomCall)
        Try
            Dim others As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If Not String.IsNullOrEmpty(pJson) AndAlso pJson.TrimStart().StartsWith("[") Then
                For Each it As Newtonsoft.Json.Linq.JToken In Newtonsoft.Json.Linq.JArray.Parse(pJson)
                    Dim jid As String = If(it("j") Is Nothing, String.Empty, it("j").ToString())
                    If String.IsNullOrEmpty(jid) Then Continue For
                    Dim j As New OM.Packet.Jid(jid)
                    If String.Equals(j.Bare, ExClient.Client().MyJid.Bare, StringComparison.OrdinalIgnoreCase) OrElse _
                        String.Equals(j.Bare, o.HostKey, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim u As OM.User.LUser = OM.User.UserCollection.GetUser(CInt(Modcommon.UserID(j)))
                    If u IsNot Nothing Then others.Add(u.Name)
                Next
            End If

            P2PVoiceLog("cmd 157 group roster id=" & o.Id & " others in call: " & String.Join(", ", others))

            Dim left As New List(Of String)
            For Each nm As String In o.Roster
                If Not others.Contains(nm) Then left.Add(nm)
            Next
            Dim joined As New List(Of String)
            For Each nm As String In others
                If Not o.Roster.Contains(nm) Then joined.Add(nm)
            Next
            o.Roster.Clear()
            For Each nm As String In others : o.Roster.Add(nm) : Next

            If c Is Nothing OrElse c.Shell Is Nothing Then Return
            c.RtcRoster.Clear()
            For Each nm As String In others : c.RtcRoster.Add(nm) : Next
            For Each nm As String In joined : c.Shell.RaiseUserJoinedVoice(nm) : Next
            For Each nm As String In left : c.Shell.RaiseUserLeftVoice(nm) : Next
        Catch ex As Exception
            FUNC.LogData("ApplyRtcGroupRoster", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a cmd-56 voice chat stanza from a cmd-157 message, tagged with the negotiated
    ''' room-call key, so the P2P-relayed answer/ring/hang-up stays in the room tab it belongs
    ''' to instead of surfacing as a private voice chat.
    ''' </summary>
    Private Shared Function RoomRtcAsVoiceChat(ByVal src As OM.Packet.protocol.client.Message, ByVal c As P2PRoomCall, ByVal ParamArray attrs() As String) As OM.Packet.protocol.client.Message
        Dim reply As OM.Packet.protocol.client.Message = RtcAsVoiceChat(src, attrs)
        reply.SetAttribute("gkey", c.Key)
        If c.IsChatRoom Then reply.SetAttribute("chatroom", "1")
        Return reply
    End Function

    ''' <summary>
    ''' Declines the pending P2P voice-call offer of the key by answering its RTC-signalling
    ''' offer with "A=0" under the offer's id. False (nothing sent) without a pending offer for the key.
    ''' </summary>
    Private Shared Function DeclineVoiceCallRtc(ByVal key As String) As Boolean
        Dim o As P2PVoiceOffer = Nothing
        SyncLock _p2pVoiceLock
            If Not _p2pVoiceOffers.TryGetValue(key, o) OrElse String.IsNullOrEmpty(o.RtcId) Then Return False
            _p2pVoiceOffers.Remove(key)
        End SyncLock
        SendVoiceCallRtc(o.RtcPeer, "A", "0", o.RtcId, New String(-1) {})
        P2PVoiceLog("cmd 157 call declined id=" & o.RtcId & " key=" & key)
        Return True
    End Function

    Private Shared Function RtcAsVoiceChat(ByVal src As OM.Packet.protocol.client.Message, ByVal ParamArray attrs() As String) As OM.Packet.protocol.client.Message
        Dim reply As New OM.Packet.protocol.client.Message()
        reply.Type = MessageType.command
        reply.From = src.From
        reply.To = src.To
        reply.SetAttribute("mt", 2)
        reply.SetAttribute("cmd", 56)
        For i As Integer = 0 To attrs.Length - 2 Step 2
            If Not String.IsNullOrEmpty(attrs(i + 1)) Then
                reply.SetAttribute(attrs(i), attrs(i + 1))
            End If
        Next
        If src.HasAttribute("os") Then
            reply.SetAttribute("os", src.GetAttribute("os"))
        End If
        Return reply
    End Function

    Public Shared Sub HandleVoiceCallRtc(ByVal msg As OM.Packet.protocol.client.Message)
        RunP2PVoiceOnUi(Sub() HandleVoiceCallRtcOnUi(msg))
    End Sub

    Private Shared Sub HandleVoiceCallRtcOnUi(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            If msg Is Nothing OrElse msg.From Is Nothing OrElse msg.Type <> MessageType.command Then Return
            If Modcommon.UserID(msg.From) = ExClient.Client().UserId Then Return

            Dim key As String = msg.From.Bare
            RtcMergeBody(msg)
            Dim id As String = If(msg.HasAttribute("id"), msg.GetAttribute("id"), String.Empty)
            If String.IsNullOrEmpty(id) Then Return

            ' A reply by the host of a room call is an answer to our joins, not to a P2P
            ' call between the two peers.
            If HandleRoomRtcReply(msg, key, id) Then Return
            ' Group control and roster signalling of a room call.
            If HandleRtcGroupSignal(msg, key, id) Then Return

            If Not ReadVoiceSignalOs(msg).StartsWith("win") Then
                AddRtcPeer(key)
            End If

            Dim c As P2PVoiceCall = GetP2PVoice(key)
            Dim o As P2PVoiceOffer = Nothing
            SyncLock _p2pVoiceLock
                _p2pVoiceOffers.TryGetValue(key, o)
            End SyncLock
            Dim matches As Boolean = (c IsNot Nothing AndAlso String.Equals(c.RtcId, id))
            Dim offerMatches As Boolean = (o IsNot Nothing AndAlso String.Equals(o.RtcId, id))

            If msg.HasAttribute("R") AndAlso msg.GetAttribute("R").Equals("1") Then
                ' a delayed (stored) ring is stale - ignore it
                If msg.SelectSingleElement("delay") IsNot Nothing Then Return
                ' a paired, cmd-56-routed voice call request is ringing for this dialog and
                ' carries it on - a dialog can ring the alert only once
                If Not ClaimVoiceRing(key, id) Then
                    P2PVoiceLog("cmd 157 ring id=" & id & " from " & key & " ignored (paired cmd 56 request already ringing)")
                    Return
                End If
                Dim pin As String = If(msg.HasAttribute("pin"), msg.GetAttribute("pin"), String.Empty)
                Dim cand As String = If(msg.HasAttribute("cand"), msg.GetAttribute("cand"), String.Empty)
                ' Only a v=2 ring with its pin and candidates may be played, and only by a
                ' client whose P2P voice is enabled.
                If Not (msg.HasAttribute("v") AndAlso msg.GetAttribute("v").Equals("2") AndAlso _
                        Not String.IsNullOrEmpty(pin) AndAlso Not String.IsNullOrEmpty(cand) AndAlso _
                        RdProVoice.Enabled) Then
                    SendVoiceCallRtc(msg.From, "A", "0", id)
                    P2PVoiceLog("cmd 157 ring id=" & id & " from " & key & " declined (no v=2/pin/cand or P2P voice off)")
                ElseIf Modcommon.VOICECALL OrElse Modcommon.VIDEOCALL OrElse Modcommon.CALLREQUEST Then
                    SendVoiceCallRtc(msg.From, "A", "0", id, "busy", "1")
                    P2PVoiceLog("cmd 157 ring id=" & id & " from " & key & " - busy")
                Else
                    ' the call is on: re-present it as a cmd-56 call request that renders the
                    ' ringing alert, carrying the caller's pin and candidates
                    P2PVoiceLog("cmd 157 ring id=" & id & " from " & key & " -> voice alert")
                    Actions.DispatchVoiceChat(RtcAsVoiceChat(msg, "R", "1", "K", "rtc^" & id, "p2p", "1", "ppin", pin, "pcand", cand, "rtcid", id))
                End If

            ElseIf msg.HasAttribute("A") AndAlso msg.GetAttribute("A").Equals("1") Then
                ' The callee answers the call.
                If Not matches OrElse c.Answered Then Return
                c.RtcPeer = msg.From
                c.RtcAnswered = True
                ' Tell the callee's other resources that the call was answered elsewhere.
                SendVoiceCallRtc(New OM.Packet.Jid(key), "C", "1", id, "el", msg.From.ToString)
                Dim xArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(key)
                P2PVoiceLog("cmd 157 answer id=" & id & " from " & msg.From.ToString)
                ' Tag the P2P answer with the negotiated TeamTalk channel.
                Actions.DispatchVoiceChat(RtcAsVoiceChat(msg, "A", "1",
                                         "K", If(xArg Is Nothing, String.Empty, xArg.Vchannel),
                                         "p2p", "1",
                                         "pcand", If(msg.HasAttribute("cand"), msg.GetAttribute("cand"), String.Empty)))

            ElseIf msg.HasAttribute("A") AndAlso msg.GetAttribute("A").Equals("0") Then
                ' decline
                If Not matches Then Return
                c.RtcClosed = True
                ' a dual ring ('A=0' under our own id) is the callee declining one of the
                ' signallings; the cmd-56 ring may still be deciding
                If IgnoreDualRingDecline(c.Dual, msg.HasAttribute("busy")) Then
                    P2PVoiceLog("cmd 157 busy for dual ring id=" & id & " ignored - the paired cmd 56 request decides")
                    Return
                End If
                P2PVoiceLog("cmd 157 declined id=" & id & If(msg.HasAttribute("busy"), " (busy)", ""))
                Actions.DispatchVoiceChat(RtcAsVoiceChat(msg, "A", "0"))

            ElseIf msg.HasAttribute("C") AndAlso msg.GetAttribute("C").Equals("1") Then
                If matches Then
                    If msg.HasAttribute("el") Then Return
                    c.RtcClosed = True
                    P2PVoiceLog("cmd 157 hang-up id=" & id & " key=" & key)
                    Actions.DispatchVoiceChat(RtcAsVoiceChat(msg, "C", "1"))
                ElseIf offerMatches OrElse (o IsNot Nothing AndAlso String.Equals(ClaimedRingId(key), id)) Then
                    ' hang-up of a pending offer or of the signalling that claimed the ring -
                    ' the paired cmd-56 ring must end with it.
                    SyncLock _p2pVoiceLock
                        _p2pVoiceOffers.Remove(key)
                    End SyncLock
                    P2PVoiceLog("cmd 157 ring id=" & id & " ended" & If(msg.HasAttribute("el"), " (answered on " & msg.GetAttribute("el") & ")", ""))
                    Actions.DispatchVoiceChat(RtcAsVoiceChat(msg, "C", "1"))
                End If
            End If
        Catch ex As Exception
            FUNC.LogData("HandleVoiceCallRtc", ex)
        End Try
    End Sub

#Region "P2P video implementation"
    Private Shared Sub P2PVideoLog(ByVal text As String)
        FUNC.LogData("VIDEO-P2P " & text)
    End Sub

    ''' <summary>
    ''' Hooks the OM.RD video events once.
    ''' </summary>
    Private Shared Sub HookP2PVideoEvents()
        SyncLock _p2pVideoLock
            If _p2pVideoHooked Then Return
            _p2pVideoHooked = True
        End SyncLock
        AddHandler RdProVideo.VideoEvent, AddressOf OnP2PVideoEvent
    End Sub

    ''' <summary>
    ''' Whether a video chat may travel as a P2P OM.RD call (the P2P video setting is on,
    ''' the chat is one-to-one and the peer is no non-Windows device). When False the plain
    ''' TeamTalk video path runs.
    ''' </summary>
    Private Shared Function IsP2PVideoChat(ByVal xArg As ExtendsChatArgs) As Boolean
        Return xArg IsNot Nothing AndAlso Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso RdProVideo.Enabled AndAlso Not IsVoicePeerNonWindows(xArg.Key)
    End Function

    Private Shared Function GetP2PVideo(ByVal key As String) As P2PVideoCall
        SyncLock _p2pVideoLock
            Dim c As P2PVideoCall = Nothing
            If Not String.IsNullOrEmpty(key) Then _p2pVideoCalls.TryGetValue(key, c)
            Return c
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes the P2P video call of the key, closes its popup and hangs it up.
    ''' </summary>
    Public Shared Sub DropP2PVideo(ByVal key As String)
        Dim c As P2PVideoCall = Nothing
        SyncLock _p2pVideoLock
            If String.IsNullOrEmpty(key) OrElse Not _p2pVideoCalls.TryGetValue(key, c) Then Return
            _p2pVideoCalls.Remove(key)
        End SyncLock
        P2PVideoLog("drop key=" & key)
        Try
            If c.Expire IsNot Nothing Then c.Expire.Dispose()
        Catch ex As Exception
        End Try
        CloseP2PVideoPopup(c)
        c.HangUp()
    End Sub

    Private Shared Function VideoOptionsFor(ByVal xArg As ExtendsChatArgs) As RdProVideoOptions
        Dim opt As New RdProVideoOptions()
        Try
            opt.Title = "Video Call"
            If xArg IsNot Nothing AndAlso xArg.ToUser IsNot Nothing AndAlso Not String.IsNullOrEmpty(xArg.ToUser.Name) Then
                opt.Title = "Video Call - " & xArg.ToUser.Name
            End If
        Catch ex As Exception
        End Try
        Return opt
    End Function

    ''' <summary>
    ''' Stops an outgoing P2P video request that was not answered in time.
    ''' </summary>
    Private Shared Sub ExpireP2PVideoRequest(ByVal state As Object)
        Dim c As P2PVideoCall = TryCast(state, P2PVideoCall)
        If c IsNot Nothing AndAlso Not c.Answered Then
            RunP2PVoiceOnUi(Sub() DropP2PVideo(c.Key))
        End If
    End Sub

    Private Shared Sub SetP2PVideoIcon(ByVal key As String, ByVal tag As String)
        Try
            Dim xArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(key)
            If xArg Is Nothing Then Return
            Dim chat As ChatMaster = Nothing
            If Modcommon.ICHAT_TABS.IsChatFormExsits(key) Then
                chat = CType(Modcommon.ICHAT_TABS.GetChatForm(key), ChatMaster)
            End If
            If chat IsNot Nothing Then chat.ChangeVideochatImage(xArg, tag, False, False)
        Catch ex As Exception
            FUNC.LogData("SetP2PVideoIcon", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a P2P video request and returns True when a P2P setup was started for xArg, so the
    ''' caller skips the plain TeamTalk video request. The request runs on a worker thread so the
    ''' UI is not held while it waits for the network. The video session is keyed by the chat.
    ''' </summary>
    Private Function TrySendVideoCallRequestP2P(ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message) As Boolean
        If Not IsP2PVideoChat(xArg) Then Return False
        Dim key As String = xArg.Key
        Dim chan As String = xArg.Vchannel
        ' end any stale P2P video call of the chat first - it would otherwise keep the dialog busy
        DropP2PVideo(key)
        HookP2PVideoEvents()
        Dim opt As RdProVideoOptions = VideoOptionsFor(xArg)
        ThreadPool.QueueUserWorkItem(Sub(state) RunP2PVideoRequest(opt, key, chan, xArg, msg))
        Return True
    End Function

    ''' <summary>
    ''' Completes the P2P handshake as the caller after the callee accepted the call on cmd 56.
    ''' Returns False when the answer carries no P2P candidates, so the caller falls back to a
    ''' plain TeamTalk video call.
    ''' </summary>
    Public Function StartP2PVideoAsCaller(ByVal xArg As ExtendsChatArgs, ByVal answer As OM.Packet.protocol.client.Message) As Boolean
        Try
            If xArg Is Nothing Then Return False
            NoteVoicePeerOs(xArg.Key, answer, True)
            Dim c As P2PVideoCall = GetP2PVideo(xArg.Key)
            Dim callerCand As String = If(answer.HasAttribute("pcand"), answer.GetAttribute("pcand"), String.Empty)
            If c Is Nothing OrElse c.Video Is Nothing OrElse String.IsNullOrEmpty(callerCand) Then
                If c IsNot Nothing Then
                    P2PVideoLog("callee answered without P2P - TeamTalk video key=" & xArg.Key)
                    DropP2PVideo(xArg.Key)
                End If
                Return False
            End If
            c.Answered = True
            Dim K As String = answer.GetAttribute("K")
            c.Fallback = Sub() SendVideoCallRequestByTeamTalk(xArg, K)

            Dim video As RdProVideo = c.Video
            ThreadPool.QueueUserWorkItem(Sub()
                                             Dim ok As Boolean = video.AddPeerCandidates(callerCand)
                                             If Not ok Then
                                                 P2PVideoLog("caller P2P failed key=" & xArg.Key & " reason=" & video.EndReason)
                                                 If Not c.LocalEnd Then c.Fallback()
                                             End If
                                         End Sub)
            P2PVideoLog("caller connecting P2P key=" & xArg.Key & " peer=[" & callerCand & "]")
            Return True
        Catch ex As Exception
            FUNC.LogData("StartP2PVideoAsCaller", ex)
            DropP2PVideo(If(xArg Is Nothing, "", xArg.Key))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Remembers the caller's P2P offer when it arrives on TeamTalk's cmd 56 channel - parking a
    ''' copy of it - so the callee can pick it up later when it accepts the call. Nothing is
    ''' connected and nothing is sent here.
    ''' </summary>
    Public Shared Sub RememberP2PVideoOffer(ByVal key As String, ByVal msg As OM.Packet.protocol.client.Message)
        Try
            NoteVoicePeerOs(key, msg, True)
            SyncLock _p2pVideoLock
                _p2pVideoOffers.Remove(key)
                If msg.HasAttribute("p2p") AndAlso msg.GetAttribute("p2p").Equals("1") AndAlso _
                   msg.HasAttribute("ppin") AndAlso msg.HasAttribute("pcand") Then
                    _p2pVideoOffers(key) = New P2PVideoOffer With {.Pin = msg.GetAttribute("ppin"),
                                                                .Candidates = msg.GetAttribute("pcand"),
                                                                .Channel = If(msg.HasAttribute("K"), msg.GetAttribute("K"), String.Empty),
                                                                .Received = DateTime.UtcNow}
                End If
            End SyncLock
        Catch ex As Exception
            FUNC.LogData("RememberP2PVideoOffer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Completes the P2P handshake as the called party after it accepted the call on cmd 56.
    ''' Takes the caller's offer that RememberP2PVideoOffer parked under the chat's key and
    ''' connects to it on a worker thread. Returns False when there is no fresh offer.
    ''' </summary>
    Private Function StartP2PVideoAsCallee(ByVal xArg As ExtendsChatArgs, ByVal answer As OM.Packet.protocol.client.Message) As Boolean
        Try
            If Not IsP2PVideoChat(xArg) Then Return False
            Dim caller As P2PVideoOffer = Nothing
            SyncLock _p2pVideoLock
                If _p2pVideoOffers.TryGetValue(xArg.Key, caller) Then _p2pVideoOffers.Remove(xArg.Key)
            End SyncLock
            If caller Is Nothing Then Return False
            ' a stale offer - left over from an earlier session - must not drive a mismatched
            ' video handshake
            If Not String.Equals(caller.Channel, xArg.Vchannel) OrElse
               (DateTime.UtcNow - caller.Received).TotalSeconds > 2 * 60 Then
                P2PVideoLog("callee: stale P2P offer ignored key=" & xArg.Key)
                Return False
            End If
            ' The callee connects to the caller's pin and candidates.
            HookP2PVideoEvents()
            DropP2PVideo(xArg.Key)
            Dim key As String = xArg.Key
            Dim chan As String = xArg.Vchannel
            Dim opt As RdProVideoOptions = VideoOptionsFor(xArg)
            Dim c As New P2PVideoCall With {.Key = key, .Answer = answer, .Answered = True, .Channel = chan, .PeerName = xArg.ToUser.Name}
            ' If video fails, send fallback
            c.Fallback = Sub() SendVideoCallRequestByTeamTalk(xArg, c.Answer)
            SyncLock _p2pVideoLock
                _p2pVideoCalls(key) = c
            End SyncLock
            xArg.RDV = Nothing

            ThreadPool.QueueUserWorkItem(Sub()
                                             c.Video = RdProVideo.StartCallee(key, caller.Pin, caller.Candidates, opt)
                                             Dim ok As Boolean = c.Video IsNot Nothing
                                             If ok Then c.Video.Tag = c
                                             If Not ok Then
                                                 P2PVideoLog("callee P2P failed key=" & key)
                                                 If Not c.LocalEnd Then c.Fallback()
                                             End If
                                         End Sub)
            P2PVideoLog("callee accepting P2P key=" & key & " caller=[" & caller.Candidates & "]")
            Return True
        Catch ex As Exception
            FUNC.LogData("StartP2PVideoAsCallee", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Receives every OM.RD video status and turns it into the matching shell calls on the
    ''' UI thread.
    ''' </summary>
    Private Shared Sub OnP2PVideoEvent(ByVal sender As RdProVideo, ByVal name As String, ByVal params As JObject)
        Dim c As P2PVideoCall = TryCast(sender.Tag, P2PVideoCall)
        If c Is Nothing Then Return
        Select Case name
            Case "vcall.candidates"
                ' The callee's own candidates: its accept (cmd 55, A=1) goes to the caller with them.
                Dim cand As String = RdProVoice.JoinList(TryCast(params("candidates"), JArray))
                RunP2PVoiceOnUi(Sub() SendP2PVideoAnswer(c, cand))
            Case "vcall.connected"
                P2PVideoLog("connected key=" & c.Key)
                RunP2PVoiceOnUi(Sub() MarkP2PVideoConnected(c.Key))
            Case "vcall.ended"
                Dim reason As String = sender.EndReason
                Dim connected As Boolean = sender.Connected
                RunP2PVoiceOnUi(Sub() OnP2PVideoEnded(c, reason, connected))
            Case "vcall.muted"
                Dim muted As Boolean = False
                Try
                    If params IsNot Nothing AndAlso params("muted") IsNot Nothing Then muted = params("muted").ToObject(Of Boolean)()
                Catch ex As Exception
                End Try
                RunP2PVoiceOnUi(Sub() UpdateP2PVideoPopupMute(c.Key, muted))
        End Select
    End Sub

    Private Shared Sub SendP2PVideoAnswer(ByVal c As P2PVideoCall, ByVal cand As String)
        Try
            If c.Answer Is Nothing OrElse c.AnswerSent OrElse c.LocalEnd Then Return
            c.AnswerSent = True
            If Not String.IsNullOrEmpty(cand) Then
                c.Answer.SetAttribute("p2p", "1")
                c.Answer.SetAttribute("pcand", cand)
            End If
            ExClient.Client().Send(c.Answer)
            P2PVideoLog("callee answered with P2P candidates key=" & c.Key)
        Catch ex As Exception
            FUNC.LogData("SendP2PVideoAnswer", ex)
        End Try
    End Sub

    Private Shared Sub MarkP2PVideoConnected(ByVal key As String)
        Try
            Modcommon.VIDEOCALL = True
            Modcommon.VOICECALL_KEY = key
            If Modcommon.CALLREQUEST_KEY = key Then Modcommon.CALLREQUEST = False
            SetP2PVideoIcon(key, "G")
            ShowP2PVideoPopup(key)
        Catch ex As Exception
            FUNC.LogData("MarkP2PVideoConnected", ex)
        End Try
    End Sub

    Private Shared Sub ShowP2PVideoPopup(ByVal key As String)
        Try
            Dim c As P2PVideoCall = GetP2PVideo(key)
            If c Is Nothing OrElse c.PopupShell IsNot Nothing Then Return
            RunOnChatForm(key, Sub()
                                   Dim vc As P2PVideoCall = GetP2PVideo(key)
                                   If vc Is Nothing Then Return
                                   Dim chat As ChatMaster = CType(Modcommon.ICHAT_TABS.GetChatForm(key), ChatMaster)
                                   ' give the picture at once: the video stream starts a little
                                   ' later, but both peers see immediately that the call runs.
                                   Dim frozen As Bitmap = chat.GetVideoImage(chat.GetChatArgs(), "G")
                                   ' The caller watches the OM.RD events instead of the chat form.
                                   Dim target As IRemoteForm = chat
                                   If vc.Caller Then target = Nothing
                                   vc.PopupShell = Modcommon.ShellVideoChat(key, target, vc.PeerName, frozen, AddressOf OnP2PVideoPopupMute)
                                   ' The popup's end button hangs up this P2P call.
                                   vc.PopupShell.PrepareP2PVideo(vc.PeerName, Sub() OnP2PVideoPopupEnd(key), Nothing)
                                   chat.MuteOrResumeStream(key, vc)
                               End Sub)
        Catch ex As Exception
            FUNC.LogData("ShowP2PVideoPopup", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the own mic state of a P2P video call to its OM.RD stream.
    ''' </summary>
    Private Shared Sub OnP2PVideoPopupMute(ByVal key As String, ByVal muted As Boolean)
        Try
            Dim c As P2PVideoCall = GetP2PVideo(key)
            If c IsNot Nothing AndAlso c.Video IsNot Nothing Then c.Video.SetMuted(muted)
        Catch ex As Exception
            FUNC.LogData("OnP2PVideoPopupMute", ex)
        End Try
    End Sub
#End Region
End Class
