' Handles remote-desktop signaling and session events for a chat window. An incoming signal's
' attributes are turned into a field dictionary. It is then dispatched by which key it carries,
' checked in a fixed order: capability ack, input notice, end, view request, connection offer,
' answer. A host start runs on a worker, and a received offer either connects at once or is stored
' per chat key until the user is asked. RdProSessions events are hooked into this window and
' posted to the UI thread through RunRDProOnUi, but only after GetRDProArg confirms this window
' owns the chat key. Lock-guarded shared maps record the last input-notice kind shown, whether a
' peer sent no candidates, and when each direction's direct connection last failed.
Imports System.Threading
Imports OM.Common
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol
Imports BELREDOR.RDPro
Imports OM.RD

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Signaling (both sides)"

    ' ================================================================
    ' RDPro - SIGNALING
    '
    ' Extra chat fields carried on the generic screen-share signals:
    '   os   = the sender's operating system
    '   RK   = capability ack, never a handshake step
    '   R    = view request (B = 1 allows mouse and keyboard control)
    '   P    = connection offer with ip, port, pin, fp and cand
    '   A    = answer, cand = the viewer's candidates
    '   C    = end or decline, F = reason, FR = the peer's report,
    '          sr = "h" or "v" for the direction that ended (empty = both)
    '   N    = input notice from the host, NW = the window concerned
    ' ================================================================
    ''' <summary>
    ''' Single RDPro screen-share handler for one-to-one chats; group signals go to HandleRDProGroupSignal.
    ''' </summary>
    Private Sub HandleRDProSignal(xArg As ExtendsChatArgs, msg As Message, sendername As String)
        ' The whole handler sits in one Try, so any exception in parsing, prompting or sending is
        ' logged and shown as an error dialog instead of reaching the caller.
        Try
            If xArg Is Nothing OrElse msg Is Nothing Then
                LogData("RDPro: signal dropped - no chat context")
                Return
            End If

            ' With RDPro switched off, every one-to-one signal is dropped after logging, including
            ' acks and end notices, so no OS, capability or session state changes.
            If Not RdProSettings.Enabled Then
                LogData("RDPro: signal ignored - RDProEnabled is False")
                Return
            End If

            ' Roomchat/group branch for share and invite signals.
            If msg.HasAttribute("g") Then
                ' The group attribute is tested before the fields are parsed, so group signals
                ' never record an OS or retire a capability probe on this path.
                HandleRDProGroupSignal(xArg, msg, sendername)
                Return
            End If

            ' Every later check reads this dictionary, not msg, so a key missing from it counts as
            ' missing from the signal.
            Dim f As Dictionary(Of String, String) = BuildRDProFields(msg)

            ' Both sides advertise their OS in the signature. Record the peer's.
            If f.ContainsKey("os") AndAlso Not String.IsNullOrEmpty(f("os")) Then
                ' A missing or empty os field leaves any OS recorded earlier for this chat key
                ' unchanged.
                SetRDProRemoteOs(xArg.Key, f("os").Trim())
                LogData("RDPro: remote OS for " & xArg.Key & " = " & f("os").Trim())
            End If

            ' Any signal proves the peer is capable - retire its capability probe.
            MarkRDProPeerCapable(xArg.Key)
            ' Capability is marked before the RK test below, so even a bare ack counts as proof
            ' that the peer supports RDPro.
            DisarmRDProCapabilityProbeFor(xArg.Key)
            ' A bare capability ack (RK) never starts a share.
            If f.ContainsKey("RK") AndAlso Not f.ContainsKey("P") AndAlso
                    Not f.ContainsKey("R") AndAlso Not f.ContainsKey("A") AndAlso
                    Not f.ContainsKey("C") AndAlso Not f.ContainsKey("N") Then
                ' The RK signal returns here only when none of P, R, A, C or N is present; for
                ' example {RK, P} falls through and is handled as an offer.
                LogData("RDPro: capability ack (RK) received from " _
                    & sendername & " for " & xArg.Key)
                Return
            End If

            ' Control is allowed only when B is exactly "1"; values such as "true" or " 1" give a
            ' view-only share. This one value feeds both the request prompt and the stored offer.
            Dim allowControl As Boolean = (f.ContainsKey("B") AndAlso f("B").Equals("1"))

            ' Input notice - the host's own remote-desktop process reports
            ' that something on the host's screen stopped a control click.
            If f.ContainsKey("N") Then
                ' N is tested before C, so a signal that carries both is treated as an input
                ' notice and does not end the session.
                HandleRDProInputNotice(xArg, f, sendername)
                Return
            End If

            ' The peer has RDPro switched off: move the session over to TeamTalk.
            If f.ContainsKey("C") AndAlso f.ContainsKey("F") AndAlso
                    f("F").Equals(RDPRO_PEER_OFF) AndAlso
                    RunRDProTeamTalkFallbackNow(xArg.Key, sendername _
                        & " has RDPro switched off") Then
                Return
            End If

            ' An end whose F is the peer-off reason reaches this branch only when
            ' RunRDProTeamTalkFallbackNow returned False; otherwise it is handled like any other
            ' end.
            If f.ContainsKey("C") Then
                ' The signature says which direction ended; an empty sr
                ' ends both directions.
                Dim srAttr As String = If(f.ContainsKey("sr"), f("sr").Trim().ToLowerInvariant(), String.Empty)
                ' Trace: sr="h" gives wasView True and wasHost False, so only this side's viewer
                ' direction stops. sr="v" stops only the host direction. An empty or missing sr
                ' stops both.
                Dim wasView As Boolean = srAttr.Equals("h") OrElse srAttr = ""
                Dim wasHost As Boolean = srAttr.Equals("v") OrElse srAttr = ""
                ' A direction is stopped, and its tag cleared, only if it is actually running, so
                ' a repeated end for an already stopped direction changes nothing.
                If wasView AndAlso RdProSessions.IsViewing(xArg.Key) Then
                    RdProSessions.StopDirection(xArg.Key, RdProRole.Viewer)
                    SetRDProDirTag(xArg.Key, RdProRole.Viewer, "")
                End If
                If wasHost AndAlso RdProSessions.IsHosting(xArg.Key) Then
                    RdProSessions.StopDirection(xArg.Key, RdProRole.Host)
                    SetRDProDirTag(xArg.Key, RdProRole.Host, "")
                End If
                ' The UI goes back to default only when neither direction remains; if one is still
                ' running it keeps its UI, and only the log records the partial close.
                If Not RdProSessions.IsActive(xArg.Key) Then
                    ClearRDProDirTags(xArg.Key)
                    ResetRDProUiToDefault(xArg, "peer ended/declined")
                Else
                    LogData("RDPro: peer closed one direction (sr='" & srAttr _
                        & "') for " & xArg.Key & "; opposite direction still active")
                End If

                Dim reasonStatus As String = String.Empty
                If f.ContainsKey("F") Then
                    reasonStatus = f("F")
                End If
                If f.ContainsKey("FR") Then
                    LogData(String.Format("RDPro: {0}'s side reported: {1}", sendername, f("FR")))
                End If
                ' Only a case-insensitive "declined" reason picks the decline text. Any other
                ' reason, including empty or "error", reads as an ended session. FR goes to the
                ' log only and is never shown.
                If reasonStatus.ToLower().Equals("declined") Then
                    ShowRDProStatus(String.Format("{0} {1}", sendername, ChangeLanguageForText("declined the Remote Desktop Test request.")))
                Else
                    ShowRDProStatus(String.Format("{0} {1}", sendername, ChangeLanguageForText("ended the Remote Desktop Test session.")))
                End If
                Return
            End If

            If f.ContainsKey("R") Then
                Dim descriptor As String
                If allowControl Then
                    descriptor = ChangeLanguageForText(", with mouse and keyboard control. Allow?")
                Else
                    descriptor = ChangeLanguageForText(" (view only). Allow?")
                End If
                Dim reqRecvDesc As String = String.Format("{0} {1}{2}",
                    sendername, ChangeLanguageForText("is asking to view your screen"), descriptor)
                ' AskRDPro has three outcomes. -1 does nothing, so nothing is sent to the peer. 1
                ' starts hosting. Any other value stops the host direction with reason "declined".
                Dim r As Integer = AskRDPro(reqRecvDesc)
                If r = -1 Then
                    ' Nothing to do.
                Else
                    If r <> 1 Then
                        StopRDProSession(xArg, True, "declined", "", RdProRole.Host)
                    Else
                        ' Start the P2P host on a worker thread so the UI stays responsive.
                        HookRDProEvents()
                        Dim chatKey As String = xArg.Key
                        ' Copies are captured so the worker closure uses the request's values, not
                        ' anything changed later on this thread.
                        Dim ctl As Boolean = allowControl
                        Dim who As String = sendername
                        ' On a nonzero return code the session is stopped with reason "error" and
                        ' the code is shown, for example "(code=3)"; a started share shows its popup.
                        RunRDProInBackground("host.start (view request)",
                            New Action(Sub()
                                            ' StartRDProHost returns 0 or 1, so on failure the
                                            ' error dialog reads "(code=1)". The stop uses the
                                            ' default direction arguments, not the Host role
                                            ' passed on the decline path.
                                            Dim rc As Integer = StartRDProHost(xArg, allowControl:=ctl, peerLoginName:=who)
                                            If rc <> 0 Then
                                                StopRDProSession(xArg, True, "error")
                                                ShowRDProError(ChangeLanguageForText("RDPro remote browser start failed (code=") _
                                                               & rc & ")." & Environment.NewLine &
                                                               ChangeLanguageForText("The browser side cannot download the p2p code from the Internet - for example no-Internet networks or a blocked port."))
                                            End If
                                        End Sub),
                            PresentRDProView(xArg), Nothing)
                    End If
                End If
                Return
            End If

            ' Offer branch, viewer side: the ack is sent before the fields are checked, so even an
            ' incomplete offer confirms capability to the host.
            If f.ContainsKey("P") Then
                ' Connection offer from the host: acknowledge the capability,
                ' then remember or start the viewer connection.
                SendRDProCapabilityAck(xArg)
                ' Hooking before any connect attempt lets ViewerCandidatesReady and P2PState from
                ' the viewer connection reach this window.
                HookRDProEvents()
                ' Only the address that FirstRDProAddress takes from the ip field is used for the
                ' connection.
                Dim ip As String = FirstRDProAddress(If(f.ContainsKey("ip"), f("ip"), String.Empty))
                Dim pin As String = If(f.ContainsKey("pin"), f("pin"), String.Empty)
                Dim fp As String = If(f.ContainsKey("fp"), f("fp"), String.Empty)
                Dim port As Integer = 0
                If f.ContainsKey("port") Then Integer.TryParse(f("port"), port)
                ' An offer needs an ip, a pin and a positive port; fp and cand may be empty. For
                ' example port "abc" fails TryParse, leaving port 0, so the offer is rejected.
                ' Nothing is sent back to the host.
                If String.IsNullOrEmpty(ip) OrElse String.IsNullOrEmpty(pin) OrElse port <= 0 Then
                    ShowRDProError(ChangeLanguageForText("Remote Desktop Test: incomplete connection details."))
                    Return
                End If

                Dim candString As String = String.Empty
                If f.ContainsKey("cand") Then candString = f("cand")

                ' The offer keeps the sender name and control flag, so a later accept can connect
                ' without the original message.
                Dim pendingOffer As New RdProPendingViewOffer() With {
                    .Ip = ip, .Port = port, .Pin = pin,
                    .Fingerprint = fp, .Candidates = candString,
                    .AllowControl = allowControl, .Sender = sendername}

                ' A pending view request for this chat key connects straight away;
                ' otherwise the offer is remembered per chat key and the user is asked.
                If BELREDOR.RDPro.RdProSessions.TakeViewRequestPending(xArg.Key) Then
                    ' A pending view request for this chat key connects at once, with no prompt,
                    ' and the offer is never stored.
                    StartRDProViewerConnect(xArg, pendingOffer)
                ElseIf _rdProPendingViewOffers.ContainsKey(xArg.Key) Then
                    ' Duplicate offer for the same chat key - keep only the latest data.
                    LogData("RDPro: Duplicate RD request ignored (offer already ringing) for " & xArg.Key & " id=" & fp)
                    ' A second offer while one is waiting replaces the stored data without a
                    ' second prompt, so accepting uses the newest ip, port, pin and candidates.
                    _rdProPendingViewOffers(xArg.Key) = pendingOffer
                Else
                    LogData("RDPro: RD request received (RDPro offer) from " & sendername & " for " & xArg.Key & " id=" & fp)
                    ' The offer is stored before the prompt appears, so it is already in place
                    ' under this chat key when the prompt is shown.
                    _rdProPendingViewOffers(xArg.Key) = pendingOffer
                    ShowRDProShareRequest(xArg, sendername)
                End If
                Return
            End If

            ' An answer counts only when A is exactly "1". A signal with any other A value, or
            ' with none of the handled keys, falls out of the handler without effect.
            If f.ContainsKey("A") AndAlso f("A").Equals("1") Then
                Dim viewerCandidates As String = String.Empty
                If f.ContainsKey("cand") Then
                    viewerCandidates = f("cand")
                End If
                LogData("RDPro: answer received from " & sendername & " - viewer candidates [" & viewerCandidates & "]")
                Dim chatKey As String = xArg.Key
                Dim capturedSender As String = sendername
                ShowRDProStatus(ChangeLanguageForText("Establishing a direct connection..."))
                ' Candidate punching runs on a named background thread, so this handler returns at
                ' once. IsBackground lets the process exit without waiting for it.
                Dim askPunchThread As New Thread(
                    Sub()
                        ' Failures here are not thrown back to this handler;
                        ' PunchWithHostCandidates reports them to the UI thread itself.
                        PunchWithHostCandidates(chatKey, viewerCandidates)
                    End Sub) With {.IsBackground = True, .Name = "rdpro-punch"}
                askPunchThread.Start()
                Return
            End If

        Catch ex As Exception
            LogData("HandleRDProSignal", ex)
            ' The raw exception message is shown to the user as the error text.
            ShowRDProError(ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Starts sharing this screen for the peer's view request and sends the peer the offer:
    ''' 0 when started, 1 when the host could not start.
    ''' </summary>
    Private Function StartRDProHost(xArg As ExtendsChatArgs, allowControl As Boolean, peerLoginName As String) As Integer
        ' Returns only 0 or 1. An exception from StartHost or from SendRDProOffer yields 1, and
        ' the offer is sent only after StartHost has returned.
        Try
            Dim info As RdHostInfo = RdProSessions.StartHost(xArg.Key, allowControl)
            LogData("RDPro: host started for " & peerLoginName & " on " & xArg.Key)
            SendRDProOffer(xArg, info, allowControl)
            Return 0
        Catch ex As Exception
            LogData("StartRDProHost", ex)
            Return 1
        End Try
    End Function

    ''' <summary>Hands the viewer's candidates to the running host; a failed punch is a failed direct connection.</summary>
    Private Sub PunchWithHostCandidates(chatKey As String, viewerCandidates As String)
        ' This runs on the rdpro-punch thread. A failure is posted to the UI thread and reported
        ' with the Host role, because the side that receives the answer is the host.
        Try
            RdProSessions.AddPeerCandidates(chatKey, viewerCandidates)
        Catch ex As Exception
            LogData("PunchWithHostCandidates", ex)
            RunRDProOnUi(New MethodInvoker(Sub() OnRDProP2PFailed(chatKey, ex.Message, RdProRole.Host)))
        End Try
    End Sub

