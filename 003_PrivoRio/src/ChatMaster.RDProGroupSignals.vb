Imports OM
Imports OM.Packet
Imports OM.Packet.protocol
Imports BELREDOR.RDPro

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "RDPro group session library"


    ' Sender-side state for RDPro group sessions (the multi-viewer flow).


    ''' <summary>
    ''' Dispatches an incoming rd-group signal (tag g= set). rd-group signals
    ''' are the single-room multi-viewer flow, built from simple rd-room
    ''' signals addressed to the group node:
    '''   P       = host offer (ip, pin, port, [B], [cand]) -> join the room
    '''   A=1     = viewer ack -> someone is now viewing the stream
    '''   F=1     = fallback request on a viewer of this room -> start same-room fallback
    '''   A=0/C=1 = viewer left / explicit stop
    '''   R=1     = viewer re-request -> resend the offer
    ''' </summary>
    Private Sub HandleRDProGroupSignal(xArg As ExtendsChatArgs, msg As client.Message, sendername As String)
        Try
            Dim group As String = msg.GetAttribute("g")
            If String.IsNullOrEmpty(group) Then Return
            Dim senderBare As String = msg.From.Bare
            ' True only for a sender in the member list of the room we host ourselves. A=1 and F=1
            ' from anyone else are ignored, R from anyone else is answered with A=0, and C / A=0
            ' from a non-member is treated as that host stopping.
            Dim isMember As Boolean = _rdProGroupHostRoom = group AndAlso _rdProGroupMembers.ContainsKey(senderBare)

            If msg.HasAttribute("P") Then
                HandleRDProGroupOffer(xArg, msg, sendername, group)

            ElseIf msg.HasAttribute("A") AndAlso msg.GetAttribute("A").Equals("1") Then
                If isMember Then HandleRDProGroupMemberAnswer(xArg, msg, sendername, group)

            ElseIf msg.HasAttribute("F") AndAlso msg.GetAttribute("F").Equals("1") Then
                If isMember Then StartRDProGroupViewerFallback(xArg, group, sendername)

            ElseIf msg.HasAttribute("C") OrElse (msg.HasAttribute("A") AndAlso msg.GetAttribute("A").Equals("0")) Then
                If isMember Then
                    ' A viewer of our hosted room left; decide whether the room keeps running.
                    MarkRDProMemberLeft(senderBare, sendername)
                Else
                    ' Host of a room we viewed stopped sharing (C=1) -> forget that
                    ' host. We can only rejoin if we were actually viewing this
                    ' room, or the view request was still pending.
                    Dim wasViewing As Boolean = String.Equals(DictValue(_rdProGroupViewHost, group), senderBare, StringComparison.OrdinalIgnoreCase) _
                                          OrElse String.Equals(DictValue(_rdProGroupRejoinHost, group), senderBare, StringComparison.OrdinalIgnoreCase) _
                                          OrElse String.Equals(DictValue(_rdProGroupRequestHost, group), senderBare, StringComparison.OrdinalIgnoreCase)
                    ' Read before ForgetRDProGroupHost runs, so it reflects whether this host was
                    ' the one on screen before it is forgotten.
                    Dim activeViewer As Boolean = String.Equals(DictValue(_rdProGroupViewHost, group), senderBare, StringComparison.OrdinalIgnoreCase)
                    ForgetRDProGroupHost(group, senderBare)
                    ' Stop OUR viewer of this room only if it is actually showing the
                    ' host that just stopped (or a pending view request was still
                    ' outstanding). A viewer of a DIFFERENT host of the same room is
                    ' unaffected - it must keep playing.
                    If wasViewing OrElse Not RdProSessions.IsViewing(group) Then
                        _rdProGroupJoining.Remove(group)
                        ' A viewer is stopped only if it shows the host that stopped, never one
                        ' showing a different host.
                        If activeViewer AndAlso RdProSessions.IsViewing(group) Then
                            RdProSessions.StopDirection(group, RdProRole.Viewer)
                        End If
                        ' Called only to discard a pending request; its result is not needed here.
                        RdProSessions.TakeViewRequestPending(group)
                        ResetRDProUiToDefault(xArg, "host stopped sharing; not rejoinable")
                        Common.Func.LogData("RDPRO-REJOIN CLEAR session=" & RdProGroupSessionKey(group, senderBare) & " (" & sendername & " stopped)")
                    Else
                        Common.Func.LogData("RDPro group: " & sendername & " stopped sharing in " & group & "; our viewer of " & DictValue(_rdProGroupViewHost, group) & " is unaffected")
                    End If
                    ShowRDProStatus(String.Format("{0} {1}", sendername, Modcommon.ChangeLanguageForText("stopped sharing.")))
                End If

            ElseIf msg.HasAttribute("R") Then
                ' Re-request: if we are hosting this room and the sender is one of its members,
                ' resend the offer.
                If isMember AndAlso _rdProGroupHostInfo IsNot Nothing Then
                    Dim member As RdProGroupMember = Nothing
                    ' The member's stored target is updated to the resource that re-requested, so
                    ' a later C=1 reaches it.
                    If _rdProGroupMembers.TryGetValue(senderBare, member) Then member.ToJid = msg.From
                    SendRDProGroupOffer(msg.From, group, _rdProGroupHostName, _rdProGroupHostInfo, _rdProGroupHostControl)
                Else
                    ' A=0 tells the requester there is no offer for it: we no longer host this
                    ' room, or it is not one of the room's members.
                    SendRDProGroupSimple(msg.From, group, "A", "0")
                End If
            End If
        Catch ex As Exception
            Common.Func.LogData("HandleRDProGroupSignal", ex)
        End Try
    End Sub

    Private Sub HandleRDProGroupOffer(xArg As ExtendsChatArgs, msg As client.Message, sendername As String, group As String)
        Try
            Dim ip As String = FirstRDProAddress(msg.GetAttribute("ip"))
            Dim pin As String = msg.GetAttribute("pin")
            Dim port As Integer = 0
            Integer.TryParse(msg.GetAttribute("port"), port)
            ' A port that fails to parse stays 0 and rejects the offer like a missing ip or pin;
            ' nothing is stored in that case.
            If String.IsNullOrEmpty(ip) OrElse String.IsNullOrEmpty(pin) OrElse port <= 0 Then
                ShowRDProError(Modcommon.ChangeLanguageForText("Remote Desktop: incomplete connection details."))
                Return
            End If
            Dim control As Boolean = msg.HasAttribute("B") AndAlso msg.GetAttribute("B").Equals("1")
            Dim cand As String = If(msg.HasAttribute("cand"), msg.GetAttribute("cand"), String.Empty)
            ' Without gn the local chat's group name is used as the room name.
            Dim roomName As String = If(msg.HasAttribute("gn"), msg.GetAttribute("gn"), GetRDProGroupName(xArg))

            Dim offer As New RdProGroupOffer()
            offer.HostBare = msg.From.Bare
            offer.HostTarget = msg.From
            offer.HostName = sendername
            offer.GroupName = roomName
            offer.Ip = ip
            offer.Port = port
            offer.Pin = pin
            offer.Candidates = cand
            offer.Control = control

            Common.Func.LogData("RDPRO-GROUP OFFER peer=" & sendername & " (" & offer.HostBare & ") room=" & group & " received session=" & RdProGroupSessionKey(group, offer.HostBare))
            ' Store per (room, host) so several hosts of the same room can be
            ' viewed in parallel; keep the newest as the room's "current" host.
            _rdProGroupHostOffers(RdProGroupSessionKey(group, offer.HostBare)) = offer
            _rdProGroupLastOfferHost(group) = offer.HostBare
            ' A pending view request takes priority over the auto-popup.

            Dim requestedHost As String = DictValue(_rdProGroupRequestHost, group)
            ' A request aimed at one host is answered only by that host's offer; offers from other
            ' hosts take the normal alert path below.
            If String.IsNullOrEmpty(requestedHost) OrElse String.Equals(requestedHost, offer.HostBare, StringComparison.OrdinalIgnoreCase) Then
                ' True means this offer answers our own request, so the viewer starts at once with
                ' no alert.
                If RdProSessions.TakeViewRequestPending(group) Then
                    _rdProGroupRequestHost.Remove(group)
                    Common.Func.LogData("RDPRO-REJOIN RECEIVE room=" & group & " host=" & sendername & " (" & offer.HostBare & ") session=" & RdProGroupSessionKey(group, offer.HostBare) & " -> offer returned, connecting")
                    StartRDProGroupViewer(xArg, group, offer, "rejoin/join reply")
                    Return
                End If
            End If
            ' As the VIEWER we may be shown at most ONE sharer at any
            ' time. Starting a viewer while one is active - or while we are
            ' busy joining a stream - is refused, but the offer is kept so the
            ' host list can offer it later.
            If RdProSessions.HasActiveViewer OrElse RdProSessions.IsViewing(group) OrElse _rdProGroupJoining.Count > 0 Then
                Common.Func.LogData("RDPRO-GROUP OFFER peer=" & sendername & " (" & offer.HostBare & ") room=" & group & " NOT prompted: viewerActive=" & RdProSessions.HasActiveViewer & " viewingRoom=" & RdProSessions.IsViewing(group) & " joining=" & _rdProGroupJoining.Count & " - kept for the popup's View")
                Return
            End If
            ' De-duplicate re-offers while an alert for this chat is already pending.
            Dim existingRdProOffer As RdProGroupOffer = Nothing
            ' Only one alert per chat: a second offer, even from another host, neither rings again
            ' nor replaces the alert's host.
            If _rdProPendingGroupViewOffers.TryGetValue(xArg.Key, existingRdProOffer) Then
                ' Refresh the stored offer when it comes from the same host
                ' (it carries the most current connection details), but DON'T
                ' auto-start or re-ring.
                If existingRdProOffer IsNot Nothing AndAlso String.Equals(existingRdProOffer.HostBare, offer.HostBare, StringComparison.OrdinalIgnoreCase) Then _
                    _rdProPendingGroupViewOffers(xArg.Key) = offer
                Common.Func.LogData("RDPro group: duplicate offer ignored (alert already ringing for " & If(existingRdProOffer Is Nothing, "?", existingRdProOffer.HostName) & ") - offer from " & sendername & " for " & group)
                Return
            End If
            Common.Func.LogData("RDPro group: RD request received (RDPro offer) from " & sendername & " for " & group)
            _rdProPendingGroupViewOffers(xArg.Key) = offer
            ShowRDProShareRequest(xArg, sendername)
        Catch ex As Exception
            Common.Func.LogData("HandleRDProGroupOffer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Viewer side: joins a hosted room identified by a simple rd-room offer.
    ''' </summary>
    Private Sub StartRDProGroupViewer(xArg As ExtendsChatArgs, group As String, offer As RdProGroupOffer, Optional via As String = "accept")
        Try
            Dim session As String = RdProGroupSessionKey(group, offer.HostBare)
            ' Guard FIRST against starting a second inbound viewer while one is
            ' active (multiple simultaneous viewer streams, same host or not).
            If RdProSessions.HasActiveViewer OrElse RdProSessions.IsViewing(group) OrElse _rdProGroupJoining.Count > 0 Then
                Common.Func.LogData("RDPRO-VIEWER REJECT duplicate peer=" & offer.HostName & " (" & offer.HostBare & ") session=" & session & " dir=" & offer.HostName & "->me via=" & via & " - a viewer is already open/starting for " & DictValue(_rdProGroupViewHost, group))
                Return
            End If
            ' From here on we are genuinely starting a NEW inbound stream, so
            ' record it in the viewer map and attempt the join.
            _rdProGroupJoining.Add(group)
            _rdProGroupViewHost(group) = offer.HostBare
            ' We are viewing this host again, so the rejoin target is dropped.
            _rdProGroupRejoinHost.Remove(group)
            Common.Func.LogData("RDPRO-VIEWER START peer=" & offer.HostName & " (" & offer.HostBare & ") session=" & session & " dir=" & offer.HostName & "->me via=" & via)
            HookRDProEvents()
            ChangeRDProImage(xArg, "R")

            Dim viewOnly As Boolean = Not offer.Control
            Dim viewerCandidates As String = offer.Candidates
            ' Recorded before the substitution below, so it reflects what the peer actually sent.
            SetRDProPeerSentNoCandidates(group, String.IsNullOrEmpty(viewerCandidates))
            ' No candidates given -> fall back to the stated address.
            If String.IsNullOrEmpty(viewerCandidates) Then viewerCandidates = FormatRDProEndpoint(offer.Ip, offer.Port)

            ' Plain locals are what the background lambdas capture.
            Dim offerIp As String = offer.Ip
            Dim offerPort As Integer = offer.Port
            Dim offerPin As String = offer.Pin
            Dim offerHostName As String = offer.HostName
            Dim offerGroup As String = group
            RunRDProInBackground("viewer.connect (group)",
                Sub()
                    RdProSessions.StartViewer(offerGroup, offerIp, offerPort, offerPin, viewOnly, viewerCandidates, isGroup:=True, windowTitle:=offerHostName)
                End Sub,
                Sub()
                    ' The viewer is watching the room's stream now.
                    BeginInvoke(New MethodInvoker(Sub()
                                                       ' The pending request and joining mark are cleared
                                                       ' only after a successful attach.
                                                       RdProSessions.TakeViewRequestPending(offerGroup)
                                                       _rdProGroupJoining.Remove(offerGroup)
                                                       ShowRDProViewerWindow(offerGroup, offerHostName)
                                                       ChangeRDProImage(xArg, "RV")
                                                       ShowRDProStatus(String.Format("{0} {1}", Modcommon.ChangeLanguageForText("Remote Desktop"), Modcommon.ChangeLanguageForText("is established successfully.")))
                                                   End Sub))
                End Sub,
                Nothing)
        Catch ex As Exception
            ' Undoes the marks set above so a later offer is not refused by the guard; this covers
            ' only exceptions thrown in this method, not in the background work.
            _rdProGroupJoining.Remove(group)
            _rdProGroupViewHost.Remove(group)
            Common.Func.LogData("StartRDProGroupViewer", ex)
            ShowRDProError(ex.Message)
        End Try
    End Sub


    ''' <summary>Host side: a viewer accepted the offer (A=1). Records it as a
    ''' viewer and starts the direct host->viewer route.</summary>
    Private Sub HandleRDProGroupMemberAnswer(xArg As ExtendsChatArgs, msg As client.Message, sendername As String, group As String)
        Try
            ' Record the viewer by the sender's account (bare), not the full resource.
            Dim senderBare As String = msg.From.Bare
            Dim member As RdProGroupMember = Nothing
            ' An A=1 from an account not in the member list changes nothing; it is only logged.
            If _rdProGroupMembers.TryGetValue(senderBare, member) Then
                member.ToJid = msg.From
                member.Joined = True
                member.JoinedAt = Date.UtcNow
            End If
            Common.Func.LogData("RDPRO-GROUP VIEWER ADD peer=" & sendername & " (" & senderBare & ") room=" & group & If(member Is Nothing, " [not in member list]", ""))
            Common.Func.LogData("RDPRO-GROUP VIEWERS count=" & CountRDProGroupViewers() & " [" & DescribeRDProGroupViewers() & "]")
            ' Ringing stops only if no voice/video request is still ringing in this chat, so that
            ' ring continues.
            If Not IsVoiceVideoRequestRinging(xArg) Then StopRinging()

            ' Punch the viewer's direct host->viewer route.
            Dim viewerCand As String = If(msg.HasAttribute("cand"), msg.GetAttribute("cand"), String.Empty)
            Dim groupName As String = group
            ' Runs off the UI thread; IsBackground keeps it from holding the process open at exit.
            Dim punchThread As New Threading.Thread(
                Sub()
                    StartRDProGroupHostViewer(groupName, viewerCand)
                End Sub)
            punchThread.IsBackground = True
            punchThread.Name = "rdpro-group-punch"
            punchThread.Start()
            ShowRDProStatus(String.Format("{0} {1}", sendername, Modcommon.ChangeLanguageForText("joined.")))
        Catch ex As Exception
            Common.Func.LogData("HandleRDProGroupMemberAnswer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counts only members that acknowledged with A=1; offered but silent members are excluded.
    ''' </summary>
    Private Function CountRDProGroupViewers() As Integer
        Dim count As Integer = 0
        For Each m As RdProGroupMember In _rdProGroupMembers.Values
            If m.Joined Then count += 1
        Next
        Return count
    End Function

    Private Function DescribeRDProGroupViewers() As String
        Dim parts As New List(Of String)()
        For Each kv As KeyValuePair(Of String, RdProGroupMember) In _rdProGroupMembers
            parts.Add(kv.Value.Name & "=" & If(kv.Value.Joined, "viewing", "not viewing"))
        Next
        Return String.Join(", ", parts.ToArray())
    End Function


    ''' <summary>
    ''' Host side: one of our own viewers left (hangup = A=0, or explicit
    ''' stop = C=1). Viewers are identified by the sender's account (bare),
    ''' not the full resource.
    ''' </summary>
    Private Sub MarkRDProMemberLeft(senderBare As String, sendername As String)
        Try
            Dim member As RdProGroupMember = Nothing
            ' A leave from a member not currently joined, such as a second leave, is ignored.
            If _rdProGroupMembers.TryGetValue(senderBare, member) AndAlso member.Joined Then
                member.Joined = False
                Common.Func.LogData("RDPRO-REJOIN: member left (C=1) " & sendername & " room=" & _rdProGroupHostRoom)
                ShowRDProStatus(String.Format("{0} {1}", sendername, Modcommon.ChangeLanguageForText("left the screen share.")))
                Dim anyJoined As Boolean = False
                For Each m As RdProGroupMember In _rdProGroupMembers.Values
                    If m.Joined Then
                        anyJoined = True
                        Exit For
                    End If
                Next
                Dim remaining As Integer = CountRDProGroupViewers()
                Common.Func.LogData("RDPRO-GROUP VIEWER REMOVE peer=" & sendername & " (" & senderBare & ") room=" & _rdProGroupHostRoom)
                Common.Func.LogData("RDPRO-GROUP VIEWERS count=" & remaining & " [" & DescribeRDProGroupViewers() & "]")
                ' The last viewer leaving ends the room at once, with no idle grace period.
                If Not anyJoined Then
                    ' No viewers left at all -> the room sender ends.
                    Dim xArg As ExtendsChatArgs = GetRDProArg(_rdProGroupHostRoom)
                    ' With no chat args for the room, nothing is stopped here.
                    If xArg IsNot Nothing Then
                        Common.Func.LogData("RDPRO-GROUP STOP reason=no_viewers room=" & _rdProGroupHostRoom & " (last viewer " & sendername & " left)")
                        StopRDProGroup(xArg, True)
                    End If
                End If
            End If
        Catch ex As Exception
            Common.Func.LogData("MarkRDProMemberLeft", ex)
        End Try
    End Sub


    ''' <summary>Stops either side of an RDPro group session.
    ''' Host: C=1 targeted at every individual viewer, full host teardown.
    ''' Viewer: leave the host only and keep the room session alive, so we can
    ''' offer a rejoin button.</summary>
    Public Sub StopRDProGroup(xArg As ExtendsChatArgs, asHost As Boolean)
        Try
            If xArg Is Nothing Then Return
            Dim group As String = xArg.Key
            ClearRDProFallbackPending(group)
            DisarmRDProFallbackTimer()
            ' Remove the remote-desktop cursor image that was shown in the chat.
            HideRDProCursorImage()
            ' This side is done with its room; stop whatever of it we run.
            RdProSessions.StopDirection(group, If(asHost, RdProRole.Host, RdProRole.Viewer))
            ' Cleared for both sides, so a half-finished join cannot block a later viewer.
            _rdProGroupJoining.Remove(group)
            If asHost Then DisarmRDProGroupIdle()
            If asHost Then HideRDProHostPopup(group)

            Dim rejoinable As Boolean = False
            If asHost Then
                ' C=1 goes to every member, including ones that never joined, and is sent before
                ' the list is cleared because that loses the targets.
                For Each member As RdProGroupMember In _rdProGroupMembers.Values
                    SendRDProGroupSimple(member.ToJid, group, "C", "1")
                Next
                _rdProGroupMembers.Clear()
                ' With the host room empty, later signals for it fail the member check and an R is
                ' answered with A=0.
                _rdProGroupHostRoom = String.Empty
                _rdProGroupHostInfo = Nothing
                _rdProGroupHadViewer = False
            Else
                ' Viewer: tear down the connection to administrator
                Dim adminBare As String = DictValue(_rdProGroupViewHost, group)
                ' The host to leave is the one we view, then the one we requested; only when
                ' neither is known is the room's newest offer used.
                If String.IsNullOrEmpty(adminBare) Then adminBare = DictValue(_rdProGroupRequestHost, group)
                Dim offer As RdProGroupOffer = GetRDProGroupOffer(group, adminBare)
                ' If a host bare is known but its offer is missing, offer stays Nothing and the
                ' room is not rejoinable.
                If offer Is Nothing AndAlso String.IsNullOrEmpty(adminBare) Then offer = GetRDProGroupCurrentOffer(group)
                _rdProGroupViewHost.Remove(group)
                _rdProGroupRequestHost.Remove(group)
                ' C=1 on the room is addressed to the administrator of this viewing context only.
                If offer IsNot Nothing Then
                    SendRDProGroupSimple(offer.HostTarget, group, "C", "1")
                    ' Remembered so the RE button rejoins the same host.
                    _rdProGroupRejoinHost(group) = offer.HostBare
                    rejoinable = True
                Else
                    _rdProGroupRejoinHost.Remove(group)
                End If
            End If

            If rejoinable Then
                ' Host still present, we can rejoin -> RE button
                ChangeRDProImage(xArg, "RE")
                Common.Func.LogData("RDPRO-REJOIN STATE room=" & group & " rejoinable=True host=" & DictValue(_rdProGroupRejoinHost, group) & " session=" & RdProGroupSessionKey(group, DictValue(_rdProGroupRejoinHost, group)) & " (host still sharing)")
            Else
                ResetRDProUiToDefault(xArg, If(asHost, "host explicitly stopped sharing", "left share; not rejoinable"))
            End If
        Catch ex As Exception
            Common.Func.LogData("StopRDProGroup", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called by the library whenever the number of connected viewers of a
    ''' room changes (on every viewer join/leave).
    ''' </summary>
    Private Sub OnRDProGroupViewersChanged(roomKey As String, viewerCount As Integer)
        Try
            ' Rooms with no chat args are ignored.
            If GetRDProArg(roomKey) Is Nothing Then Return
            RunRDProOnUi(New MethodInvoker(Sub()
                                                ' Updated on the UI thread together with the rest of
                                                ' the group state.
                                                _rdProGroupHadViewer = (viewerCount > 0)
                                                Common.Func.LogData("RDPRO-REJOIN VIEWERS room=" & roomKey & " viewers=" & viewerCount)
                                                ' The library (viewer side) left while we were showing the stream:
                                                ' the host stopped sharing. Drop the whole session (offer/view/joining
                                                ' state) before resetting the UI so every condition is removed - otherwise
                                                ' the RE button keeps offering a connection that no longer exists.
                                                If viewerCount = 0 AndAlso (RdProSessions.IsViewing(roomKey) OrElse _rdProGroupJoining.Contains(roomKey) OrElse _rdProGroupViewHost.ContainsKey(roomKey) OrElse _rdProGroupRejoinHost.ContainsKey(roomKey)) Then
                                                    ClearRDProGroupSession(roomKey, "library stream-end -> host stopped sharing")
                                                    Return
                                                End If
                                                ' A count change to no viewer restarts the two-minute
                                                ' timer from zero; a connected viewer disarms it.
                                                If viewerCount = 0 Then ArmRDProGroupIdle(roomKey) Else DisarmRDProGroupIdle()
                                            End Sub))
        Catch ex As Exception
            Common.Func.LogData("OnRDProGroupViewersChanged", ex)
        End Try
    End Sub

    ''' <summary>Starts (or restarts) the room idle timer. While no viewer is
    ''' connected a host keeps its room for two minutes so a returning viewer
    ''' can rejoin.</summary>
    Private Sub ArmRDProGroupIdle(roomKey As String)
        ' The old timer is disposed first, so at most one idle timer exists.
        DisarmRDProGroupIdle()
        _rdProGroupIdleTimer = New Windows.Forms.Timer()
        ' 120000 ms = 2 minutes.
        _rdProGroupIdleTimer.Interval = 120000
        AddHandler _rdProGroupIdleTimer.Tick,
            Sub(s As Object, ev As EventArgs)
                ' Disarmed on the first tick, so the timer fires once.
                DisarmRDProGroupIdle()
                Dim xIdle As ExtendsChatArgs = GetRDProArg(roomKey)
                If xIdle Is Nothing Then Return
                Common.Func.LogData("RDPRO-REJOIN CLEAR room=" & roomKey & " reason=2m no viewer")
                StopRDProGroup(xIdle, True)
            End Sub
        _rdProGroupIdleTimer.Start()
    End Sub

    Private Sub DisarmRDProGroupIdle()
        Try
            If _rdProGroupIdleTimer IsNot Nothing Then
                _rdProGroupIdleTimer.Stop()
                _rdProGroupIdleTimer.Dispose()
                _rdProGroupIdleTimer = Nothing
            End If
        Catch : End Try
    End Sub

#End Region


    ''' <summary>
    ''' Cancel the emoVideo
    ''' </summary>
    Public Sub CancelVideoChatcmd()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            VideoCloseInChat(xArg)
            Dim msg As New client.Message()
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then 'Chatroom and GroupChat
                ' Without a video window or request panel, a plain C=1 cancel is sent to the
                ' group.
                If xArg.RDV Is Nothing AndAlso xArg.reqPanel = False Then 'Not open ? send a close control message and leave

                    msg.Type = client.MessageType.groupchat
                    msg.[To] = _sendKey
                    msg.SetAttribute("gkey", _sendKey.Bare)
                    ' cmd 55 is carried by every video cancel message in this method.
                    msg.SetAttribute("cmd", 55)
                    msg.SetAttribute("C", "1")
                    If xArg.IsChatRoom Then msg.SetAttribute("chatroom", "1")
                    ExClient.Client.Send(msg)
                Else
                    Dim Sendbyme As Boolean = False
                    Dim IsUserLeaved As Boolean = False
                    ' The channel check runs only for tags "R" and "G"; any other tag sends
                    ' nothing in this branch.
                    If xArg.VideoChatTag.Equals("R") OrElse xArg.VideoChatTag.Equals("G") Then
                        If xArg.Vsender.Equals(ExClient.Client.Displayname) Then Sendbyme = True

                        If xArg.RDV IsNot Nothing Then
                            Dim chk As Boolean = xArg.RDV.CheckUsersInChannel(Sendbyme)
                            If chk = False Then IsUserLeaved = True
                        End If
                    End If
                    ' The N=1 leave notice is sent only when CheckUsersInChannel returned False.
                    If IsUserLeaved Then
                        ' A channel name containing "conference" is sent as groupchat, anything
                        ' else as a normal message.
                        If xArg.Vchannel.Contains("conference") Then
                            msg.Type = client.MessageType.groupchat
                            If xArg.IsChatRoom Then msg.SetAttribute("chatroom", "1")
                        Else
                            msg.Type = client.MessageType.normal
                        End If
                        msg.[To] = xArg.SendKey
                        msg.SetAttribute("cmd", 55)
                        msg.SetAttribute("sname", ExClient.Client.Displayname)
                        msg.SetAttribute("N", "1")
                        msg.SetAttribute("G", "1")
                        ExClient.Client.Send(msg)
                    End If
                End If

            Else 'One to one chat
                ' One-to-one chats always get a direct C=1 cancel.
                msg.Type = client.MessageType.normal
                msg.[To] = xArg.SendKey
                msg.SetAttribute("mt", ChatMessageType.Video)
                msg.SetAttribute("cmd", 55)
                msg.SetAttribute("C", "1")
                ExClient.Client.Send(msg)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Cancel the emoVoice
    ''' </summary>
    ''' <param name="xArg"></param>
    Public Sub CancelVoiceChatcmd(xArg As ExtendsChatArgs)
        Try
            If xArg IsNot Nothing AndAlso (xArg.IsGroupChat OrElse xArg.IsChatRoom) Then
                ' While a group RTC offer exists for this chat and channel, no voice cancel is
                ' sent at all.
                If GetRtcGroupOffer(xArg.Key, xArg.Vchannel) IsNot Nothing Then Return
            End If
            Dim msg As New client.Message()

            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then 'Chatroom and GroupChat
                If xArg.RDVC Is Nothing AndAlso xArg.reqPanel = False Then 'Not open ? send a close control message and leave

                    msg.Type = client.MessageType.groupchat
                    msg.[To] = xArg.SendKey
                    msg.SetAttribute("gkey", xArg.SendKey.Bare)
                    ' cmd 56 is carried by every voice cancel message in this method.
                    msg.SetAttribute("cmd", 56)
                    msg.SetAttribute("C", "1")
                    If xArg.IsChatRoom = True Then
                        msg.SetAttribute("chatroom", "1")
                    Else
                        ' A group chat is flagged with G=1 and a chatroom with chatroom=1, never
                        ' both.
                        msg.SetAttribute("G", "1")
                    End If
                    ExClient.Client.Send(msg)
                Else
                    Dim Sendbyme As Boolean = False
                    Dim IsUserLeaved As Boolean = False
                    If xArg.VoiceChatTag.Equals("R") OrElse xArg.VoiceChatTag.Equals("G") Then
                        If xArg.Vsender.Equals(ExClient.Client.Displayname) Then Sendbyme = True

                        If xArg.RDVC IsNot Nothing Then
                            Dim chk As Boolean = xArg.RDVC.CheckUsersInChannel(Sendbyme)
                            If chk = False Then IsUserLeaved = True
                        End If
                    End If
                    If IsUserLeaved Then
                        If xArg.Vchannel.Contains("conference") Then
                            msg.Type = client.MessageType.groupchat
                            If xArg.IsChatRoom Then msg.SetAttribute("chatroom", "1")
                        Else
                            msg.Type = client.MessageType.normal
                        End If
                        msg.[To] = xArg.SendKey
                        msg.SetAttribute("cmd", 56)
                        msg.SetAttribute("sname", ExClient.Client.Displayname)
                        msg.SetAttribute("G", "1")
                        msg.SetAttribute("N", "1")
                        ExClient.Client.Send(msg)
                    End If
                End If
            Else 'One to one chat

                msg.Type = client.MessageType.normal
                msg.[To] = xArg.SendKey
                msg.SetAttribute("mt", ChatMessageType.Video)
                msg.SetAttribute("cmd", 56)
                msg.SetAttribute("C", "1")
                ExClient.Client.Send(msg)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cancel the Remote Desktop
    ''' </summary>
    ''' <param name="xArg"></param>
    Public Sub CancelRemoteDesktopcmd(xArg As ExtendsChatArgs)
        Try
            Dim msg As New client.Message()

            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then 'Chatroom and GroupChat
                If xArg.RD Is Nothing AndAlso xArg.reqPanel = False Then 'Not open ? send a close control message and leave

                    msg.Type = client.MessageType.groupchat
                    msg.[To] = xArg.SendKey
                    msg.SetAttribute("gkey", xArg.SendKey.Bare)
                    ' cmd 54 is carried by every remote-desktop cancel message in this method.
                    msg.SetAttribute("cmd", 54)
                    msg.SetAttribute("C", "1")
                    If xArg.IsChatRoom Then
                        msg.SetAttribute("chatroom", "1")
                    Else
                        msg.SetAttribute("G", "1")
                    End If
                    ExClient.Client.Send(msg)
                Else
                    Dim Sendbyme As Boolean = False
                    Dim IsUserLeaved As Boolean = False
                    ' Support two-way RD in group/room: whichever side is
                    ' still running (local participant or remote admin) should notice
                    ' when one side closes, mirroring voice/video join/leave state.
                    Dim rdSenderName As String = If(String.IsNullOrEmpty(xArg.Dsender), xArg.Vsender, xArg.Dsender)
                    Dim rdChannel As String = If(String.IsNullOrEmpty(xArg.Dchannel), xArg.Vchannel, xArg.Dchannel)
                    If xArg.remotedesktopTag.Equals("R") OrElse xArg.remotedesktopTag.Equals("G") Then
                        If rdSenderName.Equals(ExClient.Client.Displayname) Then Sendbyme = True

                        If xArg.RD IsNot Nothing Then
                            Dim chk As Boolean = xArg.RD.CheckUsersInChannel(Sendbyme)
                            If chk = False Then IsUserLeaved = True
                        End If
                    End If
                    If IsUserLeaved Then
                        If rdChannel.Contains("conference") Then
                            msg.Type = client.MessageType.groupchat
                            If xArg.IsChatRoom Then msg.SetAttribute("chatroom", "1")
                        Else
                            msg.Type = client.MessageType.normal
                        End If
                        msg.[To] = xArg.SendKey
                        msg.SetAttribute("cmd", 54)
                        msg.SetAttribute("sname", ExClient.Client.Displayname)
                        msg.SetAttribute("G", "1")
                        msg.SetAttribute("N", "1")
                        ExClient.Client.Send(msg)
                    End If
                End If
            Else 'One to one chat

                msg.Type = client.MessageType.normal
                msg.[To] = xArg.SendKey
                msg.SetAttribute("mt", ChatMessageType.Video)
                msg.SetAttribute("cmd", 54)
                msg.SetAttribute("C", "1")
                ExClient.Client.Send(msg)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Add call request for all the users who doesn't answered
    ''' </summary>
    Private Sub AddCallRequsers()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' Cleared first so the list is rebuilt from scratch rather than appended to.
            xArg.CallRequsers.Clear()
            Dim ChildChat As ChatMaster
            ChildChat = Modcommon.ICHAT_TABS.GetGroupChatForm(xArg.Key)
            Modcommon.ICHAT_TABS.AddCallRequsers(ChildChat, xArg)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

End Class
