' Runs voice group calls with JavaScript clients over cmd 157 chat messages, in two roles. As
' host, a P2PRoomCall offers members, sends them the roster, re-offers latecomers, and routes
' their replies by offer id through _roomRtcRings, which maps each id to its call and member name.
' As guest, a ring is kept as an RtcGroupOffer in _rtcGroupOffers under its room key;
' StartRtcGroupJoin builds a room call whose RtcHost is that offer and sends the A=1 reply. Both
' dictionaries and the peer OS table are used under _p2pVoiceLock, and delayed sends run on
' ThreadPool threads while UI work goes through PostP2PVoiceUi.
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports BELREDOR.RDPro

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "P2P voice call"

    ''' <summary>Sends the cmd 157 call-room roster ("U") to the JavaScript members: the host's own line plus one
    ''' "p" line per connected member. <paramref name="inCallOnly"/> = send to the members actually in the call;
    ''' otherwise to everyone who was offered. Only the host sends it.</summary>
    Private Shared Sub SendRoomRoster(c As P2PRoomCall, inCallOnly As Boolean)
        Try
            ' Returns without sending when nothing was offered over cmd 157, even with inCallOnly,
            ' so a call with no JavaScript members sends no roster.
            If c Is Nothing OrElse Not c.IsStarter OrElse c.Ended OrElse c.RtcOffered.Count = 0 Then
                Exit Sub
            End If
            ' The host's own entry comes first: its bare jid, m=1 when muted, and h=1 to mark it
            ' as host.
            Dim arr As New JArray()
            Dim self As New JObject()
            self("j") = ExClient.Client().MyJid.Bare
            self("m") = If(c.Muted, 1, 0)
            self("h") = 1
            arr.Add(self)
            For Each p As P2PRoomPeer In c.Peers.Values
                ' Only connected peers are listed. A peer whose user is unknown or has no JKey is
                ' silently left out, and every member entry reports m=0 and h=0 whatever its real
                ' mute state.
                If p.Connected Then
                    Dim u = UserCollection.GetUserByName(p.Name)
                    If u IsNot Nothing AndAlso u.JKey IsNot Nothing Then
                        Dim j As New JObject()
                        j("j") = u.JKey.Bare
                        j("m") = 0
                        j("h") = 0
                        arr.Add(j)
                    End If
                End If
            Next
            ' The body is compact JSON such as
            ' {"p":[{"j":<host>,"m":1,"h":1},{"j":<member>,"m":0,"h":0}]} for a muted host with
            ' one connected member.
            Dim payload = (New JObject() From {{"p", arr}}).ToString(Formatting.None)
            ' who to send it to: the members actually in the call, or everyone who was offered
            Dim targets As New List(Of KeyValuePair(Of Jid, String))
            If inCallOnly Then
                For Each p As P2PRoomPeer In c.Peers.Values
                    ' Only peers with both an rtc id and an rtc jid can be addressed. Connected
                    ' peers reached without a cmd 157 offer have no RtcId and are skipped.
                    If p.Connected AndAlso Not String.IsNullOrEmpty(p.RtcId) AndAlso p.RtcJid IsNot Nothing Then
                        targets.Add(New KeyValuePair(Of Jid, String)(p.RtcJid, p.RtcId))
                    End If
                Next
            Else
                ' RtcOffered maps each offered member's bare jid to the offer id sent to it, so
                ' these messages go to bare jids.
                For Each kv As KeyValuePair(Of String, String) In c.RtcOffered
                    targets.Add(New KeyValuePair(Of Jid, String)(New Jid(kv.Key), kv.Value))
                Next
            End If
            For Each t In targets
                Dim m As New Message()
                m.Type = MessageType.chat
                ' In in-call mode the target is the jid taken from the member's reply, which is
                ' the client that answered.
                CType(m, XElement).To = t.Key
                CType(m, Element).SetAttribute("mt", 2)
                CType(m, Element).SetAttribute("cmd", 157)
                CType(m, Element).SetAttribute("U", "1")
                ' The id is that member's own offer id, so the receiver can match the roster to
                ' its call.
                CType(m, Element).SetAttribute("id", t.Value)
                CType(m, Element).SetAttribute("g", c.RoomJid.Bare)
                CType(m, Element).SetAttribute("os", "win")
                m.Body = payload
                ExClient.Client().Send(CType(m, Element))
            Next
            P2PVoiceLog("room roster (U) sent to " & CStr(targets.Count) & " JavaScript member(s) key=" & c.Key & " " & payload)
        Catch ex As Exception
            ' Errors are logged and swallowed, and some targets may already have been sent the
            ' roster.
            Func.LogData("SendRoomRoster", ex)
        End Try
    End Sub

    ' #Voice call: close the cmd 157 rings of this room call
    Private Shared Sub CloseRoomRtcRings(c As P2PRoomCall)
        ' RtcHost is set only when this client joined another member's group call
        ' (StartRtcGroupJoin), so a non-null value means we are a guest.
        If c.RtcHost IsNot Nothing Then
            ' As a guest of a group call: close the host's ring
            For Each p As P2PRoomPeer In New List(Of P2PRoomPeer)(c.Peers.Values)
                ' The host's peer entry is the one that carries the offer id, as set up in
                ' StartRtcGroupJoin.
                If String.Equals(p.RtcId, c.RtcHost.Id) Then
                    CloseRoomRtcRing(c, p)
                End If
            Next
        Else
            ' As the host: send a cmd 157 call over to every JavaScript member that was offered this call
            For Each kv As KeyValuePair(Of String, String) In New List(Of KeyValuePair(Of String, String))(c.RtcOffered)
                SyncLock _p2pVoiceLock
                    ' Removing the ring first makes any later reply with this id fall through
                    ' HandleRoomRtcReply, which then returns False.
                    _roomRtcRings.Remove(kv.Value)
                End SyncLock
                ' C=1 with g= tells each offered member that the room call is over.
                SendVoiceCallRtc(New Jid(kv.Key), "C", "1", kv.Value, "g", c.RoomJid.Bare)
                P2PVoiceLog("room cmd 157 call over sent to " & kv.Key & " id=" & kv.Value & " key=" & c.Key)
            Next
        End If
    End Sub

    ''' <summary>A JavaScript member joined mid-call - re-send their call offer (a moment later, to give the
    ''' client time to open its chat window)</summary>
    Private Shared Sub ReofferRoomRtcMember(c As P2PRoomCall, name As String)
        ' Only the host of a running call re-offers.
        If c Is Nothing OrElse c.Ended OrElse Not c.IsStarter Then
            Exit Sub
        End If
        Dim u = UserCollection.GetUserByName(name)
        If u Is Nothing OrElse u.JKey Is Nothing Then
            Exit Sub
        End If
        Dim bare = u.JKey.Bare
        Dim id As String = Nothing
        ' Only members that were offered before are re-offered. The original id is reused, so
        ' their client and HandleRoomRtcReply still match it.
        If Not c.RtcOffered.TryGetValue(bare, id) Then
            Exit Sub
        End If
        Dim peer As New P2PRoomPeer()
        peer.Name = name
        peer.WeOffered = True
        peer.RtcId = id
        peer.RtcJid = New Jid(bare)
        ' A new peer replaces any earlier entry for this name, which clears its answered and
        ' connected state.
        c.Peers(name) = peer
        SyncLock _p2pVoiceLock
            ' The ring is registered before the delayed send, so a fast reply can already be
            ' routed.
            _roomRtcRings(id) = New KeyValuePair(Of P2PRoomCall, String)(c, name)
        End SyncLock
        ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    ' An interrupted sleep is ignored and the offer is still sent.
                    Thread.Sleep(1000)
                Catch
                End Try
                SendRoomRtcOffer(c, peer)
            End Sub)
    End Sub

    ''' <summary>Handles a JavaScript member's reply to our cmd 157 rtc offer in a call room: 'A=1' join
    ''' (with cand=, jt=), 'A=0' decline, 'C=1' hang up. Returns True if the id is that of a room call offer</summary>
    Private Shared Function HandleRoomRtcReply(msg As Message, key As String, id As String) As Boolean
        Dim rCall As KeyValuePair(Of P2PRoomCall, String)
        SyncLock _p2pVoiceLock
            ' An unknown id returns False so the caller can try its other cmd 157 handlers.
            If Not _roomRtcRings.TryGetValue(id, rCall) Then
                Return False
            End If
        End SyncLock
        Dim c = rCall.Key
        Dim memberName = rCall.Value
        Dim peer As P2PRoomPeer = Nothing
        ' Stale replies are consumed but ignored. This covers a call that has ended, a member that
        ' is gone, and a member that was re-offered under a different id.
        If c.Ended OrElse Not c.Peers.TryGetValue(memberName, peer) OrElse Not String.Equals(peer.RtcId, id) Then
            Return True
        End If
        Dim rKey = c.RoomJid.Bare
        If RtcAttr(msg, "A") = "1" Then
            ' A second A=1 for the same offer, for example from another of the member's clients,
            ' is dropped.
            If peer.Answered Then
                Return True
            End If
            peer.Answered = True
            ' From here on the member is addressed at the jid of the client that answered, not at
            ' its bare jid.
            peer.RtcJid = CType(msg, XElement).From
            ' stop the ringing on the member's other clients: the call was answered on this one
            SendVoiceCallRtc(New Jid(key), "C", "1", id, "g", rKey, "el", CType(msg, XElement).From.ToString())
            Dim jsCand = RtcAttr(msg, "cand")
            P2PVoiceLog("room JavaScript member " & memberName & " joined id=" & id & " jt=" & RtcAttr(msg, "jt") & " key=" & c.Key)
            ThreadPool.QueueUserWorkItem(
                Sub()
                    ' The ack is sent 250 ms later. The peer is looked up again afterwards, so a
                    ' call that ended or a member that was removed meanwhile gets no ack.
                    Thread.Sleep(250)
                    Dim joined As P2PRoomPeer = Nothing
                    If c.Ended OrElse Not c.Peers.TryGetValue(memberName, joined) Then
                        Return
                    End If
                    SendJsCompatRoomAck(joined.RtcJid.Bare, joined.RtcId, c.RoomJid.Bare)
                    ' The member's cand is only logged here.
                    If Not String.IsNullOrEmpty(jsCand) Then
                        P2PVoiceLog("JavaScript cand received from member " & memberName & " key=" & c.Key)
                    Else
                        P2PVoiceLog("JavaScript cand missing from member " & memberName & " key=" & c.Key)
                    End If
                End Sub)
            ' The join is handed to the voice chat dispatcher as A=1, with K carrying the call's
            ' channel.
            Actions.DispatchVoiceChat(RoomRtcAsVoiceChat(msg, c, "A", "1", "K", c.Channel))
        ElseIf RtcAttr(msg, "A") = "0" Then
            ' The busy attribute only changes the log text. A decline is dispatched like any other
            ' A=0.
            P2PVoiceLog("room JavaScript member " & memberName & " declined id=" & id & If(CType(msg, Element).HasAttribute("busy"), " (busy)", "") & " key=" & c.Key)
            Actions.DispatchVoiceChat(RoomRtcAsVoiceChat(msg, c, "A", "0"))
        ElseIf RtcAttr(msg, "C") = "1" Then
            P2PVoiceLog("room JavaScript member " & memberName & " left id=" & id & " key=" & c.Key)
            ' A connected member gets a full disconnect. A member that answered but never
            ' connected is only removed and the shell refreshed. A member that had not answered is
            ' left as it is.
            If peer.Connected Then
                ThreadPool.QueueUserWorkItem(Sub() DisconnectRoomRtcPeer(c, memberName, False, True))
            ElseIf peer.Answered Then
                c.Peers.Remove(memberName)
                ThreadPool.QueueUserWorkItem(Sub() RefreshP2PRoomShell(c))
            End If
        End If
        Return True
    End Function

#End Region

#Region "Cmd 157 JavaScript group call"

    ''' <summary>The group call offer kept for a room, or Nothing; with <paramref name="channel"/> only if it is that call's channel</summary>
    Private Shared Function GetRtcGroupOffer(roomKey As String, Optional channel As String = Nothing) As RtcGroupOffer
        ' An empty room key never has an offer.
        If String.IsNullOrEmpty(roomKey) Then
            Return Nothing
        End If
        SyncLock _p2pVoiceLock
            Dim offer As RtcGroupOffer = Nothing
            If Not _rtcGroupOffers.TryGetValue(roomKey, offer) Then
                Return Nothing
            End If
            ' A Nothing channel accepts the offer whatever its channel. A given channel must match
            ' exactly, so a join icon from an older call finds nothing.
            If channel IsNot Nothing AndAlso Not String.Equals(offer.Channel, channel) Then
                Return Nothing
            End If
            Return offer
        End SyncLock
    End Function

    Private Shared Function FindRtcGroupOfferById(id As String) As RtcGroupOffer
        SyncLock _p2pVoiceLock
            ' Offers are kept per room key, so a lookup by id scans every room's offer and returns
            ' the first match.
            For Each offer As RtcGroupOffer In _rtcGroupOffers.Values
                If String.Equals(offer.Id, id) Then
                    Return offer
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    ' #Voice call: the room's chat window, opened first if needed
    Private Shared Function RtcRoomForm(roomKey As String) As ChatMaster
        Try
            If Not Modcommon.ICHAT_TABS.IsGroupChatFormExsits(roomKey) Then
                If Modcommon.OMDB.GetChatRoom(roomKey) IsNot Nothing Then
                    ChatRoom.CreateChatRoomForm(roomKey, Nothing, False)
                Else
                    ToDoTask.DoTask(roomKey)
                End If
            End If
            ' This can still be Nothing when no window could be opened.
            Return Modcommon.ICHAT_TABS.GetGroupChatForm(roomKey)
        Catch ex As Exception
            Func.LogData("RtcRoomForm", ex)
            Return Nothing
        End Try
    End Function

    Private Shared Function RtcGroupAsVoiceChat(src As Message, o As RtcGroupOffer, ParamArray attrs As String()) As Message
        Dim m = RtcAsVoiceChat(src, attrs)
        ' gkey carries the room key, and chatroom=1 is added only for rooms in the local database.
        CType(m, Element).SetAttribute("gkey", o.RoomKey)
        If Modcommon.OMDB.GetChatRoom(o.RoomKey) IsNot Nothing Then
            CType(m, Element).SetAttribute("chatroom", "1")
        End If
        Return m
    End Function

    ' #Voice call: show the join icon in the room's chat window
    Private Shared Sub ShowRtcGroupJoinable(o As RtcGroupOffer)
        Dim form = RtcRoomForm(o.RoomKey)
        Dim xArg = Modcommon.ICHAT_TABS.GetExtendsArg(o.RoomKey)
        If form IsNot Nothing AndAlso xArg IsNot Nothing Then
            ' The icon is changed unless a voice or video call is already running on this same
            ' room. When in no call, or in a call on another room, the join icon is shown.
            If (Not Modcommon.VOICECALL AndAlso Not Modcommon.VIDEOCALL) OrElse Not String.Equals(Modcommon.VOICECALL_KEY, o.RoomKey) Then
                ' StartRtcGroupJoin later looks the offer up by this Vchannel, and
                ' ShowRtcGroupJoinable and HandleRtcGroupSignal recognise the "RE" tag.
                xArg.Vchannel = o.Channel
                xArg.Vsender = o.HostName
                form.ChangeVoicechatImage(xArg, "RE", False, False)
            End If
        End If
    End Sub

    Private Shared Sub StopRtcGroupRing(o As RtcGroupOffer)
        ' The window is looked up without being created, so a room with no open window is left
        ' alone.
        Dim form = Modcommon.ICHAT_TABS.GetGroupChatForm(o.RoomKey)
        Dim xArg = Modcommon.ICHAT_TABS.GetExtendsArg(o.RoomKey)
        ' Nothing happens unless the request panel is showing, that is, unless the room is
        ' actually ringing.
        If form IsNot Nothing AndAlso xArg IsNot Nothing AndAlso xArg.reqPanel Then
            form.StopRinging()
            form.ToggleVoipNotification(xArg, False)
            xArg.reqPanel = False
            form.reqPanel.Visible = False
            form.ChangeVoicechatImage(xArg, "", False, False)
        End If
    End Sub

    ''' <summary>Handles a cmd 157 group call signal: 'R=1' ring, 'U=1' roster, 'C=1' answered elsewhere (el=) or ended,
    ''' 'A=0 full=1' join refused. Returns False if it is not a group call signal</summary>
    Private Shared Function HandleRtcGroupSignal(msg As Message, key As String, id As String) As Boolean
        Dim roomJid = RtcAttr(msg, "g")
        Dim offer = FindRtcGroupOfferById(id)
        ' A message with neither g= nor the id of a kept offer is not a group call signal.
        If String.IsNullOrEmpty(roomJid) AndAlso offer Is Nothing Then
            Return False
        End If
        If RtcAttr(msg, "R") = "1" Then
            ' A ring must name its room. Without g= it falls through to the caller's other
            ' handlers even when the id is known.
            If String.IsNullOrEmpty(roomJid) Then
                Return False
            End If
            ' Offers are keyed by the bare room jid, so repeated rings from one room replace each
            ' other.
            HandleRtcGroupRing(msg, key, id, New Jid(roomJid).Bare)
            Return True
        End If
        ' Every other signal is honoured only from the host that sent the offer. Anything else is
        ' consumed and logged.
        If offer Is Nothing OrElse Not String.Equals(offer.HostKey, key) Then
            P2PVoiceLog("cmd 157 group signal id=" & id & " from " & key & " ignored (no such call offered by it)")
            Return True
        End If
        Dim room = GetP2PRoom(offer.RoomKey)
        ' The room counts as in the call only when its RtcHost is this exact offer object.
        Dim inCall = room IsNot Nothing AndAlso Not room.Ended AndAlso room.RtcHost Is offer
        If RtcAttr(msg, "U") = "1" Then
            ' The roster always updates the offer and updates the room call only while we are in
            ' it.
            ApplyRtcGroupRoster(offer, RtcAttr(msg, "p"), If(inCall, room, Nothing))
        ElseIf RtcAttr(msg, "C") = "1" Then
            ' el= means one of our own clients answered. Ringing stops here, but the offer is kept
            ' and the join icon is shown.
            If CType(msg, Element).HasAttribute("el") Then
                P2PVoiceLog("cmd 157 group call id=" & id & " joined on " & RtcAttr(msg, "el") & " - ringing stopped")
                StopRtcGroupRing(offer)
                ShowRtcGroupJoinable(offer)
            Else
                P2PVoiceLog("cmd 157 group call id=" & id & " ended by the host key=" & offer.RoomKey)
                SyncLock _p2pVoiceLock
                    ' The host ended the call, so the offer is dropped and StartRtcGroupJoin can
                    ' no longer find it.
                    _rtcGroupOffers.Remove(offer.RoomKey)
                End SyncLock
                StopRtcGroupRing(offer)
                If inCall Then
                    ' RtcLeftSent is set before the disconnect is queued on a pool thread.
                    room.RtcLeftSent = True
                    ThreadPool.QueueUserWorkItem(Sub() DisconnectRoomRtcPeer(room, offer.HostName, False, True))
                Else
                    Dim form = Modcommon.ICHAT_TABS.GetGroupChatForm(offer.RoomKey)
                    Dim xArg = Modcommon.ICHAT_TABS.GetExtendsArg(offer.RoomKey)
                    ' Outside the call, the join icon is cleared only while it still shows this
                    ' offer's channel.
                    If form IsNot Nothing AndAlso xArg IsNot Nothing AndAlso xArg.VoiceChatTag.Equals("RE") AndAlso String.Equals(xArg.Vchannel, offer.Channel) Then
                        form.ChangeVoicechatImage(xArg, "", False, False)
                    End If
                End If
            End If
        ElseIf RtcAttr(msg, "A") = "0" AndAlso RtcAttr(msg, "full") = "1" Then
            P2PVoiceLog("cmd 157 group call id=" & id & " is full - join refused key=" & offer.RoomKey)
            If inCall Then
                room.RtcLeftSent = True
                ThreadPool.QueueUserWorkItem(Sub() DisconnectRoomRtcPeer(room, offer.HostName, False, True))
            End If
            ' The refusal notice is shown whether or not we were in the call.
            PostP2PVoiceUi(Sub() MessageBox.Show(Modcommon.ChangeLanguageForText("This group call is full."), Modcommon.PRODUCT_NAME))
        End If
        Return True
    End Function

    ' #Voice call: a cmd 157 ring (R=1) of a JavaScript member's group call in a room - keep the offer, then ring
    ' or show the join icon (late offer or while busy)
    Private Shared Sub HandleRtcGroupRing(msg As Message, key As String, id As String, roomKey As String)
        ' Rings that carry a delay element are ignored completely, so no offer is stored for them.
        If CType(msg, Element).SelectSingleElement("delay") Is Nothing Then
            Dim pin = RtcAttr(msg, "pin")
            Dim cand = RtcAttr(msg, "cand")
            ' A ring needs v=2, a pin and a cand, and P2P voice must be enabled. Otherwise it is
            ' dropped without storing an offer.
            If RtcAttr(msg, "v") <> "2" OrElse String.IsNullOrEmpty(pin) OrElse String.IsNullOrEmpty(cand) OrElse Not RdProVoice.Enabled Then
                P2PVoiceLog("cmd 157 group ring id=" & id & " from " & key & " ignored (no v=2/pin/cand or P2P voice off)")
                Return
            End If
            AddRtcPeer(key)
            Dim hostName = RtcAttr(msg, "n")
            ' The host's name comes from n=. Failing that it comes from the user found by the
            ' sender's id, and failing that the key is used.
            If String.IsNullOrEmpty(hostName) Then
                Dim u = UserCollection.GetUser(CInt(Modcommon.UserID(CType(msg, XElement).From)))
                hostName = If(u Is Nothing, key, u.Name)
            End If
            Dim offer As New RtcGroupOffer() With {.Id = id, .RoomKey = roomKey, .RoomName = RtcAttr(msg, "gn"), .Host = CType(msg, XElement).From, .HostKey = key, .HostName = hostName, .Pin = pin, .Fp = RtcAttr(msg, "fp"), .Cand = cand, .Late = RtcAttr(msg, "late") = "1"}
            Dim previous = GetRtcGroupOffer(roomKey)
            ' A repeated ring with the same id keeps the roster already received. A new id starts
            ' with an empty roster.
            If previous IsNot Nothing AndAlso String.Equals(previous.Id, id) Then
                For Each member In previous.Roster
                    offer.Roster.Add(member)
                Next
            End If
            SyncLock _p2pVoiceLock
                ' The new offer replaces any earlier one for this room, even from another host.
                _rtcGroupOffers(roomKey) = offer
            End SyncLock
            Dim room = GetP2PRoom(roomKey)
            ' When we are already in this call, the ring only refreshes the stored offer and does
            ' not ring again.
            If room IsNot Nothing AndAlso Not room.Ended AndAlso room.RtcHost IsNot Nothing AndAlso String.Equals(room.RtcHost.Id, id) Then
                P2PVoiceLog("cmd 157 group ring id=" & id & " refreshed while in that call key=" & roomKey)
                Return
            End If
            Dim busy = Modcommon.VOICECALL OrElse Modcommon.VIDEOCALL OrElse Modcommon.CALLREQUEST
            ' A late offer, or one arriving during a voice call, video call or call request, shows
            ' the join icon instead of ringing.
            If offer.Late OrElse busy Then
                P2PVoiceLog("cmd 157 group call id=" & id & " from " & hostName & " offered " & If(offer.Late, "late", "while busy") & " -> join icon key=" & roomKey)
                ShowRtcGroupJoinable(offer)
                Return
            End If
            If RtcRoomForm(roomKey) Is Nothing Then
                P2PVoiceLog("cmd 157 group ring id=" & id & " - no chat window for room " & roomKey)
                Return
            End If
            P2PVoiceLog("cmd 157 group ring id=" & id & " from " & hostName & " room " & roomKey & " -> voice alert")
            ' The ring is dispatched as R=1, with K carrying the offer's channel and the room
            ' attributes added by RtcGroupAsVoiceChat.
            Actions.DispatchVoiceChat(RtcGroupAsVoiceChat(msg, offer, "R", "1", "K", offer.Channel))
        End If
    End Sub

    ' #Voice call: join a JavaScript member's cmd 157 group call that was offered to this room
    Private Shared Function StartRtcGroupJoin(xArg As ExtendsChatArgs) As Boolean
        Try
            ' Only a group chat or chat room with RDVC set can join.
            If xArg Is Nothing OrElse xArg.RDVC Is Nothing OrElse (Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom) Then
                Return False
            End If
            ' The offer must still be kept for the room and match the channel shown on the join
            ' icon.
            Dim offer = GetRtcGroupOffer(xArg.Key, xArg.Vchannel)
            If offer Is Nothing Then
                Return False
            End If
            Dim c = NewP2PRoom(xArg, offer.Channel)
            c.RtcHost = offer
            ' A fresh jt is made on each join and sent with the A=1 reply.
            offer.Jt = Guid.NewGuid().ToString("N")
            For Each script In offer.Roster
                c.RtcRoster.Add(script)
            Next
            ' The host becomes a peer that carries the offer id, which CloseRoomRtcRings uses to
            ' find the host's ring.
            Dim host As New P2PRoomPeer()
            host.Name = offer.HostName
            host.WeOffered = False
            host.RtcId = offer.Id
            host.RtcJid = offer.Host
            c.Peers(offer.HostName) = host
            SyncLock _p2pVoiceLock
                ' The host's client type is recorded under "channel|host name".
                _p2pVoicePeerOs(c.Channel & "|" & offer.HostName) = "javascript"
            End SyncLock
            AttachP2PRoomShell(c, xArg)
            PostP2PVoiceUi(Sub() ShowP2PRoomCallForm(c))
            P2PVoiceLog("joining JavaScript host's group call id=" & offer.Id & " host=" & offer.HostName & " key=" & xArg.Key)
            ' The reply is sent on a pool thread after the call form has been queued to the UI.
            ThreadPool.QueueUserWorkItem(Sub() SendRtcGroupJoin(c, offer.Cand))
            Return True
        Catch ex As Exception
            Func.LogData("StartRtcGroupJoin", ex)
            Return False
        End Try
    End Function

    ' #Voice call: send the joiner's cmd 157 A=1 reply (with cand=) to the host's JavaScript client
    Private Shared Sub SendRtcGroupJoin(c As P2PRoomCall, cand As String)
        Dim o = c.RtcHost
        If o IsNot Nothing Then
            ' The reply goes to the full jid that sent the ring. It carries the room key as g=,
            ' the cand taken from the ring and the jt made for this join.
            SendVoiceCallRtc(o.Host, "A", "1", o.Id, "g", o.RoomKey, "cand", cand, "jt", o.Jt)
            P2PVoiceLog("joined JavaScript host's group call (cmd 157 A) id=" & o.Id & " jt=" & o.Jt & " key=" & c.Key)
        End If
    End Sub

    ' #Voice call: declining a group call ring keeps the offer, so the join icon stays
    Private Shared Function DeclineRtcGroupRing(xArg As ExtendsChatArgs) As Boolean
        If xArg Is Nothing Then
            Return False
        End If
        ' True means the decline was for a kept group offer. Nothing is removed, so
        ' StartRtcGroupJoin can still find the offer from the join icon.
        Dim offer = GetRtcGroupOffer(xArg.Key, xArg.Vchannel)
        If offer Is Nothing Then
            Return False
        End If
        P2PVoiceLog("cmd 157 group ring id=" & offer.Id & " declined - offer kept (join icon) key=" & xArg.Key)
        Return True
    End Function

#End Region

End Class
