' Runs peer-to-peer voice for room calls and the cmd 157 ring exchange. Incoming room voice
' messages are sorted by their p2pv kind: into peer bookkeeping on a P2PRoomCall, into dial, wire
' or wait work queued on the thread pool, or into a one-time move of the whole room to TeamTalk.
' Relay events from RdProVoiceRoom come back through OnP2PRoomEvent and are run on the UI. Shared
' maps such as _p2pRooms, _p2pRoomTeamTalk, _claimedRings and _roomRtcRings are read and written
' under _p2pVoiceLock. The cmd 157 helpers build chat messages, save learned peers to a text file,
' and track each member's ring so it can be closed or forgotten.
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.RD
Imports BELREDOR.RDPro

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Voice Call over P2P"

    ''' <summary>
    ''' Handles one room voice message. A groupchat message gives the room as the sender's bare
    ''' address and the sender as its resource. A direct message gives the room in gkey and the
    ''' sender through its user id.
    ''' </summary>
    Private Shared Sub HandleP2PRoomVoiceOnUi(ByVal msg As Message)
        Try
            ' The kinds handled below are tt, join, offer, answer and leave; any other value falls
            ' through every branch.
            Dim sub_ As String = msg.GetAttribute("p2pv")
            Dim channel As String = If(msg.HasAttribute("K"), msg.GetAttribute("K"), String.Empty)
            Dim roomKey As String
            Dim fromName As String
            If msg.Type = MessageType.groupchat Then
                roomKey = msg.From.Bare
                fromName = msg.From.Resource
            Else
                roomKey = msg.GetAttribute("gkey")
                ' A user id that CInt cannot convert throws into the catch at the end, which logs
                ' the error and drops the message.
                Dim fu = UserCollection.GetUser(CInt(Modcommon.UserID(msg.From)))
                fromName = If(fu Is Nothing, String.Empty, fu.Name)
            End If
            ' Our own messages are dropped, with a case-insensitive name match, as are messages
            ' whose sender cannot be resolved.
            If String.IsNullOrEmpty(fromName) OrElse
               String.Equals(fromName, ExClient.Client().Displayname, StringComparison.OrdinalIgnoreCase) Then Return
            ' The OS note is keyed as channel|name, the same key form RingRoomRtcMembers writes
            ' and ForgetRoomRtcRing removes.
            If Not String.IsNullOrEmpty(channel) Then
                ' remember what OS the room member is on
                NoteVoicePeerOs(channel & "|" & fromName, msg, False)
            End If
            ' c is checked only through InP2PRoomCall before any of its members is used.
            Dim c = GetP2PRoom(roomKey)

            If sub_ = "tt" Then
                ' the room's call moved to TeamTalk - unless a member is P2P only
                If NonWindowsRoomMember(channel) Is Nothing Then
                    ' Records the room's TeamTalk channel in the same map SwitchP2PRoomToTeamTalk
                    ' writes, even when we are not in the call; skipped when the key or channel is
                    ' empty.
                    SyncLock _p2pVoiceLock
                        If Not String.IsNullOrEmpty(roomKey) AndAlso Not String.IsNullOrEmpty(channel) Then _p2pRoomTeamTalk(roomKey) = channel
                    End SyncLock
                End If
                ' Only our active call on the same channel is switched; a tt for another channel
                ' or no call is just logged.
                If InP2PRoomCall(c) AndAlso String.Equals(c.Channel, channel) Then
                    SwitchP2PRoomToTeamTalk(c, fromName & " moved the call to TeamTalk")
                Else
                    P2PVoiceLog("room tt from " & fromName & " noted key=" & roomKey)
                End If
                Return
            End If

            ' A join while we have no P2P room call but the room is on TeamTalk gets a direct tt
            ' reply. It is sent only if we hold the voice call, or a pending call request, for
            ' this same room key.
            If sub_ = "join" AndAlso Not InP2PRoomCall(c) AndAlso IsP2PRoomOnTeamTalk(roomKey, channel) Then
                ' the call already runs on TeamTalk: tell the joining member
                If (Modcommon.VOICECALL AndAlso String.Equals(Modcommon.VOICECALL_KEY, roomKey)) _
                    OrElse (Modcommon.CALLREQUEST AndAlso String.Equals(Modcommon.CALLREQUEST_KEY, roomKey)) Then
                    P2PVoiceLog("room join from " & fromName & " - call is on TeamTalk, telling them key=" & roomKey)
                    ' The reply is built from a new P2PRoomCall carrying only key, channel and the
                    ' chatroom flag, because c may not exist.
                    SendP2PRoomDirect(New P2PRoomCall() With {.Key = roomKey, .Channel = channel, .IsChatRoom = msg.HasAttribute("chatroom")}, fromName, "tt", Nothing, Nothing)
                    Return
                End If
            End If

            ' Every remaining kind needs our active call on the same channel; otherwise the
            ' message is dropped, with leave dropped without logging.
            If Not InP2PRoomCall(c) OrElse Not String.Equals(c.Channel, channel) Then
                If sub_ <> "leave" Then P2PVoiceLog("room " & sub_ & " from " & fromName & " ignored key=" & roomKey & " (not in this call)")
                Return
            End If

            Dim p As P2PRoomPeer = Nothing
            ' p stays Nothing when the sender has no peer entry yet.
            c.Peers.TryGetValue(fromName, p)
            Select Case sub_
                Case "join"
                    ' someone joined the room call's relay
                    P2PVoiceLog("room join from " & fromName & " key=" & roomKey)
                    ' On join, we become the offering side. Any earlier entry for this name is
                    ' replaced, and the wait runs on a pool thread.
                    Dim rNew As New P2PRoomPeer With {.Name = fromName, .WeOffered = True}
                    c.Peers(fromName) = rNew
                    ThreadPool.QueueUserWorkItem(Sub() WaitRoomPeerChannel(c, fromName, rNew))
                Case "offer"
                    ' a room member offers a connection into the relay
                    If p IsNot Nothing Then
                        If p.Connected Then
                            P2PVoiceLog("room duplicate offer from " & fromName & " ignored (already connected)")
                            Return
                        End If
                        ' Breaks a tie when both sides offered, by ordinal name order. With us as
                        ' "Ann" and them as "Bob", CompareOrdinal("Ann","Bob") < 0, so their offer
                        ' is ignored. On their side the compare is > 0, so they accept ours and
                        ' dial.
                        If p.WeOffered AndAlso String.CompareOrdinal(ExClient.Client().Displayname, fromName) < 0 Then
                            P2PVoiceLog("room crossing offer from " & fromName & " ignored (ours wins)")
                            Return
                        End If
                    End If
                    Dim ppin = msg.GetAttribute("ppin")
                    Dim pcand = msg.GetAttribute("pcand")
                    ' An accepted offer replaces the entry with a new incoming peer. pin and
                    ' candidates are read into locals so the queued dial does not read msg later.
                    Dim rIn As New P2PRoomPeer With {.Name = fromName, .WeOffered = False}
                    c.Peers(fromName) = rIn
                    P2PVoiceLog("room offer from " & fromName & " -> dialing key=" & roomKey)
                    ThreadPool.QueueUserWorkItem(Sub() DialRoomPeer(c, fromName, rIn, ppin, pcand))
                Case "answer"
                    ' a room member answered our offer
                    If p Is Nothing OrElse Not p.WeOffered OrElse p.Answered Then Return
                    p.Answered = True
                    Dim pcand = msg.GetAttribute("pcand")
                    ThreadPool.QueueUserWorkItem(Sub() WireRoomPeer(c, fromName, p, pcand))
                Case "leave"
                    If p Is Nothing Then Return
                    P2PVoiceLog("room leave from " & fromName & " key=" & roomKey)
                    ' A connected peer keeps its entry; the "left" state change below deals with
                    ' it.
                    If Not p.Connected Then c.Peers.Remove(fromName)
                    ThreadPool.QueueUserWorkItem(Sub() SetP2PRoomPeerState(c, fromName, "left"))
            End Select
        Catch ex As Exception
            ' Any failure is logged and the message is dropped.
            OM.Common.Func.LogData("HandleP2PRoomVoice", ex)
        End Try
    End Sub

    ' A room P2P voice call failed or its link dropped: the whole room's voice
    ' call moves onto TeamTalk exactly once.
    Private Shared Sub SwitchP2PRoomToTeamTalk(ByVal c As P2PRoomCall, ByVal reason As String)
        Try
            ' Ended is checked here and set below before any sending, which makes the switch
            ' happen at most once per call.
            If c Is Nothing OrElse c.Ended Then Return
            ' With fallback off, nothing changes and the call is not marked ended, so a later
            ' problem reaches this check again.
            If Not RdProSettings.FallbackToTeamTalk Then
                P2PVoiceLog("room P2P problem key=" & c.Key & " (" & reason & "), TeamTalk fallback is off - staying on P2P")
                Return
            End If
            ' a member who cannot use TeamTalk keeps the call on P2P
            Dim nonTt = NonWindowsRoomMember(c.Channel)
            If nonTt IsNot Nothing Then
                P2PVoiceLog("room P2P problem key=" & c.Key & " (" & reason & "), member " & nonTt & " is P2P only - no TeamTalk, staying on P2P")
                Return
            End If
            c.Ended = True
            c.StopJoinTimer()

            Dim shell As RemoteDesktop = Nothing
            Dim extendsArg As ExtendsChatArgs = Nothing
            SyncLock _p2pVoiceLock
                Dim cur As P2PRoomCall = Nothing
                ' Removes the map entry only if it is still this exact call, so a newer call under
                ' the same key is kept.
                If _p2pRooms.TryGetValue(c.Key, cur) AndAlso cur Is c Then _p2pRooms.Remove(c.Key)
                ' Records the channel so later tt and join handling for this room sees it as
                ' running on TeamTalk.
                _p2pRoomTeamTalk(c.Key) = c.Channel
            End SyncLock
            P2PVoiceLog("room P2P failed key=" & c.Key & " (" & reason & ") -> TeamTalk voice")

            ' tell every room member the call moved to TeamTalk and close
            ' the P2P relay
            SendP2PRoomBroadcast(c, "tt")
            c.Peers.Clear()
            If c.Room IsNot Nothing Then c.Room.Close()

            shell = c.Shell
            extendsArg = Modcommon.ICHAT_TABS.GetExtendsArg(c.Key)
            ' The switch needs the chat tab's voice control to be this call's shell; otherwise the
            ' log records the switch as left for connect time.
            If shell Is Nothing OrElse extendsArg Is Nothing OrElse extendsArg.RDVC IsNot shell Then
                P2PVoiceLog("room TeamTalk switch key=" & c.Key & " - no call shell yet, TeamTalk on connect")
                Return
            End If

            shell.ClearP2PVoice()
            ' Connects with this call's channel and starter role, using the client's server
            ' address and our display name.
            shell.ConnectToServer(Modcommon.IS_SSL_VOIP_SERVER, CType(ExClient.Client(), OM.Client.XMPPConnection).ServerIP, c.IsStarter, ExClient.Client().Displayname, c.ToName, c.Channel, False, False, True, IntPtr.Zero, True, 0, False, Modcommon.Is_Above_1_9_22_Server())
            RefreshVoiceTooltipFor(c.Key)
        Catch ex As Exception
            OM.Common.Func.LogData("SwitchP2PRoomToTeamTalk", ex)
        End Try
    End Sub

    ' A peer connection of the room relay changed state.
    Private Shared Sub OnP2PRoomEvent(ByVal sender As RdProVoiceRoom, ByVal name As String, ByVal peerName As String, ByVal params As JObject)
        ' Events whose room tag is not a P2PRoomCall, or that name no peer, are ignored.
        Dim c As P2PRoomCall = TryCast(sender.Tag, P2PRoomCall)
        If c Is Nothing OrElse String.IsNullOrEmpty(peerName) Then Return

        Select Case name
            Case "call.candidates"
                ' the link's candidates arrived
                Dim cand = RdProVoice.JoinList(TryCast(params("candidates"), JArray))
                ' All work runs through RunP2PVoiceOnUi. An empty candidate string is still passed
                ' to WireRoomPeer but is not added to the shell.
                RunP2PVoiceOnUi(Sub()
                                    WireRoomPeer(c, peerName, c.Shell, cand)
                                    If Not String.IsNullOrEmpty(cand) Then _
                                        c.Shell.AddP2PVoiceCandidate(cand)
                                End Sub)

            Case "call.connected"
                ' a member's relay link is up
                RunP2PVoiceOnUi(Sub() SetP2PRoomPeerState(c, peerName, "Connected"))

            Case "call.ended"
                ' the member's link dropped, the relay is gone or the dial gave up
                Dim reason = RdProVoice.Text(params("reason"))
                RunP2PVoiceOnUi(Sub() SetP2PRoomPeerState(c, peerName, reason))
        End Select
    End Sub

#Region "Windows Voice Call (cmd 157) over P2P"

    Private Shared ReadOnly Property RtcPeersFile() As String
        Get
            ' A text file under the roaming application data folder, holding one learned peer key
            ' per line.
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PrivoRio", "rdpro_voice_js_peers.txt")
        End Get
    End Property

    ''' <summary>
    ''' Loads once per process. The flag is set before reading, so a failed read is not retried and
    ''' the set keeps whatever was read. Lines are trimmed and blank ones skipped. The shown callers
    ''' hold _p2pVoiceLock.
    ''' </summary>
    Private Shared Sub LoadRtcPeers()
        If _rtcPeersLoaded Then Return
        _rtcPeersLoaded = True
        Try
            If File.Exists(RtcPeersFile) Then
                For Each l In File.ReadAllLines(RtcPeersFile)
                    If l.Trim().Length > 0 Then _rtcPeers.Add(l.Trim())
                Next
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("LoadRtcPeers", ex)
        End Try
    End Sub

    Private Shared Sub AddRtcPeer(ByVal key As String)
        If String.IsNullOrEmpty(key) Then Return
        SyncLock _p2pVoiceLock
            LoadRtcPeers()
            ' The file is rewritten whole only when the key is new; if the write fails it is
            ' logged and the key stays in memory.
            If Not _rtcPeers.Add(key) Then Return
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(RtcPeersFile))
                File.WriteAllLines(RtcPeersFile, _rtcPeers.ToArray())
            Catch ex As Exception
                OM.Common.Func.LogData("AddRtcPeer", ex)
            End Try
        End SyncLock
    End Sub

    ' Should a voice call to this user ring over cmd 157?
    ' Learned rtc peers always do; otherwise only peers known not to run Windows.
    Private Shared Function UseVoiceCallRtc(ByVal key As String) As Boolean
        SyncLock _p2pVoiceLock
            LoadRtcPeers()
            If _rtcPeers.Contains(key) Then Return True
        End SyncLock
        ' Called outside the lock; only reached when the key is not among the learned peers.
        Return IsVoicePeerNonWindows(key)
    End Function

    ' Is the peer known to run Windows?
    Private Shared Function IsVoicePeerKnownWindows(ByVal key As String) As Boolean
        Dim os As String = Nothing
        SyncLock _p2pVoiceLock
            ' Checks the cached OS first and falls back to GetRDProRemoteOs. Only a value starting
            ' with lowercase "win" counts, so an unknown OS returns False here.
            _p2pVoicePeerOs.TryGetValue(key, os)
        End SyncLock
        If String.IsNullOrEmpty(os) Then
            os = GetRDProRemoteOs(key)
        End If
        Return Not String.IsNullOrEmpty(os) AndAlso os.StartsWith("win")
    End Function

    Public Shared Function IgnoreDualRingDecline(ByVal dual As Boolean, ByVal busy As Boolean) As Boolean
        ' A decline is ignored only when both flags are set.
        Return dual AndAlso busy
    End Function

    ' A ring id is claimed once per key: the same id is refused again for two
    ' minutes, a new id takes over the claim.
    Public Shared Function ClaimVoiceRing(ByVal key As String, ByVal id As String) As Boolean
        ' An empty key or id always succeeds. With key K and id A claimed at 0s, A again at 90s
        ' fails and at 130s succeeds with a new time. Id B succeeds at any time and replaces A,
        ' after which A succeeds again.
        If String.IsNullOrEmpty(key) OrElse String.IsNullOrEmpty(id) Then Return True
        SyncLock _p2pVoiceLock
            Dim claim As KeyValuePair(Of String, DateTime)
            If _claimedRings.TryGetValue(key, claim) AndAlso String.Equals(claim.Key, id) Then
                If (DateTime.UtcNow - claim.Value).TotalSeconds < 120 Then Return False
            End If
            _claimedRings(key) = New KeyValuePair(Of String, DateTime)(id, DateTime.UtcNow)
            Return True
        End SyncLock
    End Function

    Private Shared Function ClaimedRingId(ByVal key As String) As String
        Dim claim As KeyValuePair(Of String, DateTime)
        SyncLock _p2pVoiceLock
            ' Returns the last claimed id whatever its age, or an empty string when none is held.
            If _claimedRings.TryGetValue(key, claim) Then Return claim.Key
        End SyncLock
        Return String.Empty
    End Function

    ''' <summary>
    ''' extra holds name/value pairs. An odd trailing name is ignored and pairs with an empty value
    ''' are skipped; for ("g", key) the loop runs once with i = 0. "os" is set after the extras, so
    ''' an extra named os is replaced. Nothing is sent without a target or id.
    ''' </summary>
    Private Shared Sub SendVoiceCallRtc(ByVal toJid As Jid, ByVal kind As String, ByVal value As String, ByVal id As String, ByVal ParamArray extra() As String)
        Try
            If toJid Is Nothing OrElse String.IsNullOrEmpty(id) Then Return
            Dim msg As New Message()
            msg.Type = MessageType.chat
            msg.To = toJid
            msg.SetAttribute("mt", 2)
            msg.SetAttribute("cmd", 157)
            msg.SetAttribute(kind, value)
            msg.SetAttribute("id", id)
            For i As Integer = 0 To extra.Length - 2 Step 2
                If Not String.IsNullOrEmpty(extra(i + 1)) Then msg.SetAttribute(extra(i), extra(i + 1))
            Next
            msg.SetAttribute("os", "win")
            ExClient.Client().Send(msg)
        Catch ex As Exception
            OM.Common.Func.LogData("SendVoiceCallRtc", ex)
        End Try
    End Sub

    ' Sends a cmd 157 ring carrying pin, fingerprint and candidates, plus the
    ' room and late marker for a room ring.
    Private Shared Sub SendVoiceCallRtcRingTo(ByVal toJid As Jid, ByVal id As String, ByVal pin As String, ByVal fp As String, ByVal cand As String,
                                       Optional ByVal roomKey As String = Nothing, Optional ByVal roomName As String = Nothing, Optional ByVal late As Boolean = False)
        Try
            If toJid Is Nothing OrElse String.IsNullOrEmpty(id) Then Return
            ExClient.Client().Send(BuildVoiceCallRtcRing(toJid, id, pin, fp, cand, roomKey, roomName, late))
        Catch ex As Exception
            OM.Common.Func.LogData("SendVoiceCallRtcRingTo", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The room attributes g, gn and late are added only when a room key is given. Null pin, fp and
    ''' cand become empty strings in a compact JSON body, and the caller name defaults to our
    ''' display name.
    ''' </summary>
    Private Shared Function BuildVoiceCallRtcRing(ByVal toJid As Jid, ByVal id As String, ByVal pin As String, ByVal fp As String, ByVal cand As String,
                                           ByVal roomKey As String, ByVal roomName As String, ByVal late As Boolean, Optional ByVal callerName As String = Nothing) As Message
        Dim msg As New Message()
        msg.Type = MessageType.chat
        msg.To = toJid
        msg.SetAttribute("mt", 2)
        msg.SetAttribute("cmd", 157)
        msg.SetAttribute("id", id)
        If Not String.IsNullOrEmpty(roomKey) Then
            msg.SetAttribute("g", roomKey)
            If Not String.IsNullOrEmpty(roomName) Then msg.SetAttribute("gn", roomName)
            If late Then msg.SetAttribute("late", "1")
        End If
        msg.SetAttribute("os", "win")
        Dim json = New JObject()
        json("R") = "1"
        json("n") = If(callerName, ExClient.Client().Displayname)
        json("v") = "2"
        json("pin") = If(pin, String.Empty)
        json("fp") = If(fp, String.Empty)
        json("cand") = If(cand, String.Empty)
        msg.Body = json.ToString(Formatting.None)
        Return msg
    End Function

    ' Copy every top-level field of an incoming cmd 157 JSON body, except from
    ' and to, onto the message as attributes.
    Private Shared Sub RtcMergeBody(ByVal msg As Message)
        Try
            Dim s = If(msg.Body, String.Empty).Trim()
            ' A body that does not start with "{" leaves the message unchanged.
            If Not s.StartsWith("{") Then Return
            Dim json = JObject.Parse(s)
            For Each p In json.Properties()
                If p.Name.Equals("from", StringComparison.OrdinalIgnoreCase) OrElse
                   p.Name.Equals("to", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim v = p.Value
                Dim a As String
                Select Case v.Type
                    Case JTokenType.Boolean
                        ' Booleans become "1"/"0". Floats use invariant culture, so 1.5 stays
                        ' "1.5" whatever the local culture. Nested objects and arrays stay as
                        ' compact JSON text.
                        a = If(CBool(v), "1", "0")
                    Case JTokenType.Null, JTokenType.Undefined
                        a = String.Empty
                    Case JTokenType.Object, JTokenType.Array
                        a = v.ToString(Formatting.None)
                    Case JTokenType.Float
                        a = CDbl(v).ToString(System.Globalization.CultureInfo.InvariantCulture)
                    Case Else
                        a = v.ToString()
                End Select
                ' An existing attribute with the same name is overwritten. If parsing fails, the
                ' empty catch keeps the attributes set so far.
                msg.SetAttribute(p.Name, a)
            Next
        Catch
        End Try
    End Sub

    Private Shared Function RtcAttr(ByVal msg As Message, ByVal name As String) As String
        ' A missing attribute yields an empty string.
        Return If(msg.HasAttribute(name), msg.GetAttribute(name), String.Empty)
    End Function

    ' Rings the chat's peer over cmd 157 with our voice pin, fingerprint and
    ' candidates.
    Private Shared Sub SendVoiceCallRtcRing(ByVal xArg As ExtendsChatArgs, ByVal c As P2PVoiceCall, ByVal v As RdProVoice)
        ' An existing id is reused, so ringing again keeps the same id; a new id is 32 hex digits
        ' with no dashes.
        If String.IsNullOrEmpty(c.RtcId) Then c.RtcId = Guid.NewGuid().ToString("N")
        c.RtcPeer = New Jid(xArg.SendKey.Bare)
        SendVoiceCallRtcRingTo(c.RtcPeer, c.RtcId, v.Pin, v.Fingerprint, v.Candidates, Nothing, Nothing, False)
        P2PVoiceLog("caller rang cmd 157 (JavaScript peer) id=" & c.RtcId & " key=" & xArg.Key)
    End Sub

    Private Shared Sub SendVoiceCallRtcClose(ByVal c As P2PVoiceCall)
        ' The close is sent at most once per call and only after a ring id exists; the flag is set
        ' before sending.
        If c Is Nothing OrElse String.IsNullOrEmpty(c.RtcId) OrElse c.RtcClosed Then Return
        c.RtcClosed = True
        SendVoiceCallRtc(c.RtcPeer, "C", "1", c.RtcId)
        P2PVoiceLog("cmd 157 close sent id=" & c.RtcId & " key=" & c.Key)
    End Sub

    ' The room starter rings the members that use cmd 157 and are not known to
    ' run Windows directly over cmd 157.
    Private Shared Sub RingRoomRtcMembers(ByVal c As P2PRoomCall, ByVal xArg As ExtendsChatArgs)
        If xArg.CallRequsers Is Nothing Then Return
        ' Loops over a copy of the member keys, not the live collection.
        For Each au As Object In New ArrayList(xArg.CallRequsers.Keys)
            Dim memberName As String = CStr(au)
            Dim fu = UserCollection.GetUserByName(memberName)
            If fu Is Nothing OrElse fu.JKey Is Nothing Then Continue For
            Dim mk = fu.JKey.Bare
            ' Skips members not marked for cmd 157, and members known to run Windows even if
            ' marked.
            If Not UseVoiceCallRtc(mk) OrElse IsVoicePeerKnownWindows(mk) Then Continue For
            Dim p As New P2PRoomPeer With {.Name = memberName, .WeOffered = True}
            p.RtcId = Guid.NewGuid().ToString("N")
            p.RtcJid = New Jid(mk)
            ' The peer is registered three ways with its new id: in Peers by name, in RtcOffered
            ' by bare address, and in _roomRtcRings by id. Its OS is noted as "javascript" under
            ' channel|name.
            c.Peers(memberName) = p
            c.RtcOffered(mk) = p.RtcId
            SyncLock _p2pVoiceLock
                _roomRtcRings(p.RtcId) = New KeyValuePair(Of P2PRoomCall, String)(c, memberName)
                _p2pVoicePeerOs(c.Channel & "|" & memberName) = "javascript"
            End SyncLock
            ThreadPool.QueueUserWorkItem(Sub() WaitRoomPeerChannel(c, memberName, p))
        Next
    End Sub

    ' our cmd 157 ring of a room member ended somehow
    Private Shared Sub ForgetRoomRtcRing(ByVal c As P2PRoomCall, ByVal p As P2PRoomPeer)
        ' Removes the ring. The OS note and the peer entry go only if the peer never connected,
        ' and the entry only while it is still this same object.
        SyncLock _p2pVoiceLock
            _roomRtcRings.Remove(p.RtcId)
            If Not p.Connected Then _p2pVoicePeerOs.Remove(c.Channel & "|" & p.Name)
        End SyncLock
        Dim cur As P2PRoomPeer = Nothing
        If c.Peers.TryGetValue(p.Name, cur) AndAlso cur Is p AndAlso Not p.Connected Then
            c.Peers.Remove(p.Name)
        End If
    End Sub

    ' we leave a cmd 157 room ring: the host's call is told once with its room
    ' key, any other member only while its ring is still pending
    Private Shared Sub CloseRoomRtcRing(ByVal c As P2PRoomCall, ByVal p As P2PRoomPeer)
        ' The host's ring is closed once per call, guarded by RtcLeftSent and carrying the host's
        ' room key. Any other ring is closed only if removing it from _roomRtcRings succeeds, so
        ' each is closed at most once, with the room's bare address as g.
        If c.RtcHost IsNot Nothing AndAlso String.Equals(p.RtcId, c.RtcHost.Id) Then
            If Not c.RtcLeftSent Then
                c.RtcLeftSent = True
                SendVoiceCallRtc(p.RtcJid, "C", "1", p.RtcId, "g", c.RtcHost.RoomKey)
                P2PVoiceLog("room left JavaScript host's call (cmd 157 C) id=" & p.RtcId & " key=" & c.Key)
            End If
            Return
        End If
        Dim sent As Boolean
        SyncLock _p2pVoiceLock
            sent = _roomRtcRings.Remove(p.RtcId)
        End SyncLock
        If sent Then
            SendVoiceCallRtc(p.RtcJid, "C", "1", p.RtcId, "g", c.RoomJid.Bare)
            P2PVoiceLog("room cmd 157 close sent to " & p.Name & " id=" & p.RtcId & " key=" & c.Key)
        End If
    End Sub

#End Region

#End Region

End Class
