' Handles the remote-desktop (RDPro) signalling for a chat window. Outgoing cmd 154 chat messages
' offer, request, acknowledge and stop sharing, and OnRDProSignal routes incoming ones to session
' dispatch, viewer connect or teardown. Per-chat fallback data (a window handle, a desktop flag
' and a set of capable peers) lives in shared collections guarded by _rdProFallbackLock. Two Forms
' timers, each holding one chat key at a time, run RunRDProTeamTalkFallbackNow when a peer neither
' acknowledges nor connects in time. StopRDProSession is the common teardown for local stops, the
' timers and incoming stop messages.
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports ICSharpCode.SharpZipLib
Imports System.Data.Entity
Imports System.Media
Imports System.Text.RegularExpressions
Imports NAudio.Wave
Imports OM.DragDrop
Imports System.Security.Cryptography
Imports System.Reflection

Partial Public Class ChatMaster

    Inherits OM.Plugin.Details


#Region "RDPro"



    ''' <summary>
    ''' Collects one message's signalling values into a case-insensitive map. The listed XML
    ''' attributes are read first, then the top-level properties of a JSON object body, which
    ''' overwrite attributes of the same name. For example, attribute B="0" with body
    ''' {"B":true,"from":"x"} ends as B="1" with no "from" key. Nested objects, arrays and nulls are
    ''' skipped. Any exception, such as a braced body that fails to parse, is swallowed, and the map
    ''' built so far is returned.
    ''' </summary>
    Private Shared Function BuildRDProFields(ByVal msg As OM.Packet.protocol.client.Message) As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            If msg Is Nothing Then Return fields
            Dim xmlAttrs() As String = {"R", "P", "A", "C", "B", "ip", "port", "cand", _
                "pin", "fp", "os", "g", "gn", "wn", "F", "FR", "sr", "N", "NW"}
            For Each a As String In xmlAttrs
                If msg.HasAttribute(a) Then
                    Dim av As String = msg.GetAttribute(a)
                    ' An attribute reported present but returning Nothing is left out rather than
                    ' stored as an empty value.
                    If av IsNot Nothing Then fields(a) = av
                End If
            Next
            Dim b As String = msg.Body
            If Not String.IsNullOrEmpty(b) Then
                b = b.Trim()
                ' A body is treated as JSON only if, after trimming, it starts with { and ends
                ' with }; any other body text adds nothing.
                If b.StartsWith("{") AndAlso b.EndsWith("}") Then
                    Dim jo As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(b)
                    For Each prop As Newtonsoft.Json.Linq.JProperty In jo.Properties()
                        If String.Equals(prop.Name, "from", StringComparison.OrdinalIgnoreCase) Then Continue For
                        Select Case prop.Value.Type
                            Case Newtonsoft.Json.Linq.JTokenType.[String], _
                                 Newtonsoft.Json.Linq.JTokenType.[Integer], Newtonsoft.Json.Linq.JTokenType.[Float]
                                fields(prop.Name) = prop.Value.ToString()
                            Case Newtonsoft.Json.Linq.JTokenType.[Boolean]
                                ' Booleans are stored as "1"/"0", so they compare the same way as
                                ' attribute flags such as B="1".
                                fields(prop.Name) = If(CBool(prop.Value), "1", "0")
                        End Select
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
        Return fields
    End Function


    ''' <summary>
    ''' Records the window handle and desktop flag to use if the fallback later runs for this chat.
    ''' A second call for the same key replaces both values, and an empty key is ignored. Both
    ''' dictionaries are written under one lock, so TakeRDProFallbackPending reads them as a pair.
    ''' </summary>
    Private Shared Sub SetRDProFallbackPending(ByVal chatKey As String, ByVal hShareWnd As IntPtr, ByVal shareDesktop As Boolean)
        If String.IsNullOrEmpty(chatKey) Then Return
        SyncLock _rdProFallbackLock
            _rdProFallbackHwnd(chatKey) = hShareWnd
            _rdProFallbackDesktop(chatKey) = shareDesktop
        End SyncLock
    End Sub


    ''' <summary>
    ''' Drops the pending fallback for a chat without running it. StopRDProSession calls this once
    ''' no direction of the session remains.
    ''' </summary>
    Private Shared Sub ClearRDProFallbackPending(ByVal chatKey As String)
        If String.IsNullOrEmpty(chatKey) Then Return
        SyncLock _rdProFallbackLock
            _rdProFallbackHwnd.Remove(chatKey)
            _rdProFallbackDesktop.Remove(chatKey)
        End SyncLock
    End Sub


    ''' <summary>
    ''' Only the handle dictionary is checked; the methods here add and remove entries in both
    ''' dictionaries together.
    ''' </summary>
    Private Shared Function IsRDProFallbackPendingForChat(ByVal chatKey As String) As Boolean
        If String.IsNullOrEmpty(chatKey) Then Return False
        SyncLock _rdProFallbackLock
            Return _rdProFallbackHwnd.ContainsKey(chatKey)
        End SyncLock
    End Function


    ''' <summary>
    ''' Reads and removes the pending fallback in one locked step, so only one caller (the probe
    ''' tick, the fallback tick or a direct call) gets True; the others get False. When the key is
    ''' empty or nothing is pending, the outputs stay at a zero handle with shareDesktop True.
    ''' </summary>
    Private Shared Function TakeRDProFallbackPending(ByVal chatKey As String, _
                                                     ByRef hShareWnd As IntPtr, _
                                                     ByRef shareDesktop As Boolean) As Boolean
        hShareWnd = IntPtr.Zero
        shareDesktop = True
        If String.IsNullOrEmpty(chatKey) Then Return False
        SyncLock _rdProFallbackLock
            If _rdProFallbackHwnd.TryGetValue(chatKey, hShareWnd) Then
                ' If the handle exists but the desktop entry does not, TryGetValue sets
                ' shareDesktop to False, not to the True default above.
                _rdProFallbackDesktop.TryGetValue(chatKey, shareDesktop)
                _rdProFallbackHwnd.Remove(chatKey)
                _rdProFallbackDesktop.Remove(chatKey)
                Return True
            End If
        End SyncLock
        Return False
    End Function


    ''' <summary>
    ''' Arms a one-shot wait for the given chat. Any earlier timer is torn down first, which also
    ''' disarms the capability probe, so only the latest chat key has a fallback wait. Tick runs on
    ''' the UI thread because this is a Forms timer, and the tick handler disarms the timer on its
    ''' first tick.
    ''' </summary>
    Private Sub ArmRDProFallbackTimer(ByVal chatKey As String)
        Try
            DisarmRDProFallbackTimer()
            _rdProFallbackTimerKey = chatKey
            _rdProFallbackTimer = New System.Windows.Forms.Timer()
            _rdProFallbackTimer.Interval = RDPRO_FALLBACK_WAIT_MS
            AddHandler _rdProFallbackTimer.Tick, AddressOf OnRDProFallbackTimerTick
            _rdProFallbackTimer.Start()
            OM.Common.Func.LogData("RDPro: fallback timer armed (" & 45 & "s) for " & chatKey)
        Catch ex As Exception
            OM.Common.Func.LogData("ArmRDProFallbackTimer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stops, unhooks and disposes the timer, then clears its key; both tick handlers return early
    ''' on an empty key. Cancelling the fallback wait also cancels the shorter capability probe,
    ''' whichever chat the probe was armed for.
    ''' </summary>
    Private Sub DisarmRDProFallbackTimer()
        Try
            If _rdProFallbackTimer IsNot Nothing Then
                _rdProFallbackTimer.Stop()
                RemoveHandler _rdProFallbackTimer.Tick, AddressOf OnRDProFallbackTimerTick
                _rdProFallbackTimer.Dispose()
                _rdProFallbackTimer = Nothing
            End If
            _rdProFallbackTimerKey = String.Empty
            DisarmRDProCapabilityProbe()
        Catch ex As Exception
            OM.Common.Func.LogData("DisarmRDProFallbackTimer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only adds to the set. No method here removes a key, so a peer marked once stays marked for
    ''' as long as the shared set lives.
    ''' </summary>
    Private Shared Sub MarkRDProPeerCapable(ByVal chatKey As String)
        If String.IsNullOrEmpty(chatKey) Then Return
        SyncLock _rdProFallbackLock
            _rdProCapablePeers.Add(chatKey)
        End SyncLock
    End Sub

    Private Shared Function IsRDProPeerKnownCapable(ByVal chatKey As String) As Boolean
        If String.IsNullOrEmpty(chatKey) Then Return False
        SyncLock _rdProFallbackLock
            Return _rdProCapablePeers.Contains(chatKey)
        End SyncLock
    End Function

    ''' <summary>
    ''' Starts the shorter probe that runs the fallback if it is not disarmed before it fires. It is
    ''' not armed for peers already marked capable, or for non-Windows peers, which the log treats
    ''' as RDPro-only. Arming replaces any probe running for another chat.
    ''' </summary>
    Private Sub ArmRDProCapabilityProbe(ByVal chatKey As String)
        Try
            If String.IsNullOrEmpty(chatKey) Then Return
            If IsRDProPeerKnownCapable(chatKey) Then
                OM.Common.Func.LogData("RDPro: capability probe not armed - " & chatKey & " already known RDPro-capable")
                Return
            End If

            If IsRemoteOsNonWindows(chatKey) Then
                OM.Common.Func.LogData("RDPro: capability probe not armed - " & chatKey & " is a non-Windows peer (RDPro-only)")
                Return
            End If
            DisarmRDProCapabilityProbe()
            _rdProProbeTimerKey = chatKey
            _rdProProbeTimer = New System.Windows.Forms.Timer()
            _rdProProbeTimer.Interval = RDPRO_CAPABILITY_PROBE_MS
            AddHandler _rdProProbeTimer.Tick, AddressOf OnRDProCapabilityProbeTick
            _rdProProbeTimer.Start()
            OM.Common.Func.LogData("RDPro: capability probe armed (" & 10 & "s) for " & chatKey)
        Catch ex As Exception
            OM.Common.Func.LogData("ArmRDProCapabilityProbe", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Affects only the probe timer; the fallback timer keeps running.
    ''' </summary>
    Private Sub DisarmRDProCapabilityProbe()
        Try
            If _rdProProbeTimer IsNot Nothing Then
                _rdProProbeTimer.Stop()
                RemoveHandler _rdProProbeTimer.Tick, AddressOf OnRDProCapabilityProbeTick
                _rdProProbeTimer.Dispose()
                _rdProProbeTimer = Nothing
            End If
            _rdProProbeTimerKey = String.Empty
        Catch ex As Exception
            OM.Common.Func.LogData("DisarmRDProCapabilityProbe", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disarms only when the probe belongs to this chat, so ending one chat's session leaves
    ''' another chat's probe in place.
    ''' </summary>
    Private Sub DisarmRDProCapabilityProbeFor(ByVal chatKey As String)
        Try
            If String.IsNullOrEmpty(chatKey) Then Return
            If String.Equals(_rdProProbeTimerKey, chatKey) Then DisarmRDProCapabilityProbe()
        Catch ex As Exception
            OM.Common.Func.LogData("DisarmRDProCapabilityProbeFor", ex)
        End Try
    End Sub


    ''' <summary>
    ''' The key is read before disarming because disarming clears _rdProProbeTimerKey. When the
    ''' probe expires, the fallback runs at once instead of waiting for the longer fallback timer.
    ''' </summary>
    Private Sub OnRDProCapabilityProbeTick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim key As String = _rdProProbeTimerKey
            DisarmRDProCapabilityProbe()
            If String.IsNullOrEmpty(key) Then Return
            RunRDProTeamTalkFallbackNow(key, "peer did not acknowledge RDPro within " & 10 & "s (likely an older version)")
        Catch ex As Exception
            OM.Common.Func.LogData("OnRDProCapabilityProbeTick", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Uses the same read-then-disarm order as the probe tick. Disarming here also cancels any
    ''' probe.
    ''' </summary>
    Private Sub OnRDProFallbackTimerTick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim key As String = _rdProFallbackTimerKey
            DisarmRDProFallbackTimer()
            If String.IsNullOrEmpty(key) Then Return
            RunRDProTeamTalkFallbackNow(key, "no RDPro connection after " & 45 & "s")
        Catch ex As Exception
            OM.Common.Func.LogData("OnRDProFallbackTimerTick", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Shared by both timer ticks. Nothing is stopped unless a pending fallback entry could still
    ''' be taken; otherwise the result is False. The chat is looked up by its RDPro key first, then
    ''' through GetExtendsArg. The RDPro session is stopped with notifyPeer True before the other
    ''' desktop share starts, so the peer receives a stop carrying the reason.
    ''' </summary>
    Private Function RunRDProTeamTalkFallbackNow(ByVal key As String, ByVal why As String) As Boolean
        Try
            If String.IsNullOrEmpty(key) Then Return False
            ' When the probe fires for the same chat as the fallback timer, the longer timer is
            ' cancelled here so it does not tick later for an entry that is already taken.
            If String.Equals(_rdProFallbackTimerKey, key) Then DisarmRDProFallbackTimer()

            Dim hShare As IntPtr
            Dim shareDesktop As Boolean
            If Not TakeRDProFallbackPending(key, hShare, shareDesktop) Then Return False

            Dim xArg As ExtendsChatArgs = GetRDProArg(key)
            If xArg Is Nothing Then xArg = GetExtendsArg()
            If xArg Is Nothing Then Return False

            OM.Common.Func.LogData("RDPro: " & why & " -> TeamTalk fallback for " & key)
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                StopRDProGroup(xArg, True)
            Else
                ' A one-to-one chat stops only its Host direction, with F=rdpro-timeout, which the
                ' receiving side checks in OnRDProSignal.
                StopRDProSession(xArg, True, "rdpro-timeout", "", BELREDOR.RDPro.RdProRole.Host)
            End If
            StartTeamTalkDesktopFallback(xArg, hShare, shareDesktop, why)
            Return True
        Catch ex As Exception
            OM.Common.Func.LogData("RunRDProTeamTalkFallbackNow", ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Answers an offer when RDPro is switched off on this side. Only chat-type P=1 messages from
    ''' another user are answered, and messages with gkey are ignored. A group offer (g present)
    ''' gets F=1 with the same g echoed back. A direct offer gets a stop with C=1, sr=v and F set to
    ''' RDPRO_PEER_OFF.
    ''' </summary>
    Public Shared Sub ReplyRDProSwitchedOff(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            If msg Is Nothing OrElse msg.From Is Nothing OrElse msg.Type <> OM.Packet.protocol.client.MessageType.chat Then Return
            If msg.HasAttribute("gkey") Then Return
            ' Messages from this client's own user id are skipped, so a client does not answer its
            ' own offer.
            If UserID(msg.From) = ExClient.Client().UserId Then Return
            If Not msg.HasAttribute("P") OrElse Not msg.GetAttribute("P").Equals("1") Then Return

            Dim nc As New OM.Packet.protocol.client.Message
            nc.Type = OM.Packet.protocol.client.MessageType.chat
            nc.To = msg.From
            nc.SetAttribute("mt", 2)
            nc.SetAttribute("cmd", 154)
            If msg.HasAttribute("g") Then
                nc.SetAttribute("F", "1")
                nc.SetAttribute("g", msg.GetAttribute("g"))
            Else
                nc.SetAttribute("C", "1")
                nc.SetAttribute("sr", "v")
                nc.SetAttribute("F", RDPRO_PEER_OFF)
            End If
            ExClient.Client().Send(nc)
            OM.Common.Func.LogData("RDPro: offer from " & msg.From.ToString() & " answered '" & If(msg.HasAttribute("g"), "F=1 (group)", RDPRO_PEER_OFF) & "' - RDPro is switched off here, sharer uses TeamTalk")
        Catch ex As Exception
            OM.Common.Func.LogData("ReplyRDProSwitchedOff", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Group chats go to OnRDProGroupShare. One-to-one hosting starts through RunRDProInBackground
    ''' with a work delegate and a second delegate that restores the viewer tag and shows or hides
    ''' the view. The option popup is closed before the chat check, so it closes even when no chat
    ''' is found.
    ''' </summary>
    Private Sub OnRDProShareMyScreen(ByVal allowControl As Boolean)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            OnRDProOptionClose()
            If xArg Is Nothing Then Exit Try
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                OnRDProGroupShare(xArg, allowControl, 0L)
                Exit Try
            End If
            HookRDProEvents()

            Dim key As String = xArg.Key
            ' These locals are captured by both lambdas: the first fills them and the second reads
            ' them, so the second must not run before the first.
            Dim oldTagShareScreen As String = Nothing
            Dim hider As Action = Nothing
            Dim presenter As Action = Nothing
            RunRDProInBackground("host.start (share my screen)", _
                Sub()
                    ' The old viewer tag is saved; the second delegate writes it back, even when it is
                    ' Nothing. With no session yet, the tag is set to R for the start. With a session
                    ' running, the existing view is hidden instead.
                    oldTagShareScreen = RDProDirTag(key, BELREDOR.RDPro.RdProRole.Viewer)
                    If Not BELREDOR.RDPro.RdProSessions.IsActive(key) Then
                        SetRDProDirTag(key, BELREDOR.RDPro.RdProRole.Viewer, "R")
                        presenter = PresentRDProView(xArg)
                    Else
                        hider = HideRDProView(key, True)
                    End If
                    ' StartHost supplies the address, port, pin, fingerprint and candidates that
                    ' the offer carries.
                    SendRDProOffer(xArg, BELREDOR.RDPro.RdProSessions.StartHost(key, allowControl), allowControl)

                    ShowRDProStatus(Modcommon.ChangeLanguageForText("Preparing your screen for sharing..."))
                End Sub, _
                Sub()
                    If hider IsNot Nothing Then hider()
                    If presenter IsNot Nothing Then presenter()
                    SetRDProDirTag(key, BELREDOR.RDPro.RdProRole.Viewer, oldTagShareScreen)
                End Sub, _
                Nothing)
        Catch ex As Exception
            OM.Common.Func.LogData("OnRDProShareMyScreen", ex)
            ShowRDProError(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Sends the host's connection details as attributes of a P=1 message, with B telling whether
    ''' the viewer may control. The inner Try only feeds a log line about the peer's status, so a
    ''' failure there cannot block the send. After sending, a missing public candidate raises a
    ''' warning. Errors are logged and shown, with no retry.
    ''' </summary>
    Private Sub SendRDProOffer(ByVal xArg As ExtendsChatArgs, ByVal info As BELREDOR.RDPro.RdHostInfo, ByVal allowControl As Boolean)
        Try
            Dim nc As New OM.Packet.protocol.client.Message()
            nc.Type = OM.Packet.protocol.client.MessageType.chat
            nc.To = xArg.SendKey
            nc.SetAttribute("mt", 2)
            nc.SetAttribute("cmd", 154)
            nc.SetAttribute("P", "1")
            nc.SetAttribute("ip", info.Address)
            nc.SetAttribute("port", info.Port.ToString())
            nc.SetAttribute("pin", info.Pin)
            nc.SetAttribute("fp", info.Fingerprint)
            ' IIf returns Object, and SetAttribute receives "1" or "0".
            nc.SetAttribute("B", IIf(allowControl, "1", "0"))
            nc.SetAttribute("cand", info.Candidates)
            Try
                Dim peerStatus As String = "unknown"
                If xArg.ToUser IsNot Nothing Then
                    Dim pu As LUser = UserCollection.GetUser(CInt(xArg.ToUser.UserId))
                    If pu IsNot Nothing Then peerStatus = pu.UserStatus.ToString()
                End If
                OM.Common.Func.LogData("RDPro: offer target=" & xArg.SendKey.ToString() & " peerStatus=" & peerStatus)
            Catch
            End Try
            OM.Common.Func.LogData(String.Format("RDPro: offer SEND START to={0} (name={1}) cmd=154 P=1 request_id(fp)={2} B={3}", _
                xArg.SendKey, GetRDProPeerName(xArg), info.Fingerprint, IIf(allowControl, "1", "0")))
            ExClient.Client().Send(nc)
            OM.Common.Func.LogData(String.Format("RDPro: offer SEND OK -> sent to {0} (to={6}) ip={1} port={2} fp={3} B={4} cand=[{5}]", _
                GetRDProPeerName(xArg), info.Address, info.Port, info.Fingerprint, IIf(allowControl, "1", "0"), info.Candidates, xArg.SendKey))
            WarnIfNoPublicCandidate(info)
        Catch ex As Exception
            OM.Common.Func.LogData("SendRDProOffer", ex)
            ShowRDProError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends RK=1 to a one-to-one peer; group chats and a Nothing argument send nothing.
    ''' OnRDProSignal calls this right after accepting a view request.
    ''' </summary>
    Private Sub SendRDProCapabilityAck(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Return
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then Return
            Dim nc As New OM.Packet.protocol.client.Message()
            nc.Type = OM.Packet.protocol.client.MessageType.chat
            nc.To = xArg.SendKey
            nc.SetAttribute("mt", 2)
            nc.SetAttribute("cmd", 154)
            nc.SetAttribute("RK", "1")
            ExClient.Client().Send(nc)
            OM.Common.Func.LogData("RDPro: sent capability ack (RK=1) to " & xArg.SendKey.ToString())
        Catch ex As Exception
            OM.Common.Func.LogData("SendRDProCapabilityAck", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Warns only when RdProSessions.HasPublicCandidate rejects the candidate list. The reason text
    ''' prefers the host's own Warnings and otherwise shows the raw candidates. A status line and a
    ''' modal dialog both appear, after the offer has already gone out.
    ''' </summary>
    Private Sub WarnIfNoPublicCandidate(ByVal info As BELREDOR.RDPro.RdHostInfo)
        Try
            If info Is Nothing OrElse BELREDOR.RDPro.RdProSessions.HasPublicCandidate(info.Candidates) Then Exit Sub

            Dim why As String = info.Warnings
            If String.IsNullOrEmpty(why) Then why = "candidates: " & info.Candidates
            OM.Common.Func.LogData("RDPro: WARNING - no public address gathered; " & why)
            ShowRDProStatus(Modcommon.ChangeLanguageForText("No public address for this PC - the other side may not reach it."))
            ' Placeholder {0} is the main message, {1} a blank line, {2} the reason and {3} the
            ' advice.
            ShowRDProDialog(String.Format("{0}{1}{2}{1}{3}", _
                Modcommon.ChangeLanguageForText("No public address could be found for this PC, so the other side will probably not be able to connect."), _
                Environment.NewLine & Environment.NewLine, why, _
                Modcommon.ChangeLanguageForText("Check this PC's internet connection, then share again.")), _
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Catch ex As Exception
            OM.Common.Func.LogData("WarnIfNoPublicCandidate", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Asks a one-to-one peer to share its screen; group chats go to OnRDProGroupJoin. The view
    ''' request is marked pending in RdProSessions before R=1 is sent, so a fast reply handled by
    ''' OnRDProSignal already sees the pending state. The viewer tag R is set only after the send
    ''' succeeds.
    ''' </summary>
    Private Sub OnRDProViewTheirScreen(ByVal allowControl As Boolean)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            OnRDProOptionClose()
            If xArg Is Nothing Then Exit Try

            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                OnRDProGroupJoin(xArg, allowControl)
                Exit Try
            End If

            HookRDProEvents()
            BELREDOR.RDPro.RdProSessions.MarkViewRequestPending(xArg.Key)
            Dim nc As New OM.Packet.protocol.client.Message()
            nc.Type = OM.Packet.protocol.client.MessageType.chat
            nc.To = xArg.SendKey
            nc.SetAttribute("mt", 2)
            nc.SetAttribute("cmd", 154)
            nc.SetAttribute("R", "1")
            nc.SetAttribute("B", IIf(allowControl, "1", "0"))
            ExClient.Client().Send(nc)


            SetRDProDirTag(xArg.Key, BELREDOR.RDPro.RdProRole.Viewer, "R")
            ShowRDProStatus(String.Format("{0} {1}", Modcommon.ChangeLanguageForText("Waiting for"), GetRDProPeerName(xArg)))

        Catch ex As Exception
            OM.Common.Func.LogData("OnRDProViewTheirScreen", ex)
            ShowRDProError(ex.Message)
        End Try
    End Sub


#Region "RDPro UI Transitions"


    ''' <summary>
    ''' Records this chat as the pending call in Modcommon and starts the ringing UI. Group chats
    ''' show the "Calling..." text and ring only if no voice or video request is already ringing.
    ''' One-to-one chats set remotedesktopTag to R, switch the RD buttons and always ring.
    ''' </summary>
    Private Sub StartRDProCallingUi(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            Modcommon.CALLREQUEST = True
            Modcommon.CALLREQUEST_KEY = xArg.Key
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                xArg.CallingMessage = Modcommon.ChangeLanguageForText("Calling...")
                SetChatStatus(xArg.CallingMessage)
                If Not IsVoiceVideoRequestRinging(xArg) Then Playring()
            Else
                xArg.remotedesktopTag = "R"
                Togglevideobuttons(xArg, "R", "RD", True)
                Playring()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("StartRDProCallingUi", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Undoes StartRDProCallingUi. Ringing always stops, but the global call flag is cleared only
    ''' when it belongs to this chat. remotedesktopTag is cleared only while it is still R, so any
    ''' other tag set in the meantime survives. Errors from hiding the request panel are ignored.
    ''' </summary>
    Private Sub EndRDProCallingUi(ByVal chatKey As String)
        Try
            StopRinging()
            If String.Equals(Modcommon.CALLREQUEST_KEY, chatKey) Then Modcommon.CALLREQUEST = False
            Dim xArg As ExtendsChatArgs = GetRDProArg(chatKey)
            If xArg Is Nothing Then Exit Sub
            If xArg.remotedesktopTag.Equals("R") Then xArg.remotedesktopTag = String.Empty
            xArg.reqPanel = False
            Try
                reqPanel.Visible = False
            Catch
            End Try
            ToggleVoipNotification(xArg, False)
            ClearCallingMessage(xArg)
        Catch ex As Exception
            OM.Common.Func.LogData("EndRDProCallingUi", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Stops either one direction of a one-to-one session or a whole group session, and optionally
    ''' notifies the peer. In a one-to-one chat whose opposite direction is still active, only the
    ''' host calling UI ends. Fallback state, tags and UI are reset only when nothing remains. For
    ''' example, stopping Host while still viewing leaves the view and its pending fallback entry in
    ''' place.
    ''' </summary>
    Public Sub StopRDProSession(ByVal xArg As ExtendsChatArgs, ByVal notifyPeer As Boolean, _
                                Optional ByVal reason As String = "", _
                                Optional ByVal detail As String = "", _
                                Optional ByVal role As BELREDOR.RDPro.RdProRole = BELREDOR.RDPro.RdProRole.Host)
        Try
            If xArg Is Nothing Then Exit Sub
            HideRDProCursorImage()
            Dim isGroup As Boolean = xArg.IsGroupChat OrElse xArg.IsChatRoom
            ' The host popup is hidden for groups and for the Host direction; stopping only the
            ' Viewer direction leaves it.
            If isGroup OrElse role = BELREDOR.RDPro.RdProRole.Host Then HideRDProHostPopup(xArg.Key)

            If isGroup Then
                ClearRDProFallbackPending(xArg.Key)
                DisarmRDProFallbackTimer()

                BELREDOR.RDPro.RdProSessions.StopSession(xArg.Key)
                ResetRDProUiToDefault(xArg, If(String.IsNullOrEmpty(reason), "session stopped", reason))

            Else
                BELREDOR.RDPro.RdProSessions.StopDirection(xArg.Key, role)
                SetRDProDirTag(xArg.Key, role, "")
                If BELREDOR.RDPro.RdProSessions.IsActive(xArg.Key) Then

                    If role = BELREDOR.RDPro.RdProRole.Host Then EndRDProCallingUi(xArg.Key)
                    OM.Common.Func.LogData("RDPro: stopped " & role.ToString() & " direction for " & xArg.Key & " (" & reason & "); opposite direction still active")

                Else

                    ClearRDProFallbackPending(xArg.Key)
                    If String.Equals(_rdProFallbackTimerKey, xArg.Key) Then DisarmRDProFallbackTimer()
                    DisarmRDProCapabilityProbeFor(xArg.Key)
                    ClearRDProDirTags(xArg.Key)
                    ResetRDProUiToDefault(xArg, If(String.IsNullOrEmpty(reason), "session stopped", reason))
                End If
            End If

            ' The stop message carries C=1, sr=h or v for one-to-one chats, F=reason and
            ' FR=detail. A detail longer than RDPRO_MAX_DETAIL is cut to that many leading
            ' characters. Callers handling an incoming stop pass notifyPeer False, so a stop is
            ' never echoed back.
            If notifyPeer AndAlso xArg.SendKey IsNot Nothing Then
                Dim nc As New OM.Packet.protocol.client.Message()
                nc.Type = OM.Packet.protocol.client.MessageType.chat
                nc.To = xArg.SendKey
                nc.SetAttribute("mt", 2)
                nc.SetAttribute("cmd", 154)
                nc.SetAttribute("C", "1")
                ' Groups omit sr because the whole session is stopped.
                If Not isGroup Then _
                    nc.SetAttribute("sr", If(role = BELREDOR.RDPro.RdProRole.Host, "h", "v"))
                If Not String.IsNullOrEmpty(reason) Then nc.SetAttribute("F", reason)
                If Not String.IsNullOrEmpty(detail) Then
                    If detail.Length > RDPRO_MAX_DETAIL Then detail = detail.Substring(0, RDPRO_MAX_DETAIL)
                    nc.SetAttribute("FR", detail)
                End If
                ExClient.Client().Send(nc)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("StopRDProSession", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Entry point for incoming cmd 154. It logs on the receiving thread, then does all work on the
    ''' UI thread through BeginInvoke, where the Forms timers and controls belong. The steps run in
    ''' order: ping consumption, the pending-fallback guard, session dispatch, stop handling, then
    ''' privilege-gated offers, view requests, capability notes and viewer-scoped stops.
    ''' </summary>
    Public Sub OnRDProSignal(ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message, ByVal sendername As String)
        Try
            OM.Common.Func.LogData("RDPro: received cmd=154 from " & sendername & " " & DescribeRDProSignal(msg))
            MyBase.BeginInvoke(New MethodInvoker(Sub()
                                   Try
                                       If BELREDOR.RDPro.RdProSessions.ConsumePingIfAny(msg, xArg.Key) Then Exit Sub
                                       ' While a fallback is pending and no session is active,
                                       ' every message stops here. A plain stop (C without F)
                                       ' cancels the fallback timer and the probe but does not
                                       ' clear the pending entry.
                                       If Not BELREDOR.RDPro.RdProSessions.IsActive(xArg.Key) AndAlso IsRDProFallbackPendingForChat(xArg.Key) Then
                                           If msg.HasAttribute("C") AndAlso _
                                              String.IsNullOrEmpty(msg.GetAttribute("F")) Then _
                                               DisarmRDProFallbackTimer()
                                           Exit Sub
                                       End If
                                       ' True for B or A without F, or for C without F while this
                                       ' side's host tag is H. For example, B="1" with no F
                                       ' counts, but C="1" with F="blocked" does not. The ringing
                                       ' UI ends only if this side is hosting.
                                       Dim peerStartedViewing As Boolean = _
                                           ((msg.HasAttribute("B") OrElse msg.HasAttribute("A")) AndAlso String.IsNullOrEmpty(msg.GetAttribute("F"))) OrElse _
                                           (msg.HasAttribute("C") AndAlso String.IsNullOrEmpty(msg.GetAttribute("F")) AndAlso RDProDirTag(xArg.Key, BELREDOR.RDPro.RdProRole.Host).Equals("H"c))
                                       If peerStartedViewing AndAlso BELREDOR.RDPro.RdProSessions.IsHosting(xArg.Key) Then
                                           EndRDProCallingUi(xArg.Key)
                                       End If
                                       ' DispatchSignal sees the message before any stop logic; if
                                       ' it handles it, nothing below runs.
                                       If BELREDOR.RDPro.RdProSessions.DispatchSignal(msg, xArg.Key) Then Exit Sub

                                       Dim rejected As String = msg.GetAttribute("C")
                                       ' While a view request is pending, any message without C
                                       ' that dispatch did not take is dropped here.
                                       If String.IsNullOrEmpty(rejected) AndAlso BELREDOR.RDPro.RdProSessions.IsViewRequestPending(xArg.Key) Then
                                           Exit Sub
                                       End If
                                       ' A stop that arrives while the session is still active is
                                       ' logged as stale and ignored, so it cannot tear down a
                                       ' live session.
                                       If Not String.IsNullOrEmpty(rejected) AndAlso BELREDOR.RDPro.RdProSessions.IsActive(xArg.Key) Then
                                           Dim devConsDbg As String = ""
                                           If BELREDOR.RDPro.RdProSessions.IsConnectionDeviceActive(xArg.Key) Then devConsDbg = BELREDOR.RDPro.RdProSession.DevConsentPhasesCsv
                                           OM.Common.Func.LogData("RDPro: dropping stale 'C' for still-active " & xArg.Key & " reason=" & rejected & " (dev_consents=" & devConsDbg & ")")
                                           Exit Sub
                                       End If
                                       Dim reason As String = msg.GetAttribute("F")
                                       If Not String.IsNullOrEmpty(rejected) Then
                                           Dim reqReason As String = msg.GetAttribute("F")
                                           Dim reqDetailPre As String = msg.GetAttribute("FR")
                                           Dim devConsAt As String = If(BELREDOR.RDPro.RdProSessions.IsConnectionDeviceActive(xArg.Key), BELREDOR.RDPro.RdProSession.DevConsentPhasesCsv, "")
                                           Dim hostTagPre As String = RDProDirTag(xArg.Key, BELREDOR.RDPro.RdProRole.Host)
                                           OM.Common.Func.LogData("OnRDProSignal GUARD for " & xArg.Key & ": C=" & If(String.IsNullOrEmpty(rejected), "none", rejected) & " F=" & If(String.IsNullOrEmpty(reqReason), "", reqReason) & " FR=" & If(String.IsNullOrEmpty(reqDetailPre), "", reqDetailPre) & " P=" & If(msg.HasAttribute("P"), "1", "") & " pending_connection=" & If(BELREDOR.RDPro.RdProSessions.IsPending(xArg.Key), "1", "") & " dev_consents=" & devConsAt & " req_hostTag=" & hostTagPre & " A_viewer_active=" & If(BELREDOR.RDPro.RdProSessions.IsViewing(xArg.Key), "1", "") & " B_ready_for_direct=" & If(BELREDOR.RDPro.RdProSessions.IsReadyForDirectConnection(xArg.Key), "1", ""))
                                           ' A cancel arriving while this side's host tag is H is
                                           ' dropped whether or not a connection is being built;
                                           ' only the log line differs.
                                           If rejected.Equals("cancel") AndAlso hostTagPre.Equals("H"c) Then
                                               If BELREDOR.RDPro.RdProSessions.IsConnectionDeviceActive(xArg.Key) Then
                                                   OM.Common.Func.LogData("RDPro: 'C cancel' dropped - a connection is being built on " & xArg.Key & " (F=" & If(reqReason, "") & ")")
                                                   Exit Sub
                                               End If

                                               Exit Sub
                                           End If
                                           Dim detail As String = msg.GetAttribute("FR")
                                           Dim hostTag As String = RDProDirTag(xArg.Key, BELREDOR.RDPro.RdProRole.Host)
                                           Dim viewTag As String = RDProDirTag(xArg.Key, BELREDOR.RDPro.RdProRole.Viewer)


                                           ' Decides which local direction the stop ends. An
                                           ' explicit sr=v ends viewing. Otherwise a host tag of H
                                           ' ends hosting. Otherwise a viewer tag of R with sr
                                           ' empty or v ends viewing. Any other case ends hosting.
                                           ' For example, C=1 with sr=h, viewer tag R and an empty
                                           ' host tag ends hosting.
                                           Dim reqSr As String = msg.GetAttribute("sr")
                                           Dim reqHostEnded As Boolean = True
                                           If msg.HasAttribute("C") AndAlso msg.HasAttribute("sr") AndAlso reqSr.Equals("v") Then
                                               reqHostEnded = False
                                           ElseIf hostTag.Equals("H"c) Then
                                           ElseIf viewTag.Equals("R"c) AndAlso (String.IsNullOrEmpty(reqSr) OrElse reqSr.Equals("v")) Then
                                               reqHostEnded = False
                                           End If


                                           StopRDProSession(xArg, False, reason, detail, If(reqHostEnded, BELREDOR.RDPro.RdProRole.Host, BELREDOR.RDPro.RdProRole.Viewer))


                                           If reqHostEnded Then
                                               ' Only a hosting stop with reason rdpro-timeout also
                                               ' cancels the fallback that followed the timeout.
                                               If String.Equals(reason, "rdpro-timeout") Then
                                                   CancelRDProAfterTimeoutFallback(xArg, reason)
                                               End If
                                               OM.Common.Func.LogData("RDPro: stopped hosting " & xArg.Key & " (stop request; was host_tag=" & hostTag & ")")
                                           Else
                                               OM.Common.Func.LogData("RDPro: stopped viewing " & xArg.Key & " (direction-scoped request; view_tag=" & viewTag & ")")
                                           End If
                                           Return
                                       End If

                                       ' Everything below requires the StartRemoteScreen
                                       ' privilege. Without it, Exit Try leaves the message
                                       ' unanswered.
                                       If Not Modcommon.HavePrivilege(Privilege.StartRemoteScreen) Then
                                           Exit Try
                                       End If

                                       ' For an offer (P=1), the reply C=1, sr=h, F=blocked is
                                       ' sent only when the remote-desktop checkbox is unchecked
                                       ' or disabled. Otherwise an offer that arrives while
                                       ' ReadyForDirectConnection is False is dropped with no
                                       ' reply.
                                       If msg.HasAttribute("P") Then
                                           If msg.GetAttribute("P").Equals("1") Then
                                               Dim nc As New OM.Packet.protocol.client.Message
                                               nc.Type = OM.Packet.protocol.client.MessageType.chat
                                               nc.To = msg.From
                                               nc.SetAttribute("mt", 2)
                                               nc.SetAttribute("cmd", 154)
                                               nc.SetAttribute("C", "1")
                                               nc.SetAttribute("sr", "h")
                                               If Not Modcommon.MainView.chkRdpRemote.IsChecked OrElse Not Modcommon.MainView.chkRdpRemote.IsEnabled Then
                                                   nc.SetAttribute("F", "blocked")
                                                   ExClient.Client().Send(nc)
                                                   Exit Try
                                               End If

                                               If Not BELREDOR.RDPro.RdProSessions.ReadyForDirectConnection(xArg.Key) Then
                                                   Exit Sub
                                               End If

                                               Dim rdProPin As String = msg.GetAttribute("pin")
                                               ' The pin keeps only letters, digits, underscore and
                                               ' hyphen; for example "ab 12-x!" becomes "ab12-x".
                                               If Not String.IsNullOrEmpty(rdProPin) Then _
                                                   rdProPin = System.Text.RegularExpressions.Regex.Replace(rdProPin, "[^A-Za-z0-9_\-]", "")

                                               Dim rdProPort As Integer = 0
                                               ' A missing or non-numeric port leaves rdProPort at
                                               ' 0.
                                               Integer.TryParse(msg.GetAttribute("port"), rdProPort)
                                               ' AllowControl is True only when B is exactly "1".
                                               StartRDProViewerConnect(xArg, New RdProPendingViewOffer() With {
                                                   .Ip = msg.GetAttribute("ip"), .Port = rdProPort, .Pin = rdProPin,
                                                   .Fingerprint = msg.GetAttribute("fp"), .Candidates = msg.GetAttribute("cand"),
                                                   .AllowControl = msg.GetAttribute("B").Equals("1"), .Sender = sendername})

                                           End If
                                       ElseIf msg.HasAttribute("R") AndAlso msg.GetAttribute("R").Equals("1") AndAlso RDProDirTag(xArg.Key, BELREDOR.RDPro.RdProRole.Host).Equals("H"c) Then
                                           ' A view request (R=1) is handled only while this
                                           ' side's host tag is H. OfferViewCapability is True
                                           ' unless B is absent or "0". The share is then accepted
                                           ' and the RK=1 ack is sent.
                                           xArg.PlayRing = True
                                           BELREDOR.RDPro.RdProSessions.Host(xArg.Key).OfferViewCapability = msg.HasAttribute("B") AndAlso Not msg.GetAttribute("B").Equals("0")
                                           AcceptScreenShare(xArg)
                                           SendRDProCapabilityAck(xArg)

                                       ElseIf msg.HasAttribute("capability") Then
                                           Try
                                               ' The value "offer" records the chat in
                                               ' Modcommon.rdprocap, where TryAdd leaves an
                                               ' existing entry unchanged. Any other value
                                               ' refreshes the screen-sharing menus.
                                               Dim cap As String = msg.GetAttribute("capability")
                                               If Not String.IsNullOrEmpty(cap) AndAlso cap.Equals("offer") Then
                                                   Modcommon.rdprocap.TryAdd(xArg.Key, True)
                                               Else
                                                   UpdateScreensharingMenus(xArg.Key, True)
                                               End If
                                           Catch

                                           End Try

                                       ElseIf msg.HasAttribute("C") AndAlso msg.HasAttribute("sr") AndAlso msg.GetAttribute("sr").Equals("v") Then
                                           ' This is a viewer-scoped stop (C with sr=v). Without
                                           ' the StopRemoteScreen privilege, a violation packet is
                                           ' sent and nothing stops. An empty F is handled as a
                                           ' peer sign-off; any other reason stops the viewer
                                           ' session without notifying the peer.
                                           If Not Modcommon.HavePrivilege(Privilege.StopRemoteScreen) Then
                                               SendMessageToClient(twinkleImage, CType(PacketType.PRIVILEGE_VIOLATION, _
                                                   String), "deny", CType(PacketType.StopRemoteScreen, String))
                                               Exit Try
                                           End If
                                           If String.IsNullOrEmpty(reason) Then
                                               StopViewerOnPeerSignoff(xArg)
                                           Else
                                               StopRDProViewerSession(xArg, False)
                                           End If
                                       End If
                                   Catch ex As Exception
                                       OM.Common.Func.LogData("OnRDProSignal", ex)
                                   End Try
                               End Sub))
        Catch ex As Exception
            OM.Common.Func.LogData("OnRDProSignal", ex)
        End Try
    End Sub


#End Region

#End Region

End Class