#Region "Input notices - remote-desktop feedback"

    ' The last input-notice kind shown per chat key. Used to show the
    ' same dialog only once (the host repeats every nudge).

    Private Shared Sub ClearRDProInputNotice(chatKey As String)
        ' Forgetting the remembered kind means the next notice of any kind shows its dialog again;
        ' OnRDProSessionEnded calls this when no direction remains. An empty key is ignored.
        If String.IsNullOrEmpty(chatKey) Then Return
        SyncLock _rdProNoticeLock
            _rdProNoticeShown.Remove(chatKey)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Handles the host's own remote-desktop process telling that a control click did not stick.
    ''' The status is always updated; the dialog is shown only when the kind changes.
    ''' </summary>
    Private Sub HandleRDProInputNotice(xArg As ExtendsChatArgs,
            f As Dictionary(Of String, String), sendername As String)
        Try
            ' The caller enters only when N is present, so indexing is safe here. Trimming and
            ' lowercasing let " Blocked-Elevated" match the cases below.
            Dim kind As String = f("N").Trim().ToLowerInvariant()
            Dim wnd As String = If(f.ContainsKey("NW"), f("NW"), String.Empty)

            LogData("RDPro: input notice '" & kind & "' from " _
                & sendername & " (" & wnd & ")")

            ' Show the dialog only once per kind (the host repeats every nudge).
            Dim alreadyShown As Boolean
            ' The read and the write share one lock, so two notices handled at once cannot both
            ' count as new. Example: blocked-elevated twice shows one dialog. The sequence
            ' blocked-elevated, install-prompting, blocked-elevated shows two, because the middle
            ' kind replaced the remembered one.
            SyncLock _rdProNoticeLock
                Dim prior As String = Nothing
                _rdProNoticeShown.TryGetValue(xArg.Key, prior)
                alreadyShown = kind.Equals(prior)
                _rdProNoticeShown(xArg.Key) = kind
            End SyncLock

            ' Unknown kinds are only logged and still become the remembered kind.
            ' install-prompting updates the status but never opens a dialog.
            Select Case kind
                Case "blocked-elevated"
                    ' An empty NW gives the generic "A window"; otherwise the window title is
                    ' shown in quotes.
                    Dim win As String = If(String.IsNullOrEmpty(wnd),
                        ChangeLanguageForText("A window"), "'" & wnd & "'")
                    ShowRDProStatus(String.Format("{0} {1}", win, ChangeLanguageForText("needs administrator rights - your mouse and keyboard are blocked by Windows.")))
                    If Not alreadyShown Then
                        ShowRDProDialog(
                            String.Format("{0} {1} {2}{3}{4}", win, ChangeLanguageForText("on the computer of"), sendername,
                            Environment.NewLine & Environment.NewLine,
                            ChangeLanguageForText("needs administrator rights, so Windows is blocking your mouse and keyboard there. They have been asked to approve a one-time setup; once it is approved, close this remote-desktop window and share again.")),
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Case "install-prompting"
                    ShowRDProStatus(String.Format("{0} {1}", ChangeLanguageForText("Waiting for the Windows admin prompt to be approved by"), sendername))
                Case "install-installed"
                    ShowRDProStatus(ChangeLanguageForText("Administrator support installed on the other side - restart the share to use it."))
                    If Not alreadyShown Then
                        ShowRDProDialog(
                            String.Format("{0} {1}{2}{3}", ChangeLanguageForText("Administrator support is now installed on the computer of"), sendername,
                            Environment.NewLine & Environment.NewLine,
                            ChangeLanguageForText("Close this remote-desktop window and start the session again - administrator windows can then be controlled.")),
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
            End Select

        Catch ex As Exception
            ' Errors here are only logged; unlike HandleRDProSignal, no error dialog is shown.
            LogData("HandleRDProInputNotice", ex)
        End Try
    End Sub

#End Region

#Region "P2P state bridge (host) - mirrors OnTrmSFHostFailed"

    ' ================================================================
    ' RDPro - P2P FAILURE -> TEAMTALK FALLBACK FOR REMOTE DESKTOPS
    '
    ' When the direct peer connection of a remote desktop cannot be
    ' established, a pending TeamTalk fallback takes over. Without one,
    ' RDProFallbackToTeamTalk decides whether the failure stays quiet or
    ' is explained to the user.
    ' ================================================================
    ''' <summary>
    ''' Called (UI thread) when the direct connection of a chat key fails.
    ''' </summary>
    Private Sub OnRDProP2PFailed(chatKey As String, reason As String, role As RdProRole)
        ' Three outcomes, checked in order. A pending TeamTalk fallback takes over. Next, the
        ' FallbackToTeamTalk setting stops the direction quietly. Failing both, the direction
        ' stops, the calling UI ends and a warning dialog explains the cause.
        Try
            Dim xArg As ExtendsChatArgs = GetRDProArg(chatKey)
            ' A chat key this window does not own is ignored here.
            If xArg Is Nothing Then Return

            ' A pending TeamTalk fallback takes the failed connection over.
            Dim fallbackHost As IntPtr
            Dim fallbackJoin As Boolean
            ' A pending fallback stops the failed direction with notice to the peer and hands the
            ' desktop to TeamTalk; no error dialog follows.
            If TakeRDProFallbackPending(chatKey, fallbackHost, fallbackJoin) Then
                ' TakeRDProFallbackPending supplies the window handle and join flag that
                ' StartTeamTalkDesktopFallback receives unchanged.
                LogData("RDPro connect failed -> TeamTalk fallback for " _
                    & chatKey & ": " & reason)
                StopRDProSession(xArg, True, "p2p-failed", reason, role)
                StartTeamTalkDesktopFallback(xArg, fallbackHost, fallbackJoin,
                    "connect failed")
                Return
            End If

            ' With the TeamTalk fallback switched on, no error dialog is shown.
            If RdProSettings.FallbackToTeamTalk Then
                LogData("RDPro: P2P failed but TeamTalk fallback already handled it - suppressing error dialog for " & chatKey)
                ' The False argument stops the failed direction differently from the paths below,
                ' and no dialog or calling-UI cleanup follows.
                StopRDProSession(xArg, False, "p2p-failed", reason, role)
                Return
            End If
            ' Only this path ends the calling UI and shows a dialog.
            StopRDProSession(xArg, True, "p2p-failed", reason, role)
            EndRDProCallingUi(chatKey)

            ShowRDProStatus("DIRECT P2P FAILED: " & reason)

            Dim cause As String
            ' The no-candidates mark is consumed when read, so its explanation appears once per
            ' recorded mark. It outranks the IPv6 test. "no IPv6 route" matches anywhere in the
            ' reason, in any case; for example "No IPv6 route to host" gives the short text. A
            ' null reason skips that test and gets the generic NAT text.
            If TakeRDProPeerSentNoCandidates(chatKey) Then
                cause = ChangeLanguageForText("The other side sent no connection candidates, so it is running an older build and never attempts a connection back. Update that machine before testing again. No relay is used, by design.")
            ElseIf reason IsNot Nothing AndAlso reason.IndexOf("no IPv6 route", System.StringComparison.OrdinalIgnoreCase) >= 0 Then
                cause = ChangeLanguageForText("No relay is used, by design.")
            Else
                cause = ChangeLanguageForText("This usually means symmetric NAT or blocked UDP on one of the two networks. No relay is used, by design.")
            End If
            ' Placeholder {1} is used twice, so the heading, the reason and the cause are each
            ' separated by a blank line.
            ShowRDProDialog(String.Format("{0}{1}{2}{1}{3}", ChangeLanguageForText("DIRECT P2P FAILED - no direct connection could be established."), Environment.NewLine & Environment.NewLine, reason, cause), MessageBoxButtons.OK, MessageBoxIcon.Warning)

        Catch ex As Exception
            LogData("OnRDProP2PFailed", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores a per-chat flag; a later call for the same key overwrites the earlier value, and
    ''' False is stored as an entry too.
    ''' </summary>
    Private Shared Sub SetRDProPeerSentNoCandidates(chatKey As String, value As Boolean)
        If String.IsNullOrEmpty(chatKey) Then Return
        SyncLock _rdProNoCandLock
            _rdProNoCand(chatKey) = value
        End SyncLock
    End Sub

    ''' <summary>
    ''' Read-and-remove: a missing entry gives False, and a present entry is removed even when its
    ''' value is False.
    ''' </summary>
    Private Shared Function TakeRDProPeerSentNoCandidates(chatKey As String) As Boolean
        If String.IsNullOrEmpty(chatKey) Then Return False
        SyncLock _rdProNoCandLock
            Dim sentNone As Boolean = False
            If _rdProNoCand.TryGetValue(chatKey, sentNone) Then
                _rdProNoCand.Remove(chatKey)
            End If
            Return sentNone
        End SyncLock
    End Function

    ''' <summary>
    ''' Joins the chat key and the role name, for example "chat1|Host", so a chat's host and viewer
    ''' directions keep separate failure marks.
    ''' </summary>
    Private Shared Function RDProDeadKey(chatKey As String, role As RdProRole) As String
        Return chatKey & "|" & role.ToString()
    End Function

    ''' <summary>
    ''' UtcNow keeps local clock changes from stretching or shrinking the cooldown; a later failure
    ''' overwrites the earlier time.
    ''' </summary>
    Private Shared Sub MarkRDProP2PDead(chatKey As String, role As RdProRole)
        If String.IsNullOrEmpty(chatKey) Then Return
        SyncLock _rdProDeadLock
            _rdProP2PDead(RDProDeadKey(chatKey, role)) = DateTime.UtcNow
        End SyncLock
    End Sub

    Private Shared Sub ClearRDProP2PDead(chatKey As String, role As RdProRole)
        If String.IsNullOrEmpty(chatKey) Then Return
        SyncLock _rdProDeadLock
            _rdProP2PDead.Remove(RDProDeadKey(chatKey, role))
        End SyncLock
    End Sub

    ' A direction counts as dead for three minutes after its failure.
    Private Shared Function IsRDProP2PRecentlyDead(chatKey As String, role As RdProRole) As Boolean
        ' The cooldown bound is inclusive. An expired mark is removed when it is read, so stale
        ' entries stay only until their next check or clear.
        If String.IsNullOrEmpty(chatKey) Then Return False
        SyncLock _rdProDeadLock
            Dim deadAt As DateTime
            If Not _rdProP2PDead.TryGetValue(RDProDeadKey(chatKey, role), deadAt) Then
                Return False
            End If
            If (DateTime.UtcNow - deadAt).TotalMilliseconds <= RDPRO_DEAD_COOLDOWN_MS Then
                Return True
            End If
            _rdProP2PDead.Remove(RDProDeadKey(chatKey, role))
            Return False
        End SyncLock
    End Function

#End Region

#Region "RdProSessions events"

    ''' <summary>
    ''' Returns the chat arguments for the chat key only when this chat window owns it.
    ''' </summary>
    Private Function GetRDProArg(chatKey As String) As ExtendsChatArgs
        ' A key containing "conference." is looked up as a group chat. Two ownership checks
        ' follow: the form for the key must be this very instance, and the extended arguments must
        ' carry exactly the same key. Any exception gives Nothing.
        Try
            If String.IsNullOrEmpty(chatKey) Then Return Nothing
            Dim chatForm As ChatMaster
            If chatKey.Contains("conference.") Then
                chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
            Else
                chatForm = ICHAT_TABS.GetChatForm(chatKey)
            End If
            If chatForm Is Nothing OrElse chatForm IsNot Me Then Return Nothing
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, chatKey)
            If xArg Is Nothing OrElse xArg.Key <> chatKey Then Return Nothing
            Return xArg
        Catch ex As Exception
            LogData("GetRDProArg", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The flag makes later calls do nothing, so each handler is added once and no event is
    ''' delivered twice. RdUiHangMonitor starts only on the first call.
    ''' </summary>
    Private Sub HookRDProEvents()
        If Not _rdProEventsHooked Then
            _rdProEventsHooked = True
            AddHandler RdProSessions.ViewerCandidatesReady, AddressOf OnRDProViewerCandidates
            AddHandler RdProSessions.P2PState, AddressOf OnRDProP2PState
            AddHandler RdProSessions.SessionEnded, AddressOf OnRDProSessionEnded
            AddHandler RdProSessions.GroupViewersChanged, AddressOf OnRDProGroupViewersChanged
            AddHandler RdProSessions.RemoteInput, AddressOf OnRDProRemoteInput
            AddHandler RdProSessions.HostInputNotice, AddressOf OnRDProHostInputNotice
            RdUiHangMonitor.Begin(My.Forms.frmMain)
        End If
    End Sub

    ''' <summary>
    ''' The host side raises this on remote input; the cursor image is shown on the UI thread.
    ''' </summary>
    Private Sub OnRDProRemoteInput(chatKey As String)
        Try
            Dim xArg As ExtendsChatArgs = GetRDProArg(chatKey)
            If xArg Is Nothing Then Return
            RunRDProOnUi(New MethodInvoker(Sub()
                                               ShowRDProCursorImage(xArg)
                                           End Sub))
        Catch ex As Exception
            LogData("OnRDProRemoteInput", ex)
        End Try
    End Sub

    Private Sub ShowRDProCursorImage(xArg As ExtendsChatArgs)
        Try
            ' Only a missing or disposed window is recreated. Otherwise each input event just
            ' refreshes LastAccessingTime, so one window serves a whole burst of input.
            If _rdProCursorImage Is Nothing OrElse _rdProCursorImage.IsDisposed Then
                _rdProCursorImage = New CursorUserImage(0, GetRDProControllerPhoto(xArg), False)
                AddHandler _rdProCursorImage.RemoteUserImageChanged, AddressOf OnRDProCursorImageIdle
                _rdProCursorImage.Show()
            End If
            _rdProCursorImage.LastAccessingTime = Now
        Catch ex As Exception
            LogData("ShowRDProCursorImage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The user id argument is not used; any RemoteUserImageChanged event hides the image.
    ''' </summary>
    Private Sub OnRDProCursorImageIdle(rdUserID As Integer)
        HideRDProCursorImage()
    End Sub

    ''' <summary>
    ''' The handler is removed before dispose, so no idle callback arrives during teardown. Finally
    ''' clears the field even when closing fails, so the next input creates a new window.
    ''' </summary>
    Public Sub HideRDProCursorImage()
        Try
            If _rdProCursorImage Is Nothing Then Return
            RemoveHandler _rdProCursorImage.RemoteUserImageChanged, AddressOf OnRDProCursorImageIdle
            _rdProCursorImage.DisableMe()
            If Not _rdProCursorImage.IsDisposed Then
                _rdProCursorImage.Close()
            End If
            _rdProCursorImage.Dispose()
        Catch ex As Exception
            LogData("HideRDProCursorImage", ex)
        Finally
            _rdProCursorImage = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' In a one-to-one chat the peer's user id is used, since the peer is the one controlling. A
    ''' group, a room or a missing ToUser falls back to the local user id. A user id outside Int32
    ''' range makes CInt throw, which is caught and gives Nothing.
    ''' </summary>
    Private Function GetRDProControllerPhoto(xArg As ExtendsChatArgs) As Image
        Try
            Dim userId As Long = 0
            If xArg IsNot Nothing AndAlso Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso xArg.ToUser IsNot Nothing Then
                userId = xArg.ToUser.UserId
            Else
                userId = ExClient.Client().UserId
            End If
            Dim photoUser As LUser = UserCollection.GetUser(CInt(userId))
            If photoUser Is Nothing Then Return Nothing
            Return GetUserPhotofromkey(photoUser.PhotoKey, CInt(userId))
        Catch ex As Exception
            LogData("GetRDProControllerPhoto", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The notice comes from this side's host process and is forwarded to the viewing peer on the
    ''' UI thread.
    ''' </summary>
    Private Sub OnRDProHostInputNotice(chatKey As String, kind As String, detail As String)
        Try
            Dim xArg As ExtendsChatArgs = GetRDProArg(chatKey)
            If xArg Is Nothing Then Return
            RunRDProOnUi(New MethodInvoker(Sub()
                                               SendRDProInputNotice(xArg, kind, detail)
                                           End Sub))
        Catch ex As Exception
            LogData("OnRDProHostInputNotice", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an input notice of the local host process to the viewing peer (one-to-one, Windows peers only).
    ''' </summary>
    Private Sub SendRDProInputNotice(xArg As ExtendsChatArgs, kind As String, detail As String)
        Try
            ' Nothing is sent without chat arguments or a send key, in a group or room, or to a
            ' peer recorded as non-Windows.
            If xArg Is Nothing OrElse xArg.SendKey Is Nothing Then Return
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then Return
            If IsRemoteOsNonWindows(xArg.Key) Then Return
            Dim notice As New Message()
            notice.Type = MessageType.command
            notice.To = xArg.SendKey
            notice.SetAttribute("mt", 2)
            notice.SetAttribute("cmd", 154)
            notice.SetAttribute("N", kind)
            If Not String.IsNullOrEmpty(detail) Then
                Dim wnd As String = detail
                ' NW is cut to its first 200 characters, so a 250-character title is sent as 200.
                ' An empty detail omits NW, and the receiver then shows "A window".
                If wnd.Length > 200 Then
                    wnd = wnd.Substring(0, 200)
                End If
                notice.SetAttribute("NW", wnd)
            End If
            ExClient.Client().Send(notice)
            LogData("RDPro: input notice '" & kind & "' sent to " & GetRDProPeerName(xArg))
        Catch ex As Exception
            LogData("SendRDProInputNotice", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the ended role's tag is cleared. Full cleanup (tags, notice memory, cursor image, UI
    ''' reset) runs only if IsActive, checked when the posted work runs, reports no direction left.
    ''' </summary>
    Private Sub OnRDProSessionEnded(chatKey As String, role As RdProRole, reason As String)
        Try
            Dim xArg As ExtendsChatArgs = GetRDProArg(chatKey)
            If xArg Is Nothing Then Return
            RunRDProOnUi(New MethodInvoker(Sub()
                                               SetRDProDirTag(xArg.Key, role, "")
                                               If Not RdProSessions.IsActive(xArg.Key) Then
                                                   ClearRDProDirTags(xArg.Key)
                                                   ClearRDProInputNotice(xArg.Key)
                                                   HideRDProCursorImage()
                                                   ResetRDProUiToDefault(xArg, reason)
                                               End If
                                           End Sub))
        Catch ex As Exception
            LogData("OnRDProSessionEnded", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ownership is checked before posting and again on the UI thread, because the window may stop
    ''' owning the key between the two checks.
    ''' </summary>
    Private Sub OnRDProViewerCandidates(chatKey As String, candidates As String)
        Try
            If GetRDProArg(chatKey) Is Nothing Then Return
            RunRDProOnUi(New MethodInvoker(Sub()
                                               Dim xArg As ExtendsChatArgs = GetRDProArg(chatKey)
                                               If xArg Is Nothing OrElse xArg.SendKey Is Nothing Then Return
                                               Dim answer As New Message()
                                               answer.Type = MessageType.command
                                               answer.To = xArg.SendKey
                                               answer.SetAttribute("mt", 2)
                                               answer.SetAttribute("cmd", 154)
                                               ' The peer's HandleRDProSignal acts on an answer
                                               ' only when A equals "1", and passes cand on to the
                                               ' punch thread.
                                               answer.SetAttribute("A", "1")
                                               answer.SetAttribute("cand", candidates)
                                               ExClient.Client().Send(answer)
                                               LogData("RDPro: answer sent to " & GetRDProPeerName(xArg) & " - viewer candidates [" & candidates & "]")
                                           End Sub))
        Catch ex As Exception
            LogData("OnRDProViewerCandidates", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Work is posted only when the handle exists and the caller is off the UI thread; otherwise it
    ''' runs right away on the calling thread. The Try covers only the posting, not posted work that
    ''' runs later.
    ''' </summary>
    Private Sub RunRDProOnUi(work As MethodInvoker)
        If work Is Nothing Then Return
        Try
            If IsHandleCreated AndAlso InvokeRequired Then
                BeginInvoke(work)
            Else
                work.Invoke()
            End If
        Catch ex As Exception
            LogData("RunRDProOnUi", ex)
        End Try
    End Sub

    ''' <summary>
    ''' isGroup is worked out before posting. A Failed state marks the direction dead in every chat,
    ''' but only one-to-one chats run the fallback or dialog handling. Connected clears the mark,
    ''' and other states are only logged. State names are compared case-insensitively.
    ''' </summary>
    Private Sub OnRDProP2PState(chatKey As String, role As RdProRole, state As String, detail As String)
        Try
            Dim xArg As ExtendsChatArgs = GetRDProArg(chatKey)
            If xArg Is Nothing Then Return
            Dim isGroup As Boolean = xArg.IsGroupChat OrElse xArg.IsChatRoom
            RunRDProOnUi(New MethodInvoker(Sub()
                                               LogData("RDPro: p2p " & role.ToString() & " state '" & state & "' for " & xArg.Key & " (" & detail & ")")
                                               If String.Equals(state, "Failed", StringComparison.OrdinalIgnoreCase) Then
                                                   MarkRDProP2PDead(chatKey, role)
                                                   If Not isGroup Then
                                                       OnRDProP2PFailed(chatKey, detail, role)
                                                   End If
                                               ElseIf String.Equals(state, "Connected", StringComparison.OrdinalIgnoreCase) Then
                                                   ClearRDProP2PDead(chatKey, role)
                                               End If
                                           End Sub))
        Catch ex As Exception
            LogData("OnRDProP2PState", ex)
        End Try
    End Sub

#End Region

End Class
