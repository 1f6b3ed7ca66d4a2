' Keeps a per-chat record of remote desktop host and viewer state, starts and stops the external
' agent's host and viewer through RdAgentClient, and turns the agent's pushed events back into
' chat-keyed events for the rest of the program. Each start call hooks the agent event handler
' once and records its chat key in _lastHostKey or _lastViewerKey. OnAgentEvent later credits
' every host or viewer event to those most recently recorded keys. All shared dictionaries, flags
' and diagnostic strings are guarded by the single _lock, and every event is raised outside it.
' Public IPv4 addresses seen for a peer are saved in a small tab-separated file and merged into
' later candidate lists so the punch has more addresses to try.
Imports Newtonsoft.Json.Linq

''' <summary>
''' Tracks the remote desktop host and viewer sessions of each chat, drives
''' the rdagent helper for them, and relays the helper's events: gathered
''' candidates, direct connection state, group viewers joining or leaving,
''' remote input notices and ended sessions.
''' </summary>
Public NotInheritable Class RdProSessions
    ''' <summary>
    ''' Every member is Shared, so the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Second port StartHost asks the agent to bind after port 0 fails; also used as the advertised
    ''' port when the host.start reply carries no port.
    ''' </summary>
    Private Const DefaultPort As Integer = 47820
    ''' <summary>
    ''' Sent as timeoutSecs to both host.addPeerCandidates and viewer.connect; the host call waits
    ''' up to 30000 ms on the client side, twice this, so the agent can finish the punch and answer.
    ''' </summary>
    Private Const PunchTimeoutSeconds As Integer = 15

    ''' <summary>
    ''' Guards _sessions and the fields of every RdProState, _hostAllowControl, _hosts, the last
    ''' host and viewer keys, the diagnostic strings, and the peer IP dictionary together with its
    ''' file writes.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()

    ''' <summary>
    ''' One per chat key; host and viewer flags are independent, so a chat can host and view at the
    ''' same time, and IsGroup is shared by both directions.
    ''' </summary>
    Private NotInheritable Class RdProState
        Public HostActive As Boolean
        Public ViewerActive As Boolean
        Public ViewRequestPending As Boolean
        Public IsGroup As Boolean
        ''' <summary>
        ''' Agent session ids of viewers watching a group share; only session.state events for an
        ''' active group host fill it, and StartHost and a host stop clear it.
        ''' </summary>
        Public ReadOnly Sessions As New HashSet(Of Long)()
        ''' <summary>Set once the direct connection of the session is up; a new start clears it.</summary>
        Public P2PConnected As Boolean

        ''' <summary>
        ''' Host wins when both flags are set, so a chat that hosts and views at once reports Host;
        ''' IsActive and IsPending only test for anything other than None.
        ''' </summary>
        Public ReadOnly Property Role As RdProRole
            Get
                If HostActive Then Return RdProRole.Host
                If ViewerActive Then Return RdProRole.Viewer
                Return RdProRole.None
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Keyed by chat key; start calls and MarkViewRequestPending create entries and nothing removes
    ''' them, so ShutdownAll walks every chat used in this process.
    ''' </summary>
    Private Shared ReadOnly _sessions As New Dictionary(Of String, RdProState)()

    ''' <summary>
    ''' The agent runs one host and one viewer, so these keys say which chat its events belong to;
    ''' each StartHost or AddPeerCandidates overwrites the host key, moving later host events to
    ''' that chat.
    ''' </summary>
    Private Shared _lastHostKey As String = String.Empty
    Private Shared _lastViewerKey As String = String.Empty
    ''' <summary>
    ''' Host chat whose elevated-install consent prompt is showing; set by the "prompting" phase and
    ''' cleared by any other phase.
    ''' </summary>
    Private Shared _deviceConsentKey As String = String.Empty
    ''' <summary>
    ''' Last local and peer candidate lists and the last P2P state and detail, shown by
    ''' DiagnosticsSummary; the newest event overwrites them whichever chat it came from.
    ''' </summary>
    Private Shared _diagLocal As String = String.Empty
    Private Shared _diagPeer As String = String.Empty
    Private Shared _diagState As String = String.Empty
    Private Shared _diagDetail As String = String.Empty

    ''' <summary>
    ''' Raised from OnAgentEvent on whatever thread RdAgentClient raises AgentEvent, so handlers
    ''' that touch the UI must marshal to it themselves.
    ''' </summary>
    Public Shared Event ViewerCandidatesReady(chatKey As String, candidates As String)
    ''' <summary>
    ''' state is the agent's text; "failed" carries the reason as detail, any other state carries
    ''' peer, sameLan and elapsed milliseconds.
    ''' </summary>
    Public Shared Event P2PState(chatKey As String, role As RdProRole, state As String, detail As String)
    Public Shared Event SessionEnded(chatKey As String, role As RdProRole, reason As String)
    Public Shared Event GroupViewersChanged(roomKey As String, viewerCount As Integer)
    Public Shared Event RemoteInput(key As String)
    Public Shared Event HostInputNotice(chatKey As String, kind As String, detail As String)

    ''' <summary>
    ''' Set once under _lock so concurrent start calls attach OnAgentEvent only one time.
    ''' </summary>
    Private Shared _eventsHooked As Boolean

    ''' <summary>
    ''' Every start path calls this first, so agent events that follow a start are handled; the
    ''' check-and-set is locked, while AddHandler runs after the lock is released.
    ''' </summary>
    Private Shared Sub HookAgentEvents()
        SyncLock _lock
            If _eventsHooked Then Return
            _eventsHooked = True
        End SyncLock
        AddHandler RdAgentClient.AgentEvent, AddressOf OnAgentEvent
    End Sub

    ''' <summary>
    ''' Example output: "local=[a:1,b:2] peer=[c:3] state=failed timeout", with empty brackets for
    ''' lists no event or start has filled yet.
    ''' </summary>
    Public Shared Function DiagnosticsSummary() As String
        SyncLock _lock
            Return $"local=[{_diagLocal}] peer=[{_diagPeer}] state={_diagState} {_diagDetail}"
        End SyncLock
    End Function

    ''' <summary>
    ''' Snapshots both keys once under the lock so a start call on another thread cannot change the
    ''' key halfway through an event. Unknown event names fall through the Select, and any exception
    ''' is logged and swallowed so a malformed payload never escapes into the client's event
    ''' dispatch.
    ''' </summary>
    Private Shared Sub OnAgentEvent(name As String, params As JObject)
        Try
            ' A missing role gives an empty string, which the p2p and ended cases below treat as
            ' Viewer.
            Dim role As String = TokenText(params("role")).ToLowerInvariant()
            Dim hostKey As String, viewerKey As String
            SyncLock _lock
                hostKey = _lastHostKey
                viewerKey = _lastViewerKey
            End SyncLock

            Select Case name
                Case "viewer.candidates"
                    ' The viewer agent gathered its addresses; relay them so
                    ' the chat parties can swap them for the punch.
                    Dim key As String = viewerKey
                    ' Candidates that arrive before any StartViewer has set a viewer key are
                    ' dropped.
                    If String.IsNullOrEmpty(key) Then Return
                    Dim array = TryCast(params("candidates"), JArray)
                    If array Is Nothing Then Return
                    Dim list As New List(Of String)()
                    For Each token In array
                        list.Add(token.ToString())
                    Next
                    ' Comma-joined, the same format StartViewer and AddPeerCandidates split again;
                    ' two tokens "a:1" and "b:2" become "a:1,b:2".
                    Dim candidates As String = String.Join(",", list.ToArray())
                    SyncLock _lock
                        _diagLocal = candidates
                    End SyncLock
                    RdProLog.Write("viewer candidates gathered: " & candidates)
                    Dim warnings = TryCast(params("warnings"), JArray)
                    If warnings IsNot Nothing AndAlso warnings.Count > 0 Then _
                        RdProLog.Write("candidate warnings: " & String.Join("; ", warnings.Select(Function(t) t.ToString()).ToArray()))
                    RaiseEvent ViewerCandidatesReady(key, candidates)

                Case "session.p2p"
                    ' Only the exact text "host" maps to Host; anything else, including a missing
                    ' role, is treated as the viewer.
                    Dim roleValue As RdProRole = If(role.Equals("host"), RdProRole.Host, RdProRole.Viewer)
                    Dim key As String = If(roleValue = RdProRole.Host, hostKey, viewerKey)
                    If String.IsNullOrEmpty(key) Then Return
                    Dim state As String = TokenText(params("state"))
                    Dim detail As String
                    ' Example: state "connected" with peer "x:5000", sameLan true and elapsedMs 85
                    ' yields the detail "x:5000 sameLan=True 85ms"; missing fields leave blanks in
                    ' that text.
                    If state.Equals("failed") Then
                        detail = TokenText(params("reason"))
                        RdProLog.Write("DIRECT P2P FAILED (" & roleValue.ToString() & "): " & detail)
                    Else
                        detail = $"{TokenText(params("peer"))} sameLan={TokenText(params("sameLan"))} {TokenText(params("elapsedMs"))}ms"
                        If state.Equals("connected") Then
                            ' create:=False, so a connected event for a chat with no recorded
                            ' state creates nothing.
                            Dim connectedState = StateFor(key, create:=False)
                            If connectedState IsNot Nothing Then connectedState.P2PConnected = True
                            RdProLog.Write("DIRECT P2P SUCCESS (" & roleValue.ToString() & "): " & detail)
                            ' Only a public IPv4 ip:port in the peer text is stored, so a same-LAN
                            ' peer leaves the remembered list unchanged.
                            RememberPeerIps(key, TokenText(params("peer")))
                        End If
                    End If
                    ' The diagnostic candidate lists are replaced only when the event carries
                    ' them; otherwise the values from the start call remain.
                    SyncLock _lock
                        _diagState = state
                        _diagDetail = detail
                        Dim lc = TryCast(params("localCandidates"), JArray)
                        If lc IsNot Nothing Then _diagLocal = String.Join(",", lc.Select(Function(t) t.ToString()).ToArray())
                        Dim pc = TryCast(params("peerCandidates"), JArray)
                        If pc IsNot Nothing Then _diagPeer = String.Join(",", pc.Select(Function(t) t.ToString()).ToArray())
                    End SyncLock
                    RaiseEvent P2PState(key, roleValue, state, detail)

                Case "session.state"
                    ' A viewer joining or leaving the group share's live stream
                    Dim key As String = hostKey
                    If String.IsNullOrEmpty(key) Then Return
                    Dim st = StateFor(key, create:=False)
                    If st Is Nothing OrElse Not st.IsGroup OrElse Not st.HostActive Then Return
                    ' sessionId stays 0 when the field is missing or unparsable; 0 is never added
                    ' or removed, but the current count is still reported.
                    Dim sessionId As Long = 0
                    If params("session") IsNot Nothing Then Long.TryParse(TokenText(params("session")), sessionId)
                    Dim sessionState As String = TokenText(params("state"))
                    Dim count As Integer
                    SyncLock _lock
                        ' HashSet ignores duplicate adds; example: active 7, active 9, closed 7
                        ' leaves one id and reports 1; any other state just reports the count
                        ' unchanged.
                        If sessionState.Equals("active") Then
                            If sessionId <> 0 Then st.Sessions.Add(sessionId)
                        ElseIf sessionState.Equals("closed") AndAlso sessionId <> 0 Then
                            st.Sessions.Remove(sessionId)
                        End If
                        count = st.Sessions.Count
                    End SyncLock
                    RdProLog.Write($"group share viewer {sessionState} ({sessionId}); {count} watching")
                    RaiseEvent GroupViewersChanged(key, count)

                Case "session.input"
                    ' The viewer's help window took the keyboard/mouse
                    Dim key As String = hostKey
                    If String.IsNullOrEmpty(key) Then Return
                    RaiseEvent RemoteInput(key)

                Case "input.blocked"
                    ' The viewer tried clicking into a window running as an admin
                    Dim key As String = hostKey
                    If String.IsNullOrEmpty(key) Then Return
                    ' Only the elevated-window reason reaches the UI; other blocked reasons are
                    ' dropped here.
                    If Not TokenText(params("reason")).Equals("elevated-window") Then Return
                    RaiseEvent HostInputNotice(key, "blocked-elevated", TokenText(params("window")))

                Case "input.elevated_install"
                    ' Progress of the one-time install into the UAC-elevated
                    ' helper, so the viewer can say what is happening
                    Dim key As String = hostKey
                    If String.IsNullOrEmpty(key) Then Return
                    Dim phase As String = TokenText(params("phase")).ToLowerInvariant()
                    ' Every phase, including an empty one, is passed to
                    ' RdProSession.AddDevConsentPhase before the consent key is updated.
                    RdProSession.AddDevConsentPhase(phase)
                    SyncLock _lock
                        ' The consent prompt is up on this host until the install is done.
                        _deviceConsentKey = If(phase.Equals("prompting"), key, String.Empty)
                    End SyncLock
                    ' Only the prompting and installed phases raise a notice; other phases only
                    ' clear the consent key.
                    If phase.Equals("prompting") Then
                        RaiseEvent HostInputNotice(key, "install-prompting", TokenText(params("window")))
                    ElseIf phase.Equals("installed") Then
                        RaiseEvent HostInputNotice(key, "install-installed", TokenText(params("dir")))
                    End If

                Case "session.ended"
                    ' Same role mapping as session.p2p: anything other than "host" ends the viewer
                    ' side.
                    Dim roleValue As RdProRole = If(role.Equals("host"), RdProRole.Host, RdProRole.Viewer)
                    Dim key As String = If(roleValue = RdProRole.Host, hostKey, viewerKey)
                    If String.IsNullOrEmpty(key) Then Return
                    Dim reason As String = TokenText(params("reason"))

                    Dim wasActive As Boolean = False
                    Dim st = StateFor(key, create:=False)
                    If st IsNot Nothing Then
                        SyncLock _lock
                            ' A group host is never marked ended by this event; its HostActive
                            ' stays set until StopDirection. wasActive keeps SessionEnded from
                            ' firing twice, or after StopDirection has already cleared the flag.
                            If roleValue = RdProRole.Host AndAlso st.HostActive AndAlso Not st.IsGroup Then
                                st.HostActive = False
                                wasActive = True
                            ElseIf roleValue = RdProRole.Viewer AndAlso st.ViewerActive Then
                                st.ViewerActive = False
                                wasActive = True
                            End If
                        End SyncLock
                    End If
                    RdProLog.Write($"session ended ({roleValue}): {reason}")
                    If wasActive Then RaiseEvent SessionEnded(key, roleValue, reason)
            End Select
        Catch ex As Exception
            ' Logged and swallowed, so one bad event never stops later ones from being handled.
            RdProLog.Write("OnAgentEvent", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lookup and creation happen under the lock; callers get the shared object and change its
    ''' fields in their own lock blocks. An empty key returns Nothing even with create set.
    ''' </summary>
    Private Shared Function StateFor(key As String, create As Boolean) As RdProState
        If String.IsNullOrEmpty(key) Then Return Nothing
        SyncLock _lock
            If _sessions.ContainsKey(key) Then Return _sessions(key)
            If Not create Then Return Nothing

            Dim state As New RdProState()
            _sessions(key) = state
            Return state
        End SyncLock
    End Function

    ''' <summary>
    ''' Per chat, the control setting StartHost chose or the agent last confirmed through
    ''' SetHostAllowControl.
    ''' </summary>
    Private Shared ReadOnly _hostAllowControl As New Dictionary(Of String, Boolean)()

    ''' <summary>
    ''' A chat with no recorded setting reports False.
    ''' </summary>
    Public Shared Function HostAllowsControl(key As String) As Boolean
        SyncLock _lock
            Dim allow As Boolean = False
            _hostAllowControl.TryGetValue(key, allow)
            Return allow
        End SyncLock
    End Function

    ''' <summary>
    ''' host.setInput carries no chat key, so it acts on whichever host the agent is running. The
    ''' map changes only when the reply's applied field reads true; a JSON true prints as "True" and
    ''' is lowercased to match. Failures and exceptions return False and leave the map as it was.
    ''' </summary>
    Public Shared Function SetHostAllowControl(key As String, allow As Boolean) As Boolean
        Try
            Dim params As New JObject()
            params("allowInput") = allow
            Dim applied = TryCast(RdAgentClient.Instance().Invoke("host.setInput", params), JObject)
            Dim ok As Boolean = (applied IsNot Nothing) AndAlso TokenText(applied("applied")).ToLowerInvariant() = "true"
            If ok Then
                SyncLock _lock
                    _hostAllowControl(key) = allow
                End SyncLock
            End If
            RdProLog.Write("host allow control -> " & allow & " for " & key & " applied=" & ok)
            Return ok
        Catch ex As Exception
            RdProLog.Write("SetHostAllowControl", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when either direction of the chat is running.
    ''' </summary>
    Public Shared Function IsActive(key As String) As Boolean
        Dim s = StateFor(key, create:=False)
        Return s IsNot Nothing AndAlso s.Role <> RdProRole.None
    End Function

    Public Shared Function RoleOf(key As String) As RdProRole
        Dim s = StateFor(key, create:=False)
        If s Is Nothing Then Return RdProRole.None
        Return s.Role
    End Function


    ' True for a routable (global) IPv6 address - not link-local fe80::,
    ' site-local, multicast, loopback, or the fc00::/7 unique-local range.
    Private Shared Function IsGlobalIPv6(text As String) As Boolean
        Try
            If String.IsNullOrEmpty(text) Then Return False
            Dim ip As System.Net.IPAddress = Nothing
            If Not System.Net.IPAddress.TryParse(text, ip) Then Return False
            If ip.AddressFamily <> System.Net.Sockets.AddressFamily.InterNetworkV6 Then Return False
            ' IsIPv6SiteLocal covers the deprecated fec0::/10 range; the unique-local range needs
            ' the byte test below.
            If ip.IsIPv6LinkLocal OrElse ip.IsIPv6SiteLocal OrElse ip.IsIPv6Multicast Then Return False
            If System.Net.IPAddress.IsLoopback(ip) Then Return False
            Dim b = ip.GetAddressBytes()
            ' The first byte masked with 0xFE equals 0xFC only for fc and fd; example: fd12::
            ' gives 0xFC and is rejected, 2001:: gives 0x20 and is kept.
            If (b(0) And &HFE) = &HFC Then Return False  ' fc00::/7 unique-local
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the chat's state if needed, with no role set, so a request can be noted before any
    ''' session starts.
    ''' </summary>
    Public Shared Sub MarkViewRequestPending(key As String)
        Dim s = StateFor(key, create:=True)
        If s Is Nothing Then Return
        SyncLock _lock
            s.ViewRequestPending = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Read and cleared in one lock, so only one caller sees True for each MarkViewRequestPending.
    ''' </summary>
    Public Shared Function TakeViewRequestPending(key As String) As Boolean
        Dim s = StateFor(key, create:=False)
        If s Is Nothing Then Return False
        SyncLock _lock
            Dim pending = s.ViewRequestPending
            s.ViewRequestPending = False
            Return pending
        End SyncLock
    End Function

    ''' <summary>
    ''' Like TakeViewRequestPending, but the request stays pending.
    ''' </summary>
    Public Shared Function IsViewRequestPending(key As String) As Boolean
        Dim s = StateFor(key, create:=False)
        Return s IsNot Nothing AndAlso s.ViewRequestPending
    End Function

    ''' <summary>A session of this chat is running but its direct connection is not up yet.</summary>
    Public Shared Function IsPending(key As String) As Boolean
        Dim s = StateFor(key, create:=False)
        ' P2PConnected is reset by every start and set by a connected p2p event; example: just
        ' after StartViewer, and until that event, this returns True.
        Return s IsNot Nothing AndAlso s.Role <> RdProRole.None AndAlso Not s.P2PConnected
    End Function

    ''' <summary>
    ''' Whether an offer on this chat can be taken: RDPro is on, the agent is there and the chat
    ''' is not already viewing.
    ''' </summary>
    Public Shared Function IsReadyForDirectConnection(key As String) As Boolean
        ' FindAgent is asked on every call, and the viewing test covers only this chat, not other
        ' chats.
        Return RdProSettings.Enabled AndAlso RdAgentLocator.FindAgent() IsNot Nothing AndAlso Not IsViewing(key)
    End Function

    ''' <summary>IsReadyForDirectConnection, logging why an offer cannot be taken.</summary>
    Public Shared Function ReadyForDirectConnection(key As String) As Boolean
        If IsReadyForDirectConnection(key) Then Return True
        ' Re-evaluates each condition so the log line shows which one failed.
        RdProLog.Write("not ready for a direct connection on " & key & ": enabled=" & RdProSettings.Enabled &
                       " agent=" & (RdAgentLocator.FindAgent() IsNot Nothing) & " viewing=" & IsViewing(key))
        Return False
    End Function

    ''' <summary>The agent's consent prompt for installing the input helper is up for this host chat.</summary>
    Public Shared Function IsConnectionDeviceActive(key As String) As Boolean
        SyncLock _lock
            ' An empty key never matches, even while no consent prompt is recorded.
            Return Not String.IsNullOrEmpty(key) AndAlso _deviceConsentKey = key
        End SyncLock
    End Function

    ''' <summary>
    ''' One RdProHost per chat, created on first request and never removed; it is kept apart from
    ''' the _sessions state.
    ''' </summary>
    Private Shared ReadOnly _hosts As New Dictionary(Of String, RdProHost)()

    ''' <summary>The host side of a chat, made on first use.</summary>
    Public Shared Function Host(key As String) As RdProHost
        SyncLock _lock
            Dim h As RdProHost = Nothing
            If Not _hosts.TryGetValue(key, h) Then
                h = New RdProHost()
                _hosts(key) = h
            End If
            Return h
        End SyncLock
    End Function

    ''' <summary>
    ''' A bare capability ack (RK with no step attribute) only tells the peer is capable: it is
    ''' taken here and goes no further.
    ''' </summary>
    Public Shared Function ConsumePingIfAny(msg As OM.Packet.protocol.client.Message, key As String) As Boolean
        ' Example: RK alone returns True; RK with A returns False, leaving the message to
        ' DispatchSignal or other handlers.
        If msg Is Nothing OrElse Not msg.HasAttribute("RK") Then Return False
        For Each stepAttr In {"P", "R", "A", "C", "N"}
            If msg.HasAttribute(stepAttr) Then Return False
        Next
        RdProLog.Write("capability ack (RK) for " & key)
        Return True
    End Function

    ''' <summary>
    ''' Signals the sessions handle themselves: the viewer's answer (A=1) carries its candidates,
    ''' and the host punches toward them on a worker thread.
    ''' </summary>
    Public Shared Function DispatchSignal(msg As OM.Packet.protocol.client.Message, key As String) As Boolean
        ' Only A="1" is handled here; every other message returns False so the caller can handle
        ' it. A missing cand attribute becomes an empty candidate list.
        If msg Is Nothing OrElse Not msg.HasAttribute("A") OrElse Not msg.GetAttribute("A").Equals("1") Then Return False
        Dim candidates As String = If(msg.HasAttribute("cand"), msg.GetAttribute("cand"), String.Empty)
        ' AddPeerCandidates can block up to 30 seconds waiting for the agent, so it runs on the
        ' thread pool and True is returned before the punch ends; the catch matters because an
        ' unhandled exception on a pool thread ends the process.
        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Try
                                                       AddPeerCandidates(key, candidates)
                                                   Catch ex As Exception
                                                       RdProLog.Write("DispatchSignal punch", ex)
                                                   End Try
                                               End Sub)
        Return True
    End Function

    ''' <summary>
    ''' Starts a host that several viewers in a group chatroom can watch at once.
    ''' </summary>
    Public Shared Function StartGroupHost(key As String, allowControl As Boolean, Optional windowHandle As Long = 0) As RdHostInfo
        ' Same as StartHost with isGroup set; StartHost then requires an agent that can serve at
        ' least two viewers.
        Return StartHost(key, allowControl, isGroup:=True, windowHandle:=windowHandle)
    End Function

    ''' <summary>
    ''' Steps in order: hook events, record the host key, probe, store the control setting, try
    ''' host.start on two ports, read the reply, check for an address, then mark the chat hosting.
    ''' Throws RdProProbeFailure for capture or capacity problems and InvalidOperationException when
    ''' no port works or no address is found; the key and control setting stay recorded even when it
    ''' throws.
    ''' </summary>
    Public Shared Function StartHost(key As String, allowControl As Boolean, Optional isGroup As Boolean = False, Optional windowHandle As Long = 0) As RdHostInfo
        HookAgentEvents()
        SyncLock _lock
            _lastHostKey = key
        End SyncLock
        Dim agent = RdAgentClient.Instance()

        ' Probe the capture and read the concurrent-viewer capacity in one go,
        ' before any port is touched. A missing capture surface aborts here;
        ' a single-viewer agent refuses group sharing up front.
        Dim probe = TryCast(agent.Invoke("probe", Nothing), JObject)
        ' When the probe reply is not an object, all checks are skipped and the start goes ahead
        ' with the requested control.
        If probe IsNot Nothing Then
            Dim capture As String = TokenText(probe("capture"))
            If Not capture.Equals("ok") Then
                Throw New RdProProbeFailure("This machine cannot capture the screen: " & capture & " " & TokenText(probe("capture_detail")))
            End If
            If isGroup Then
                Dim maxViewers As Integer = 1
                ' Defaults to 1 when the field is missing; an unparsable value makes TryParse set
                ' 0, so both cases refuse a group share.
                If probe("max_viewers") IsNot Nothing Then Integer.TryParse(TokenText(probe("max_viewers")), maxViewers)
                If maxViewers < 2 Then
                    Throw New RdProProbeFailure("This computer's Remote Desktop agent can show your screen to only one person at a time. Update PrivoRio to share with a group.")
                End If
            End If
            ' Without input support the share goes ahead view-only.
            If allowControl AndAlso Not TokenText(probe("input")).Equals("ok") Then
                RdProLog.Write("rdagent reports input " & TokenText(probe("input")) & "; sharing view-only")
                allowControl = False
            End If
        End If
        SyncLock _lock
            ' Stored after any downgrade above, so HostAllowsControl matches what is sent to
            ' host.start.
            _hostAllowControl(key) = allowControl
        End SyncLock

        Dim response As JObject = Nothing
        Dim listenerError As String = Nothing
        ' Port 0 lets the agent take any free port; DefaultPort is tried only if that throws or
        ' returns a non-object. The first error message is kept for the final exception.
        For Each port As Integer In {0, DefaultPort}
            Dim params As New JObject()
            params("allowInput") = allowControl
            params("port") = port
            params("groupShare") = isGroup
            ' Share this window instead of the whole screen
            If windowHandle <> 0 Then params("windowHandle") = windowHandle
            Try
                response = TryCast(agent.Invoke("host.start", params), JObject)
                If response IsNot Nothing Then
                    If port = DefaultPort Then
                        RdProLog.Write($"no ephemeral port was available; bound {DefaultPort} instead")
                    End If
                    Exit For
                End If
            Catch ex As Exception
                If listenerError Is Nothing Then listenerError = ex.Message
                RdProLog.Write($"host.start on port {port} failed: {ex.Message}")
            End Try
        Next

        ' The message is the first listener error, or "host.start returned nothing" when both
        ' attempts returned non-objects without throwing.
        If response Is Nothing Then Throw New InvalidOperationException((If(listenerError, "host.start returned nothing")) & Environment.NewLine & Environment.NewLine & "Close any other PrivoRio sharing a screen on this machine and try again.")

        Dim info As New RdHostInfo()
        Dim interopAddresses = TryCast(response("addresses"), JArray)
        If interopAddresses IsNot Nothing AndAlso interopAddresses.Count > 0 Then
            info.Address = interopAddresses(0).ToString()
            ' Prefer a global IPv6 address when there is one; otherwise the
            ' first gathered address is advertised.
            For Each addrToken In interopAddresses
                Dim addr As String = addrToken.ToString()
                If IsGlobalIPv6(addr) Then
                    info.Address = addr
                    RdProLog.Write("INTEROP: advertising the global IPv6 address " & addr & " so a direct-connect peer can reach us")
                    Exit For
                End If
            Next
        End If
        ' CInt converts the JSON token; a missing port falls back to DefaultPort.
        info.Port = If(response("port") Is Nothing, DefaultPort, CInt(response("port")))
        Dim directPort As Integer = 0
        ' Only a JSON integer counts; the same number sent as a string is ignored and the punching
        ' port stays advertised.
        If response("directPort") IsNot Nothing AndAlso response("directPort").Type = JTokenType.Integer Then
            directPort = CInt(response("directPort"))
        End If
        If directPort > 0 Then
            ' The listener a direct-connect peer can actually reach sits on
            ' directPort, not the punching port advertised in `port`.
            info.Port = directPort
            RdProLog.Write($"INTEROP: direct listener accepting on port {directPort} [{TokenText(response("directCandidates"))}]; the punching socket is port {TokenText(response("port"))}")
        Else
            RdProLog.Write("INTEROP: no direct listener - a direct-connect peer cannot reach this share")
        End If
        ' A missing pin or fingerprint becomes an empty string through TokenText.
        info.Pin = TokenText(response("pin"))
        info.Fingerprint = TokenText(response("fingerprint"))

        ' Comma-joined like the viewer's candidates, and copied into the diagnostics as the local
        ' list.
        Dim candidates = TryCast(response("candidates"), JArray)
        If candidates IsNot Nothing Then
            Dim list As New List(Of String)()
            For Each token In candidates
                list.Add(token.ToString())
            Next
            info.Candidates = String.Join(",", list.ToArray())
            SyncLock _lock
                _diagLocal = info.Candidates
            End SyncLock
        End If
        Dim warnings = TryCast(response("warnings"), JArray)
        If warnings IsNot Nothing AndAlso warnings.Count > 0 Then
            Dim list As New List(Of String)()
            For Each token In warnings
                list.Add(token.ToString())
            Next
            info.Warnings = String.Join("; ", list.ToArray())
            RdProLog.Write("candidate warnings: " & info.Warnings)
        End If

        ' The agent host started above is stopped first, with stop errors ignored, so no listener
        ' is left running; the chat is never marked hosting.
        If String.IsNullOrEmpty(info.Address) Then
            Try
                agent.Invoke("host.stop", Nothing)
            Catch ex As Exception
            End Try
            Throw New InvalidOperationException("rdagent could not find a LAN address to share on. This path is LAN-only.")
        End If

        ' Flags are set only after every check passes. P2PConnected is reset so IsPending holds
        ' until a connected event, Sessions is emptied so the group count starts at zero, and
        ' IsGroup is overwritten even if a viewer start set it.
        Dim state = StateFor(key, create:=True)
        SyncLock _lock
            state.HostActive = True
            state.P2PConnected = False
            state.IsGroup = isGroup
            state.Sessions.Clear()
        End SyncLock
        RdProLog.Write($"host.start ok {info.Address}:{info.Port} control={allowControl} group={isGroup} candidates=[{info.Candidates}]")
        Return info
    End Function

    ''' <summary>
    ''' Hands a peer's candidates to the running host so it punches toward them.
    ''' </summary>
    Public Shared Sub AddPeerCandidates(key As String, candidates As String)
        ' Also claims the host key, so later host events are credited to this chat; DispatchSignal
        ' calls this from a pool thread.
        HookAgentEvents()
        SyncLock _lock
            _lastHostKey = key
            _diagPeer = candidates
        End SyncLock
        Dim agent = RdAgentClient.Instance()
        ' The peer's candidates are joined by the public IPs remembered for
        ' this peer, paired with the candidates' ports.
        candidates = WithRememberedPeerIps(key, candidates)
        ' Pieces are trimmed and blanks dropped; an empty list is still sent when nothing remains.
        Dim array As New JArray()
        If Not String.IsNullOrEmpty(candidates) Then
            For Each piece In candidates.Split(","c)
                If piece.Trim().Length > 0 Then array.Add(piece.Trim())
            Next
        End If
        Dim params As New JObject()
        params("candidates") = array
        params("timeoutSecs") = PunchTimeoutSeconds
        ' The log shows the merged list, including any remembered addresses.
        RdProLog.Write("host punching toward [" & candidates & "] for " & PunchTimeoutSeconds & "s")
        ' The helper answers once the punch is done, so allow a long timeout.
        Dim response As JObject = TryCast(agent.Invoke("host.addPeerCandidates", params, 30000), JObject)
        ' The group-join path can add the first peer to a host whose flags
        ' nothing ever set; without this, teardown thinks it is viewing.
        Dim state = StateFor(key, create:=True)
        SyncLock _lock
            state.HostActive = True
        End SyncLock
        ' Exceptions from the agent call propagate to the caller. alreadyServing is compared as
        ' lowercased text, so a JSON true ("True") matches and the success line is skipped; a
        ' non-object reply logs nothing further.
        If response IsNot Nothing AndAlso TokenText(response("alreadyServing")).ToLowerInvariant() = "true" Then
            RdProLog.Write("RDPRO-GROUP PUNCH host already serving - pinging new viewer from the serving socket (groupPunch=" & TokenText(response("groupPunch")) & ")")
            Return
        End If
        If response IsNot Nothing Then RdProLog.Write($"DIRECT P2P SUCCESS pair={TokenText(response("peer"))} sameLan={TokenText(response("sameLan"))} in {TokenText(response("elapsedMs"))} ms")
    End Sub

    ''' <summary>
    ''' Connects first and marks the chat viewing only afterwards, so an exception from
    ''' viewer.connect leaves the state unchanged; the reply is not inspected. Remembered IPs are
    ''' merged only when candidates are given, and IsGroup is only ever set here, never cleared.
    ''' </summary>
    Public Shared Sub StartViewer(key As String, host As String, port As Integer, pin As String, viewOnly As Boolean, Optional candidates As String = "", Optional isGroup As Boolean = False, Optional windowTitle As String = "")
        HookAgentEvents()
        SyncLock _lock
            _lastViewerKey = key
        End SyncLock
        Dim agent = RdAgentClient.Instance()

        Dim params As New JObject()
        params("host") = host
        params("port") = port
        params("pin") = pin
        params("viewOnly") = viewOnly
        params("timeoutSecs") = PunchTimeoutSeconds
        If Not String.IsNullOrEmpty(windowTitle) Then params("title") = windowTitle
        ' The group flag is sent only when true.
        If isGroup Then params("group") = True
        If Not String.IsNullOrEmpty(candidates) Then
            candidates = WithRememberedPeerIps(key, candidates)
            Dim array As New JArray()
            For Each piece In candidates.Split(","c)
                If piece.Trim().Length > 0 Then array.Add(piece.Trim())
            Next
            params("candidates") = array
        End If
        agent.Invoke("viewer.connect", params)

        Dim state = StateFor(key, create:=True)
        SyncLock _lock
            state.ViewerActive = True
            state.P2PConnected = False
            If isGroup Then state.IsGroup = True
        End SyncLock
        RdProLog.Write($"viewer.connect ok {host}:{port} viewOnly={viewOnly} group={isGroup}")
    End Sub

    ''' <summary>
    ''' An unknown chat reports 0 viewers.
    ''' </summary>
    Public Shared Function GroupViewerCount(key As String) As Integer
        Dim state = StateFor(key, create:=False)
        If state Is Nothing Then Return 0
        SyncLock _lock
            Return state.Sessions.Count
        End SyncLock
    End Function

    Public Shared Function IsHosting(key As String) As Boolean
        Dim state = StateFor(key, create:=False)
        Return state IsNot Nothing AndAlso state.HostActive
    End Function

    Public Shared Function IsViewing(key As String) As Boolean
        Dim state = StateFor(key, create:=False)
        Return state IsNot Nothing AndAlso state.ViewerActive
    End Function

    ''' <summary>
    ''' True if any chat is viewing.
    ''' </summary>
    Public Shared Function HasActiveViewer() As Boolean
        SyncLock _lock
            For Each state In _sessions.Values
                If state.ViewerActive Then Return True
            Next
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Each direction calls the agent only if its own flag was set, so stopping an idle chat does
    ''' nothing beyond clearing the pending view request.
    ''' </summary>
    Public Shared Sub StopSession(key As String)
        StopDirection(key, RdProRole.Host)
        StopDirection(key, RdProRole.Viewer)
    End Sub

    ''' <summary>
    ''' Flags are cleared under the lock before the agent is told, so a session.ended event that
    ''' follows finds nothing active and raises no SessionEnded. This path raises no event itself,
    ''' and ViewRequestPending is cleared whatever the role or state. Agent errors are logged and
    ''' the flags stay cleared.
    ''' </summary>
    Public Shared Sub StopDirection(key As String, role As RdProRole)
        Dim wasActive As Boolean = False
        Dim state = StateFor(key, create:=False)
        If state IsNot Nothing Then
            SyncLock _lock
                If role = RdProRole.Host AndAlso state.HostActive Then
                    state.HostActive = False
                    state.IsGroup = False
                    state.Sessions.Clear()
                    wasActive = True
                ElseIf role = RdProRole.Viewer AndAlso state.ViewerActive Then
                    state.ViewerActive = False
                    wasActive = True
                End If
                state.ViewRequestPending = False
            End SyncLock
            If wasActive Then
                Try
                    Dim agent = RdAgentClient.Instance()
                    ' Neither call carries a chat key; each acts on the agent's single host or
                    ' viewer.
                    If role = RdProRole.Host Then agent.Invoke("host.stop", Nothing) Else agent.Invoke("viewer.disconnect", Nothing)
                    RdProLog.Write("stopped " & role.ToString() & " session")
                Catch ex As Exception
                    RdProLog.Write("StopDirection", ex)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keys are copied under the lock because StopSession takes the lock itself; the agent is shut
    ''' down only after every chat has been stopped.
    ''' </summary>
    Public Shared Sub ShutdownAll()
        Dim keys As New List(Of String)()
        SyncLock _lock
            keys.AddRange(_sessions.Keys)
        End SyncLock
        For Each key In keys
            StopSession(key)
        Next
        RdAgentClient.ShutdownAgent()
    End Sub

    ' Public IPs seen for each peer, keyed by chat.
    Private Shared _peerIps As Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Cap on each chat's list; the oldest entries past it are dropped.
    ''' </summary>
    Private Const MaxRememberedIps As Integer = 4

    ''' <summary>
    ''' Each line holds a chat key, a tab, then comma-separated IPv4 addresses.
    ''' </summary>
    Private Shared ReadOnly Property PeerIpsFile As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                   "PrivoRio", "rdpro-peer-ips.txt")
        End Get
    End Property

    Private Shared Function LoadPeerIps() As Dictionary(Of String, List(Of String))
        If _peerIps IsNot Nothing Then Return _peerIps
        _peerIps = New Dictionary(Of String, List(Of String))()
        Try
            If IO.File.Exists(PeerIpsFile) Then
                For Each line In IO.File.ReadAllLines(PeerIpsFile)
                    Dim tab As Integer = line.IndexOf(ChrW(9))
                    If tab > 0 Then _peerIps(line.Substring(0, tab)) = line.Substring(tab + 1).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList()
                Next
            End If
        Catch ex As Exception
            RdProLog.Write("LoadPeerIps", ex)
        End Try
        Return _peerIps
    End Function

    ''' <summary>
    ''' Whether any of the candidates carries a public IPv4 address.
    ''' </summary>
    Public Shared Function HasPublicCandidate(candidates As String) As Boolean
        ' Only the address matters here; the port PublicV4 returns is ignored.
        If String.IsNullOrEmpty(candidates) Then Return False
        Dim port As String = String.Empty
        For Each piece In candidates.Split(","c)
            If Not String.IsNullOrEmpty(PublicV4(piece, port)) Then Return True
        Next
        Return False
    End Function

    ' The public IPv4 part of a candidate (ip:port), or Nothing for private,
    ' loopback, link-local, CGNAT or non-IPv4 addresses.
    Private Shared Function PublicV4(candidate As String, ByRef port As String) As String
        Dim parts = candidate.Trim().Split(":"c)
        If parts.Length <> 2 Then Return Nothing
        Dim ip As System.Net.IPAddress = Nothing
        If Not System.Net.IPAddress.TryParse(parts(0), ip) Then Return Nothing
        If ip.AddressFamily <> System.Net.Sockets.AddressFamily.InterNetwork Then Return Nothing
        Dim b = ip.GetAddressBytes()
        If b(0) = 10 OrElse b(0) = 127 OrElse b(0) = 0 Then Return Nothing
        If b(0) = 172 AndAlso b(1) >= 16 AndAlso b(1) <= 31 Then Return Nothing
        If b(0) = 192 AndAlso b(1) = 168 Then Return Nothing
        If b(0) = 169 AndAlso b(1) = 254 Then Return Nothing
        If b(0) = 100 AndAlso b(1) >= 64 AndAlso b(1) <= 127 Then Return Nothing  ' CGNAT
        port = parts(1)
        Return parts(0)
    End Function

    ''' <summary>
    ''' Remembers the public IPv4 addresses among the candidates for this
    ''' peer, most recent first, and saves them when they changed.
    ''' </summary>
    Private Shared Sub RememberPeerIps(key As String, candidates As String)
        ' Takes the lock and loads the cache, so it is safe to call from event and pool threads
        ' alike.
        If String.IsNullOrEmpty(key) OrElse String.IsNullOrEmpty(candidates) Then Return
        Try
            SyncLock _lock
                Dim all = LoadPeerIps()
                Dim ips As List(Of String) = Nothing
                If Not all.TryGetValue(key, ips) Then
                    ips = New List(Of String)()
                    all(key) = ips
                End If
                Dim changed As Boolean = False
                For Each candidate In candidates.Split(","c)
                    Dim port As String = Nothing
                    Dim ip = PublicV4(candidate, port)
                    If ip Is Nothing Then Continue For
                    ' Move-to-front. Example: list [A,B] with candidates "B:1,C:2" becomes [B,A]
                    ' and then [C,B,A]; a candidate already in first place changes nothing.
                    If ips.Count <= 0 OrElse ips(0) <> ip Then
                        ips.Remove(ip)
                        ips.Insert(0, ip)
                        changed = True
                    End If
                Next
                ' Trimming only follows an insertion, which has already marked the list changed,
                ' so a trimmed list is always saved.
                If ips.Count > MaxRememberedIps Then ips.RemoveRange(MaxRememberedIps, ips.Count - MaxRememberedIps)
                ' The whole file is rewritten with every chat's list, not just this one.
                If changed Then IO.File.WriteAllLines(PeerIpsFile, all.Select(Function(kv) kv.Key & ChrW(9) & String.Join(",", kv.Value.ToArray())).ToArray())
            End SyncLock
        Catch ex As Exception
            RdProLog.Write("RememberPeerIps", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the public IPs remembered for this peer, paired with the ports of
    ''' the given candidates, to the candidate list.
    ''' </summary>
    Private Shared Function WithRememberedPeerIps(key As String, candidates As String) As String
        If String.IsNullOrEmpty(candidates) Then Return candidates
        Dim remembered As List(Of String)
        SyncLock _lock
            Dim ips As List(Of String) = Nothing
            If Not LoadPeerIps().TryGetValue(key, ips) Then ips = New List(Of String)()
            remembered = New List(Of String)(ips)
        End SyncLock
        RememberPeerIps(key, candidates)
        Dim list As New List(Of String)()
        Dim ports As New List(Of String)()
        For Each entry In candidates.Split(","c)
            Dim piece As String = entry.Trim()
            If piece.Length = 0 Then Continue For
            ' Duplicate pieces are dropped while the first-seen order is kept.
            If Not list.Contains(piece) Then list.Add(piece)
            Dim p As String = Nothing
            If PublicV4(piece, p) IsNot Nothing AndAlso Not ports.Contains(p) Then ports.Add(p)
        Next
        If ports.Count = 0 Then
            For Each cand In list
                Dim pr = cand.Split(":"c)
                If pr.Length = 2 AndAlso Not ports.Contains(pr(1)) Then ports.Add(pr(1))
            Next
        End If
        Dim added As New List(Of String)()
        For Each ip In remembered
            For Each port In ports
                Dim extra = ip & ":" & port
                ' Remembered pairs already present in the incoming list are not added again or
                ' logged.
                If Not list.Contains(extra) Then
                    list.Add(extra)
                    added.Add(extra)
                End If
            Next
        Next
        If added.Count > 0 Then RdProLog.Write("added remembered peer addresses: " & String.Join(",", added.ToArray()))
        Return String.Join(",", list.ToArray())
    End Function

    ''' <summary>
    ''' A missing token or JSON null gives an empty string; a JSON string gives its text without
    ''' quotes, a bool gives "True" or "False", and arrays or objects give their JSON text.
    ''' </summary>
    Private Shared Function TokenText(t As JToken) As String
        If t Is Nothing OrElse t.Type = JTokenType.Null Then Return String.Empty
        Return t.ToString()
    End Function
End Class
