Imports OM.ChatCommands
Imports BELREDOR.RDPro
Partial Public Class ChatMaster : Inherits OM.Plugin.Details

  'grace timers still waiting to end a call; kept here until they fire
  Private Shared ReadOnly _p2pGraceTimers As New System.Collections.Generic.List(Of Threading.Timer)

  'one place ends a P2P voice call: it drops the call from the running
  'calls and, unless this end already knows the call is over, falls
  'back (not yet connected) or ends it (connected).
  Private Shared Sub OnP2PVoiceEnded(ByVal c As P2PVoiceCall, ByVal reason As String, ByVal wasConnected As Boolean)
    Try
      Dim graceMs As Integer
      SyncLock _p2pVoiceLock
        Dim cur As P2PVoiceCall = Nothing
        ' Remove the entry only while it still holds this same call object. A newer call stored
        ' under the same key must stay in the running calls.
        If _p2pVoiceCalls.TryGetValue(c.Key, cur) AndAlso cur Is c Then _p2pVoiceCalls.Remove(c.Key)
      End SyncLock
      ' This is logged before the early exits, so every ending is recorded, including ones that
      ' need no teardown.
      P2PVoiceLog("ended key=" & c.Key & " reason=" & reason & " connected=" & wasConnected & " localEnd=" & c.LocalEnd)

      'we already know the call is over (hung up here, or already fell
      'back); nothing more to tear down
      If c.LocalEnd OrElse c.FellBack Then Exit Sub

      '(not yet connected) fall back now
      If Not wasConnected Then
        P2PVoiceFallback(c, reason)
        Exit Sub
      End If

      '(connected) a remote hangup gets a grace period before the call
      'ends; other endings end at once.
      graceMs = If(reason = "remote-hangup", 3000, 0)
      ' The delegate is bound to this call object, so a delayed end still ends this call even if a
      ' newer call takes the key.
      Dim doEnd As New Action(AddressOf c.EndCallWithReason)
      If graceMs = 0 Then
        doEnd.Invoke()
      Else
        Dim t As Threading.Timer = Nothing
        ' Period -1 makes the timer fire once, graceMs after it is created, on a thread-pool
        ' thread.
        SyncLock _p2pVoiceLock
          t = New Threading.Timer(Sub()
                                    SyncLock _p2pVoiceLock
                                      _p2pGraceTimers.Remove(t)
                                    End SyncLock
                                    t.Dispose()
                                    doEnd.Invoke()
                                  End Sub, Nothing, graceMs, -1)
          _p2pGraceTimers.Add(t)
        End SyncLock
      End If
    Catch ex As Exception
      OM.Common.Func.LogData("OnP2PVoiceEnded", ex)
    End Try
  End Sub

  'the direct P2P voice connection failed to connect; decide what to do
  'with the call.
  '  - TeamTalk fallback on and a Windows peer: carry it over TeamTalk.
  '  - TeamTalk fallback off, or a peer that is not Windows: end the
  '    call instead of leaving the bars up.
  Private Shared Sub P2PVoiceFallback(ByVal c As P2PVoiceCall, ByVal reason As String)
    Try
      ' FellBack is set before any teardown. A second failure report, or OnP2PVoiceEnded running
      ' later, then exits early instead of falling back twice.
      If c.FellBack OrElse c.LocalEnd Then Exit Sub
      c.FellBack = True

      SyncLock _p2pVoiceLock
        Dim cur As P2PVoiceCall = Nothing
        If _p2pVoiceCalls.TryGetValue(c.Key, cur) AndAlso cur Is c Then _p2pVoiceCalls.Remove(c.Key)
      End SyncLock
      If c.Voice IsNot Nothing Then c.Voice.Dispose()

      '(only fall back for a call that is still the running shell's call -
      'a call already over builds no shell and no ended state)
      Dim xarg = Modcommon.ICHAT_TABS.GetExtendsArg(c.Key)
      ' Fall back only while the tab's current shell is this call's shell. If the tab has a
      ' different shell, or none, this call is already over and must not touch the tab.
      If c.Shell Is Nothing OrElse xarg Is Nothing OrElse xarg.RDVC IsNot c.Shell Then
        P2PVoiceLog("fallback skipped key=" & c.Key & " (call no longer running)")
        Exit Sub
      End If

      ' A call with an rtc leg counts the same as a non-Windows peer, so such a call never moves
      ' to TeamTalk.
      Dim nonWin = IsVoicePeerNonWindows(c.Key) OrElse Not String.IsNullOrEmpty(c.RtcId)

      '(a call with an rtc leg closes that leg too)
      If Not String.IsNullOrEmpty(c.RtcId) Then SendVoiceCallRtcClose(c)

      '(with fallback off, or a peer that is not Windows) the call cannot
      'move to TeamTalk, so end it cleanly instead of leaving the bars up
      If Not BELREDOR.RDPro.RdProSettings.FallbackToTeamTalk OrElse nonWin Then
        P2PVoiceLog("P2P failed key=" & c.Key & " (" & reason & "), " & If(nonWin, "peer is not Windows - P2P only, no TeamTalk", "TeamTalk fallback is off") & " - ending the call")
        c.Shell.ClearP2PVoice()
        c.Shell.EndVoiceCall()
        Exit Sub
      End If

      'else the call carries on over TeamTalk
      P2PVoiceLog("P2P failed key=" & c.Key & " (" & reason & ") -> TeamTalk voice")

      c.Shell.ClearP2PVoice()
      ' AnswerSent makes sure the stored answer goes out at most once, even if the fallback path
      ' is reached again.
      If c.Answer IsNot Nothing AndAlso Not c.AnswerSent Then
        c.AnswerSent = True
        ExClient.Client().Send(c.Answer)
      End If
      If c.Fallback IsNot Nothing Then c.Fallback.Invoke()
      RefreshVoiceTooltipFor(c.Key)
    Catch ex As Exception
      OM.Common.Func.LogData("P2PVoiceFallback", ex)
    End Try
  End Sub

  Private Shared Sub MarkP2PVoiceChannelLeft(ByVal channel As String)
    If String.IsNullOrEmpty(channel) Then Exit Sub
    SyncLock _p2pVoiceLock
      _p2pRoomLeftChannels(channel) = DateTime.UtcNow
    End SyncLock
  End Sub

  Public Shared Function RecentlyLeftP2PVoiceChannel(ByVal channel As String) As Boolean
    If String.IsNullOrEmpty(channel) Then Return False
    SyncLock _p2pVoiceLock
      Dim at As DateTime
      If _p2pRoomLeftChannels.TryGetValue(channel, at) Then
        ' A channel counts as recently left for 25000 ms. Older entries are removed only when they
        ' are looked up here.
        If (DateTime.UtcNow - at).TotalMilliseconds < P2PRoomLeftCooldownMs Then Return True
        _p2pRoomLeftChannels.Remove(channel)
      End If
    End SyncLock
    Return False
  End Function

  'before a chat room with a p2p room call closes, decide whether the
  'call is over.  an interrupted call, one whose members are still in,
  'or one whose JavaScript host is still open stays rejoinable.
  'returns nothing when this is no p2p room (the caller proceeds as before)
  Private Shared Function P2PRoomRejoinable(ByVal xArg As ExtendsChatArgs) As Boolean?
    Try
      ' Return Nothing for any tab that is neither a group chat nor a chat room.
      If xArg Is Nothing OrElse (Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom) Then Return Nothing

      '(a room call on P2P, or one that fell back onto TeamTalk)
      If xArg.RDVC IsNot Nothing AndAlso xArg.RDVC.IsP2PVoice Then
        '(proceed)
      ElseIf IsP2PRoomOnTeamTalk(xArg.Key, xArg.Vchannel) Then
        '(proceed)
      Else
        Return Nothing
      End If
      Dim rc = GetP2PRoom(xArg.Key)

      'the call was interrupted - keep the room open for a rejoin
      If rc IsNot Nothing AndAlso rc.Interrupted AndAlso String.Equals(rc.Channel, xArg.Vchannel) Then
        P2PVoiceLog("room call ending key=" & xArg.Key & " - interrupted, rejoinable")
        Return True
      End If

      '(the call is still going, members are still in it)
      If rc IsNot Nothing AndAlso Not rc.Ended AndAlso String.Equals(rc.Channel, xArg.Vchannel) AndAlso rc.HasPeer Then
        P2PVoiceLog("room call ending key=" & xArg.Key & " - members still in the call, rejoinable")
        Return True
      End If

      '(the JavaScript host's call is still open)
      If GetRtcGroupOffer(xArg.Key, xArg.Vchannel) IsNot Nothing Then
        P2PVoiceLog("room call ending key=" & xArg.Key & " - JavaScript host's call still open, rejoinable")
        Return True
      End If

      '(the call is over, close the room and drop the invite for this
      'channel)
      P2PVoiceLog("room call ending key=" & xArg.Key & " - ended by us, rejoin cleared")
      SyncLock _p2pVoiceLock
        Dim inv As String = Nothing
        ' Drop the invite only if it is for this tab's channel. An invite that has already moved
        ' to another channel is kept.
        If _p2pRoomInvites.TryGetValue(xArg.Key, inv) AndAlso String.Equals(inv, xArg.Vchannel) Then _p2pRoomInvites.Remove(xArg.Key)
      End SyncLock
      Return False
    Catch ex As Exception
      OM.Common.Func.LogData("P2PRoomRejoinable", ex)
      ' On error, return Nothing so the caller handles the close as it would for a non-p2p room.
      Return Nothing
    End Try
  End Function

  'the room call on this channel runs over TeamTalk
  Private Shared Function IsP2PRoomOnTeamTalk(ByVal key As String, ByVal channel As String) As Boolean
    SyncLock _p2pVoiceLock
      Dim tkey As String = Nothing
      Return Not String.IsNullOrEmpty(key) AndAlso _p2pRoomTeamTalk.TryGetValue(key, tkey) AndAlso String.Equals(tkey, channel)
    End SyncLock
  End Function

  'a group chat or chat room tab, treated as a room for P2P voice call,
  'when P2P voice is turned on at all
  Private Shared Function IsP2PRoomChat(ByVal xArg As ExtendsChatArgs) As Boolean
    ' This is false whenever P2P voice is turned off, even for group chats and chat rooms.
    Return xArg IsNot Nothing AndAlso (xArg.IsGroupChat OrElse xArg.IsChatRoom) AndAlso RdProVoice.Enabled
  End Function

  Private Shared Function GetP2PRoom(ByVal key As String) As P2PRoomCall
    SyncLock _p2pVoiceLock
      Dim c As P2PRoomCall = Nothing
      If Not String.IsNullOrEmpty(key) Then _p2pRooms.TryGetValue(key, c)
      Return c
    End SyncLock
  End Function

  '(any p2p or teamtalk voice/video call still running on the call keys)
  Private Shared Function IsAnyCallRunning() As Boolean
    Try
      ' Both the voice call key and the call request key are checked. An empty key is skipped.
      For Each k In {VOICECALL_KEY, CALLREQUEST_KEY}
        If Not String.IsNullOrEmpty(k) Then
          Dim rc = GetP2PRoom(k)
          If rc IsNot Nothing AndAlso Not rc.Ended Then Return True
          Dim rv = GetP2PVideoRoom(k)
          If rv IsNot Nothing AndAlso Not rv.Ended Then Return True
          If GetP2PVoice(k) IsNot Nothing Then Return True
          If GetP2PVideo(k) IsNot Nothing Then Return True
          Dim xa = Modcommon.ICHAT_TABS.GetExtendsArg(k)
          If xa IsNot Nothing AndAlso xa.RDVC IsNot Nothing AndAlso xa.RDVC.Voicechat Then Return True
          If xa IsNot Nothing AndAlso xa.RDV IsNot Nothing AndAlso xa.RDV.Videochat Then Return True
        End If
      Next
    Catch ex As Exception
      OM.Common.Func.LogData("IsAnyCallRunning", ex)
      ' If the check fails, report a call as running. ClearStaleCallFlags then leaves the flags
      ' untouched.
      Return True 'on doubt let us not do anything
    End Try
    Return False
  End Function

  'voicecall/videocall can stay set when a call's teardown is
  'interrupted; clear them once no call is running
  Private Shared Sub ClearStaleCallFlags()
    Try
      ' Exit early when neither busy flag is set, so the full call check is skipped.
      If Not (Modcommon.VOICECALL OrElse Modcommon.VIDEOCALL) Then Exit Sub
      If IsAnyCallRunning() Then Exit Sub
      OM.Common.Func.LogData("CALL-STATE: cleared stale busy flags (no active call)" & " VOICECALL=" & Modcommon.VOICECALL & " VIDEOCALL=" & Modcommon.VIDEOCALL & " CALLREQUEST=" & Modcommon.CALLREQUEST & " key=" & Modcommon.VOICECALL_KEY)
      ' Only the voice and video flags are cleared. CALLREQUEST is logged but left as it is.
      Modcommon.VOICECALL = False
      Modcommon.VIDEOCALL = False
    Catch ex As Exception
      OM.Common.Func.LogData("ClearStaleCallFlags", ex)
    End Try
  End Sub

  Private Shared Sub HookP2PRoomEvents()
    SyncLock _p2pVoiceLock
      ' The flag is tested and set under the lock, so only the first caller adds the handler.
      ' Later calls never subscribe twice.
      If _p2pRoomHooked Then Exit Sub
      _p2pRoomHooked = True
    End SyncLock
    AddHandler RdProVoiceRoom.RoomEvent, AddressOf OnP2PRoomEvent
  End Sub

  '#######################################################################
  '###### P2P room calls (multi-user)
  '#######################################################################

  Private Shared Function NewP2PRoom(ByVal xArg As ExtendsChatArgs, ByVal channel As String) As P2PRoomCall
    HookP2PRoomEvents()
    Dim old = GetP2PRoom(xArg.Key)
    ' Any room call already stored under this key is hung up before the new one replaces it.
    If old IsNot Nothing Then old.HangUp()
    Dim rc As New P2PRoomCall With {
      .Key = xArg.Key,
      .Channel = channel,
      .RoomJid = xArg.SendKey,
      .IsChatRoom = xArg.IsChatRoom,
      .RoomName = If(String.IsNullOrEmpty(xArg.ChatRoomTitle), xArg.SendKey.User, xArg.ChatRoomTitle)}
    rc.Room = New RdProVoiceRoom(xArg.Key)
    ' This links the voice room back to its call object through Tag.
    rc.Room.Tag = rc
    SyncLock _p2pVoiceLock
      _p2pRooms(xArg.Key) = rc
      ' Starting a room call also records its channel as the invite for this key.
      _p2pRoomInvites(xArg.Key) = channel
    End SyncLock
    Return rc
  End Function

  Private Shared Sub AttachP2PRoomShell(ByVal c As P2PRoomCall, ByVal xArg As ExtendsChatArgs)
    c.Shell = xArg.RDVC
    c.ToName = xArg.Vsender
    c.Shell.PrepareP2PVoice(ExClient.Client().Displayname, xArg.Vsender, c.Channel, True, AddressOf c.HangUp, AddressOf c.SetMuted, AddressOf c.HasPeer)
    ' The work may run later on the UI thread, so Shell is checked again when it actually runs.
    PostP2PVoiceUi(Sub() If c.Shell IsNot Nothing Then c.Shell.StartVoiceDisplay(c.RoomName))
  End Sub

  '(run the work on the main form's thread when it is there)
  Private Shared Sub PostP2PVoiceUi(ByVal work As MethodInvoker)
    Try
      ' BeginInvoke queues the work on the running main window's thread without waiting (the default
      ' instance is a new form on any other thread). With no form handle yet, the work runs at once on the caller's thread.
      Dim main = Application.OpenForms.OfType(Of frmMain)().FirstOrDefault()
      If main IsNot Nothing AndAlso main.IsHandleCreated Then
        main.BeginInvoke(work)
      Else
        work.Invoke()
      End If
    Catch ex As Exception
      OM.Common.Func.LogData("PostP2PVoiceUi", ex)
    End Try
  End Sub

  '(an outgoing room call request on a p2p room chat is marked p2p, and
  'this end sets up the room call as its starter)
  Private Sub MarkP2PRoomInvite(ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message)
    Try
      If Not IsP2PRoomChat(xArg) OrElse String.IsNullOrEmpty(xArg.Vchannel) Then Exit Sub
      msg.SetAttribute("p2p", "1")
      Dim rc = NewP2PRoom(xArg, xArg.Vchannel)
      rc.IsStarter = True
      P2PVoiceLog("room request with P2P key=" & xArg.Key & " channel=" & xArg.Vchannel)
      RingRoomRtcMembers(rc, xArg)
    Catch ex As Exception
      OM.Common.Func.LogData("MarkP2PRoomInvite", ex)
    End Try
  End Sub

  '(remember whether a room request was for a P2P call, and on which
  'channel)
  Public Shared Sub RememberP2PRoomInvite(ByVal key As String, ByVal msg As OM.Packet.protocol.client.Message)
    Try
      SyncLock _p2pVoiceLock
        ' The invite is kept only when p2p is exactly "1" and a K channel is present. Any other
        ' room request clears the earlier invite for this key.
        If msg.HasAttribute("p2p") AndAlso msg.GetAttribute("p2p").Equals("1") AndAlso msg.HasAttribute("K") Then
          _p2pRoomInvites(key) = msg.GetAttribute("K")
        Else
          _p2pRoomInvites.Remove(key)
        End If
      End SyncLock
    Catch ex As Exception
      OM.Common.Func.LogData("RememberP2PRoomInvite", ex)
    End Try
  End Sub

  '(join the room call if we were invited to a room call on this
  'channel, and tell the room we joined)
  Private Function StartP2PRoomVoice(ByVal xArg As ExtendsChatArgs) As Boolean
    Try
      '(a room call joined as an rtc group call)
      If StartRtcGroupJoin(xArg) Then Return True
      '(p2p voice enabled for the chat room to start a room call at all)
      If Not IsP2PRoomChat(xArg) OrElse xArg.RDVC Is Nothing Then Return False

      Dim channel As String = Nothing
      SyncLock _p2pVoiceLock
        _p2pRoomInvites.TryGetValue(xArg.Key, channel)
      End SyncLock
      '(not invited to a room call on this channel)
      If String.IsNullOrEmpty(channel) OrElse Not String.Equals(channel, xArg.Vchannel) Then Return False

      '(the room call moved to TeamTalk, it is joined there)
      If IsP2PRoomOnTeamTalk(xArg.Key, channel) Then
        P2PVoiceLog("room join key=" & xArg.Key & " - this call moved to TeamTalk, joining it there")
        ' Returning False lets the caller join the call through TeamTalk instead.
        Return False
      End If

      Dim c = NewP2PRoom(xArg, channel)
      AttachP2PRoomShell(c, xArg)
      SendP2PRoomBroadcast(c, "join")
      P2PVoiceLog("room join key=" & xArg.Key & " channel=" & channel)

      'a join that no one answers in time times out
      c.JoinTimer = New Threading.Timer(Sub() P2PRoomJoinTimeout(c), Nothing, P2PRoomJoinAnswerMs, Threading.Timeout.Infinite)
      Return True
    Catch ex As Exception
      OM.Common.Func.LogData("StartP2PRoomVoice", ex)
      Return False
    End Try
  End Function

  '(attach the call shell to a running room call on this channel)
  Public Function AttachP2PRoomVoice(ByVal xArg As ExtendsChatArgs) As Boolean
    Try
      If xArg Is Nothing OrElse xArg.RDVC Is Nothing Then Return False
      Dim c = GetP2PRoom(xArg.Key)
      ' Attach only to a call that has not ended and is on the tab's current channel.
      If c Is Nothing OrElse c.Ended OrElse Not String.Equals(c.Channel, xArg.Vchannel) Then Return False
      AttachP2PRoomShell(c, xArg)
      P2PVoiceLog("room starter connected key=" & xArg.Key & " peers=" & c.Peers.Count)
      Return True
    Catch ex As Exception
      OM.Common.Func.LogData("AttachP2PRoomVoice", ex)
      Return False
    End Try
  End Function

  '(we are actually in this room call, and it is still running)
  Private Shared Function InP2PRoomCall(ByVal c As P2PRoomCall) As Boolean
    If c Is Nothing OrElse c.Ended Then Return False
    ' Either a running voice call or a pending call request on this room's key counts as being in
    ' the call.
    Return (VOICECALL AndAlso String.Equals(VOICECALL_KEY, c.Key)) OrElse (CALLREQUEST AndAlso String.Equals(CALLREQUEST_KEY, c.Key))
  End Function

  '(send a room-call control message to the room, everyone hears it)
  Private Shared Sub SendP2PRoomBroadcast(ByVal c As P2PRoomCall, ByVal kind As String)
    Try
      ' Type 2 addressed to the room jid, so every member receives it.
      Dim msg As New OM.Packet.protocol.client.Message With {.Type = 2, .[To] = c.RoomJid}
      msg.SetAttribute("cmd", 56)
      msg.SetAttribute("p2pv", kind)
      msg.SetAttribute("K", c.Channel)
      If c.IsChatRoom Then msg.SetAttribute("chatroom", "1")
      ExClient.Client().Send(msg)
    Catch ex As Exception
      OM.Common.Func.LogData("SendP2PRoomBroadcast", ex)
    End Try
  End Sub

  '(send a room-call message to one member)
  Private Shared Sub SendP2PRoomDirect(ByVal c As P2PRoomCall, ByVal toName As String, ByVal kind As String, ByVal pin As String, ByVal cand As String)
    Try
      Dim u As LUser = UserCollection.GetUserByName(toName)
      If u Is Nothing Then
        ' An unknown member gets nothing, and the skip is only logged.
        P2PVoiceLog("room " & kind & " skipped - unknown member " & toName)
        Exit Sub
      End If
      ' Type 4 addressed to one member's JKey. Because the message does not go to the room, the
      ' room key travels in gkey.
      Dim msg As New OM.Packet.protocol.client.Message With {.Type = 4, .[To] = u.JKey}
      msg.SetAttribute("mt", 2)
      msg.SetAttribute("cmd", 56)
      msg.SetAttribute("gkey", c.Key)
      msg.SetAttribute("p2pv", kind)
      msg.SetAttribute("K", c.Channel)
      ' ppin and pcand are added only when they have a value.
      If Not String.IsNullOrEmpty(pin) Then msg.SetAttribute("ppin", pin)
      If Not String.IsNullOrEmpty(cand) Then msg.SetAttribute("pcand", cand)
      If c.IsChatRoom Then msg.SetAttribute("chatroom", "1")
      ExClient.Client().Send(msg)
    Catch ex As Exception
      OM.Common.Func.LogData("SendP2PRoomDirect", ex)
    End Try
  End Sub

  '#######################################################################
  '###### P2P voice/video client, incoming
  '#######################################################################

  'a p2p room voice message for us (or our room), handled on the ui
  'thread
  Public Shared Sub HandleP2PRoomVoice(ByVal msg As OM.Packet.protocol.client.Message)
    RunP2PVoiceOnUi(Sub() HandleP2PRoomVoiceOnUi(msg))
  End Sub

End Class
