' Part of the ChatMaster class that ends peer-to-peer and room video calls, puts the chat UI back
' in order afterwards, and builds and reads the JSON signals for mobile video calls. When a call
' ends, OnP2PVideoEnded removes it from the shared _p2pVideoCalls registry under _p2pVideoLock and
' closes its popup. It then resets the UI, or hands over to P2PVideoFallback, which can start a
' TeamTalk video session through the call's Fallback delegate. Room member icons are applied with
' timer-driven retries until the group form is usable. The mobile helpers share _mvLock over
' _mvCalls, the device id and the event-hook flag, and wrap every signal in a compact JSON body.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Runtime.InteropServices
Imports OM
Imports OM.Common.ImportedCommand
Imports System.Text.RegularExpressions
Imports System.Timers
Imports OM.Common.Language.TransKey
Imports System.Threading
Imports OM.Common.Language
Imports Newtonsoft.Json.Linq

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Disable Warning IDE1006 ' Naming Styles
#Enable Warning IDE1006 ' Naming Styles

#Region "P2P video call"

    Private Shared Sub OnP2PVideoPopupEnd(key As String)
        Try
            ' Dropping the call comes before the UI reset, so the ringing and button state are
            ' cleared only after the call is gone.
            P2PVideoLog("ended from popup key=" & key)
            DropP2PVideo(key)
            ResetP2PVideoUi(key)
        Catch ex As Exception
            OM.Common.Func.LogData("OnP2PVideoPopupEnd", ex)
        End Try
    End Sub

    Private Shared Sub UpdateP2PVideoPopupMute(key As String, muted As Boolean)
        Try
            ' The image update runs through RunOnChatForm for this key rather than on the calling
            ' thread.
            RunOnChatForm(key, Sub()
                                   UpdateMuteImage(muted)
                               End Sub)
        Catch ex As Exception
            OM.Common.Func.LogData("UpdateP2PVideoPopupMute", ex)
        End Try
    End Sub

    Private Shared Sub CloseP2PVideoPopup(c As P2PVideoCall)
        If c IsNot Nothing Then
            Dim key = c.Key
            ' PopupShell is cleared before closing, so a second call for the same call object
            ' finds Nothing and returns. OnP2PVideoEnded and P2PVideoFallback can both reach this
            ' method for one call.
            Dim shell = c.PopupShell
            c.PopupShell = Nothing
            If shell Is Nothing Then Return
            RunOnChatForm(key, Sub()
                                   EmbPackage.CloseVideoShell(shell)
                               End Sub)
        End If
    End Sub

    ''' Reset the chat-form Video button/state for a key (undo the ringing state).
    Private Shared Sub ResetP2PVideoUi(key As String)
        Try
            ' The shared VIDEOCALL and CALLREQUEST flags are cleared only when they belong to this
            ' key, so a call on another chat keeps its state.
            If VOICECALL_KEY = key Then VIDEOCALL = False
            If CALLREQUEST_KEY = key Then CALLREQUEST = False
            Dim form As ChatMaster = Nothing
            If ICHAT_TABS.IsChatFormExsits(key) Then form = ICHAT_TABS.GetChatForm(key)
            Dim xArg = ICHAT_TABS.GetExtendsArg(key)
            ' The UI steps need both the open form and its chat args; if either is missing, only
            ' the shared flags above are reset.
            If form IsNot Nothing AndAlso xArg IsNot Nothing Then
                form.ChangeVideochatImage(xArg, "", False, False)
                form.VideoCloseInChat(xArg)
                form.StopRinging()
                form.StopVoiceRequestTimer()
                ICHAT_TABS.RemoveVoiceChatIcon(form, xArg)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("ResetP2PVideoUi", ex)
        End Try
    End Sub

    ''' Show the Rejoin icon after a room video call is interrupted,
    ''' so the user can rejoin the room video.
    Private Shared Sub ShowP2PVideoRoomRejoin(key As String)
        Try
            If VOICECALL_KEY = key Then VIDEOCALL = False
            If CALLREQUEST_KEY = key Then CALLREQUEST = False
            Dim xArg = ICHAT_TABS.GetExtendsArg(key)
            If xArg Is Nothing Then Return
            ' The "RE" tag is stored on the args and on the icon, so the chat state and the
            ' visible icon agree.
            xArg.VideoChatTag = "RE"
            SetP2PVideoIcon(key, "RE")
            Dim form As ChatMaster = Nothing
            If ICHAT_TABS.IsChatFormExsits(key) Then form = ICHAT_TABS.GetChatForm(key)
            If form IsNot Nothing Then
                form.StopRinging()
                ICHAT_TABS.RemoveVoiceChatIcon(form, xArg)
            End If
            P2PVideoLog("room interrupted -> Rejoin (play) icon key=" & key)
        Catch ex As Exception
            OM.Common.Func.LogData("ShowP2PVideoRoomRejoin", ex)
        End Try
    End Sub

    ''' Update a room member's video icon when they join or leave the call.
    Private Shared Sub ShowP2PVideoRoomMemberIcon(key As String, name As String)
        ApplyP2PVideoRoomMemberIcon(key, name, True, 0)
    End Sub

    Private Shared Sub RemoveP2PVideoRoomMemberIcon(key As String, name As String)
        ApplyP2PVideoRoomMemberIcon(key, name, False, 0)
    End Sub

    ''' Set a member video icon with retries - the group chat form and its web
    ''' browser can take a bit to become ready, so a single immediate attempt
    ''' would miss the icon. Retries reschedule while the form is not reachable;
    ''' isJoin=True stops once the room call has ended.
    Private Shared Sub ApplyP2PVideoRoomMemberIcon(key As String, name As String, isJoin As Boolean, attempt As Integer)
        Try
            ' An empty name has no member to mark, so nothing is done and no retry is scheduled.
            If String.IsNullOrEmpty(name) Then Return
            ' Only a join is cancelled once the room call has ended; a leave still goes through,
            ' so a stale icon can still be cleared.
            If isJoin Then
                Dim rc = GetP2PVideoRoom(key)
                If rc Is Nothing OrElse rc.Ended Then Return
            End If
            Dim xArg = ICHAT_TABS.GetExtendsArg(key)
            Dim frm = ICHAT_TABS.GetGroupChatForm(key)
            If frm Is Nothing OrElse frm.IsDisposed OrElse Not frm.IsHandleCreated OrElse xArg Is Nothing Then
                ' Only the first attempt (0) and the last (7) are logged, to keep the log short
                ' during retries.
                If attempt = 0 OrElse attempt = 7 Then
                    P2PVideoLog("member icon: group form not ready (attempt " & attempt & ") name=" & name & " frmNull=" & (frm Is Nothing) & " xArgNull=" & (xArg Is Nothing))
                End If
                ScheduleP2PVideoIconRetry(key, name, isJoin, attempt)
                Return
            End If
            Dim act As MethodInvoker = Sub()
                                           ' The display name lookup and icon change run inside
                                           ' the delegate, so they happen on the form's UI thread.
                                           ' A retry arrives on a timer thread, which is why
                                           ' InvokeRequired is checked.
                                           Dim displayname = Modcommon.GetDisplaynameFromUname(name)
                                           ChatMaster.SetVideoRoomParticipantIcon(frm, xArg, displayname, isJoin)
                                       End Sub
            If frm.InvokeRequired Then
                ' BeginInvoke queues the update without waiting, so the timer thread is not
                ' blocked on the UI.
                frm.BeginInvoke(CType(act, [Delegate]))
            Else
                act.Invoke()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("ApplyP2PVideoRoomMemberIcon", ex)
        End Try
    End Sub

    ''' Re-run the member icon update after P2PVideoIconRetryMs (one-shot timer);
    ''' gives up after 7 attempts.
    Private Shared Sub ScheduleP2PVideoIconRetry(key As String, name As String, isJoin As Boolean, attempt As Integer)
        ' Attempt 0 is the first direct call and each failure schedules attempt+1. A failure at
        ' attempt 7 ends here, so there are at most 8 tries in all.
        If attempt >= 7 Then Return
        Dim t As Threading.Timer = Nothing
        ' The callback captures t and disposes its own timer when done. The Nothing check covers a
        ' callback that runs before the assignment has finished.
        t = New Threading.Timer(Sub(state)
                                    Try
                                        ApplyP2PVideoRoomMemberIcon(key, name, isJoin, attempt + 1)
                                    Finally
                                        If t IsNot Nothing Then t.Dispose()
                                    End Try
                                End Sub, Nothing, P2PVideoIconRetryMs, Threading.Timeout.Infinite)
    End Sub

    ''' All WebBrowser controls hosted in the main form and the open forms.
    Private Shared Function GetAllWebBrowsers() As List(Of WebBrowser)
        Dim result As New List(Of WebBrowser)
        ' Each source is read inside its own Try, so a failure in one still returns what the
        ' others found.
        Try
            If frmMain IsNot Nothing AndAlso frmMain.WBrowser IsNot Nothing AndAlso Not result.Contains(frmMain.WBrowser) Then
                result.Add(frmMain.WBrowser)
            End If
        Catch
        End Try
        Try
            For Each f As Form In Application.OpenForms
                CollectWebBrowsers(f, result)
            Next
        Catch
        End Try
        Return result
    End Function

    Private Shared Sub CollectWebBrowsers(ctrl As Control, into As List(Of WebBrowser))
        Try
            ' The walk is recursive through Controls. Contains keeps each browser in the list
            ' once, even when it is reached from more than one open form.
            If ctrl Is Nothing Then Return
            Dim wb = TryCast(ctrl, WebBrowser)
            If wb IsNot Nothing AndAlso Not into.Contains(wb) Then into.Add(wb)
            For Each c As Control In ctrl.Controls
                CollectWebBrowsers(c, into)
            Next
        Catch
        End Try
    End Sub

    ''' The open chat hosts (BrowserChat hosts, chat and group chat forms, open
    ''' forms), starting with the one for 'key' when given.
    Private Shared Function GetChatHostForms(Optional key As String = Nothing) As List(Of ChatMaster)
        Dim hosts As New List(Of ChatMaster)
        ' TryCast drops anything that is not a ChatMaster. Contains keeps the first position of
        ' each host, so a host for 'key' stays at index 0 even when a later source finds it again.
        Dim add As Action(Of Object) = Sub(hostObj)
                                           Dim f = TryCast(hostObj, ChatMaster)
                                           If f IsNot Nothing AndAlso Not hosts.Contains(f) Then hosts.Add(f)
                                       End Sub
        Try
            If Not String.IsNullOrEmpty(key) Then
                ' The host for the given key is added first, so callers that try hosts in order
                ' try it before any other.
                Dim bc = BrowserChatCollection.GetChat(key)
                If bc IsNot Nothing Then add(bc.ChatForm)
            End If
        Catch
        End Try
        Try
            Dim chats = BrowserChatCollection.GetChats()
            If chats IsNot Nothing Then
                For Each bc As BrowserChat In chats
                    If bc IsNot Nothing Then add(bc.ChatForm)
                Next
            End If
        Catch
        End Try
        Try
            If Util.ChatForms IsNot Nothing Then
                For Each item In Util.ChatForms.Values
                    add(item)
                Next
            End If
        Catch
        End Try
        Try
            If Util.GroupChatForms IsNot Nothing Then
                For Each item In Util.GroupChatForms.Values
                    add(item)
                Next
            End If
        Catch
        End Try
        Try
            ' Open forms are added themselves, and then searched for ChatMaster controls nested
            ' inside them.
            For Each frm As Form In Application.OpenForms
                add(frm)
            Next
        Catch
        End Try
        ' Also collect the ChatMaster instances hosted inside any open form.
        Try
            For Each frm As Form In Application.OpenForms
                CollectChatMasters(frm, hosts)
            Next
        Catch
        End Try
        Return hosts
    End Function

    Private Shared Sub CollectChatMasters(ctrl As Control, into As List(Of ChatMaster))
        Try
            If ctrl Is Nothing Then Return
            Dim cm = TryCast(ctrl, ChatMaster)
            If cm IsNot Nothing AndAlso Not into.Contains(cm) Then into.Add(cm)
            For Each c As Control In ctrl.Controls
                CollectChatMasters(c, into)
            Next
        Catch
        End Try
    End Sub

    ''' True when the chat host's web chat document is available.
    Private Shared Function WebChatDocReachable(frm As ChatMaster) As Boolean
        Try
            If frm Is Nothing OrElse frm.IsDisposed Then Return False
            Dim w = frm.webChat
            ' A browser that is disposed or has no handle yet counts as not reachable. Any
            ' exception also gives False, not an error.
            If w Is Nothing OrElse w.IsDisposed OrElse Not w.IsHandleCreated Then Return False
            Return (w.Document IsNot Nothing)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Diagnostic text for the log, e.g. two hosts give "hosts=[#123:ok][#456:no]". Each entry is
    ''' the host's hash code plus whether WebChatDocReachable holds for it.
    ''' </summary>
    Private Shared Function DescribeChatHosts(Optional key As String = Nothing) As String
        Try
            Dim sb As New System.Text.StringBuilder("hosts=")
            For Each h In GetChatHostForms(key)
                sb.Append("[#").Append(h.GetHashCode()).Append(If(WebChatDocReachable(h), ":ok]", ":no]"))
            Next
            Return sb.ToString()
        Catch ex As Exception
            Return "hosts=describe-threw"
        End Try
    End Function

    Private Shared Function P2PVideoRoomRejoinable(xArg As ExtendsChatArgs) As Boolean
        Try
            ' Only group chats and chat rooms can be rejoined. A one-to-one chat returns False at
            ' once.
            If xArg Is Nothing OrElse (Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom) Then Return False
            Dim rc = GetP2PVideoRoom(xArg.Key)
            If rc Is Nothing Then Return False
            ' Rejoin needs a room call that has not ended, is on the same channel as the chat's
            ' Vchannel (ordinal, case-sensitive compare), and still has a peer.
            If rc.Ended OrElse Not String.Equals(rc.Channel, xArg.Vchannel) OrElse Not rc.HasPeer() Then Return False
            Return True
        Catch ex As Exception
            OM.Common.Func.LogData("P2PVideoRoomRejoinable", ex)
            Return False
        End Try
    End Function

    Private Shared Sub EndP2PVideoRoomCall(c As P2PVideoRoomCall, key As String)
        Try
            ' A failed "end" broadcast is swallowed, so the room is still dropped and the UI
            ' reset.
            If c IsNot Nothing Then SendP2PVideoRoomBroadcast(c, "end")
        Catch ex As Exception
        End Try
        DropP2PVideoRoom(key)
        ResetP2PVideoUi(key)
    End Sub

    ''' A call ended. wasConnected = it connected at some point. A local end or a
    ''' call that already fell back resets the UI; a call that never connected
    ''' goes to the fallback.
    Private Shared Sub OnP2PVideoEnded(c As P2PVideoCall, reason As String, wasConnected As Boolean)
        Try
            SyncLock _p2pVideoLock
                Dim cur As P2PVideoCall = Nothing
                ' The entry is removed only if the registry still holds this exact instance, so a
                ' newer call under the same key is left in place.
                If _p2pVideoCalls.TryGetValue(c.Key, cur) AndAlso cur Is c Then _p2pVideoCalls.Remove(c.Key)
            End SyncLock
            P2PVideoLog("ended key=" & c.Key & " reason=" & reason & " connected=" & CStr(wasConnected) & " localEnd=" & CStr(c.LocalEnd))
            ' Close the call popup.
            CloseP2PVideoPopup(c)
            ' Example: a call the local user hung up, or one that already fell back, goes to the
            ' plain reset. A remote end before connecting (wasConnected False) goes to the
            ' fallback. A call that connected and then ended is reset.
            If c.LocalEnd OrElse c.FellBack Then
                ResetP2PVideoUi(c.Key)
            ElseIf Not wasConnected Then
                P2PVideoFallback(c, reason)
            Else
                ResetP2PVideoUi(c.Key)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("OnP2PVideoEnded", ex)
        End Try
    End Sub

    ''' The P2P video call never connected: fall back to TeamTalk video when that
    ''' is allowed and the peer runs Windows, else end the call.
    Private Shared Sub P2PVideoFallback(c As P2PVideoCall, reason As String)
        Try
            ' FellBack is set before any other work, so a second fallback for the same call
            ' returns here and the answer and Fallback run at most once.
            If c.FellBack OrElse c.LocalEnd Then Return
            c.FellBack = True
            Dim nonWindows As Boolean
            SyncLock _p2pVideoLock
                Dim cur As P2PVideoCall = Nothing
                If _p2pVideoCalls.TryGetValue(c.Key, cur) AndAlso cur Is c Then _p2pVideoCalls.Remove(c.Key)
            End SyncLock
            CloseP2PVideoPopup(c)
            ' The P2P video object is disposed before any fallback, so the failed session does not
            ' keep running next to a TeamTalk one.
            If c.Video IsNot Nothing Then c.Video.Dispose()
            ' If the chat args are gone, the chat was closed, and there is no UI to reset or
            ' fallback to start.
            If ICHAT_TABS.GetExtendsArg(c.Key) Is Nothing Then
                P2PVideoLog("fallback skipped key=" & c.Key & " (chat gone)")
                Return
            End If
            nonWindows = IsVoicePeerNonWindows(c.Key)
            If Not BELREDOR.RDPro.RdProSettings.FallbackToTeamTalk OrElse nonWindows Then
                P2PVideoLog("P2P video failed key=" & c.Key & " (" & reason & "), " & If(nonWindows, "peer is not Windows - no TeamTalk video", "TeamTalk fallback is off") & " - ending")
                ' A pending answer is still sent once, guarded by AnswerSent, even when the call
                ' ends here instead of falling back.
                If c.Answer IsNot Nothing AndAlso Not c.AnswerSent Then
                    c.AnswerSent = True
                    ExClient.Client().Send(c.Answer)
                End If
                ResetP2PVideoUi(c.Key)
                Return
            End If
            P2PVideoLog("P2P video failed key=" & c.Key & " (" & reason & ") -> TeamTalk video")
            If c.Answer IsNot Nothing AndAlso Not c.AnswerSent Then
                c.AnswerSent = True
                ExClient.Client().Send(c.Answer)
            End If
            ' The TeamTalk session itself is started by the call's Fallback delegate, after the
            ' answer has been sent.
            If c.Fallback IsNot Nothing Then c.Fallback.Invoke()
        Catch ex As Exception
            OM.Common.Func.LogData("P2PVideoFallback", ex)
        End Try
    End Sub

    Private Sub StartTeamTalkVideoFallback(xArg As ExtendsChatArgs, channel As String, asCaller As Boolean)
        Try
            If xArg Is Nothing Then Return
            ' A new RemoteDesktop replaces any earlier one on the args. The mute icon and handlers
            ' are attached before ConnectToServer, so events from the new connection already have
            ' a listener.
            xArg.RDV = New OM.RD.RemoteDesktop()
            AddMuteMicIcon(xArg, True)
            ADDRDVhandler(xArg)
            xArg.RDV.ConnectToServer(IS_SSL_VOIP_SERVER, DirectCast(ExClient.Client(), OM.Client.XMPPConnection).ServerIP, asCaller, ExClient.Client().Displayname, xArg.ToUser.Name, channel, False, True, False, IntPtr.Zero, False, 0, False, Is_Above_1_9_22_Server())
            P2PVideoLog("TeamTalk video fallback started key=" & xArg.Key & " asCaller=" & CStr(asCaller))
        Catch ex As Exception
            OM.Common.Func.LogData("StartTeamTalkVideoFallback", ex)
        End Try
    End Sub

#End Region

#Region "Mobile video call (XMPP direct, cmd=156)"

    Private Shared Sub MobileVideoLog(text As String)
        ' The fixed prefix marks every mobile video log line, so they can be found together in the
        ' log.
        OM.Common.Func.LogData("MOBILEVIDEO-156 " & text)
    End Sub

    Private Shared ReadOnly Property MobileVideoDeviceId As String
        Get
            SyncLock _mvLock
                ' The id is made lazily under _mvLock and then kept for the process: the first 8
                ' of the 32 hex digits of a "N"-format GUID.
                If String.IsNullOrEmpty(_mvDeviceId) Then
                    _mvDeviceId = Guid.NewGuid().ToString("N").Substring(0, 8)
                End If
                Return _mvDeviceId
            End SyncLock
        End Get
    End Property

    Private Shared Sub HookMobileVideoEvents()
        SyncLock _mvLock
            ' The flag is checked and set under the lock, so only the first caller adds the
            ' handler. Later calls return, so the event is never subscribed twice.
            If _mvHooked Then Return
            _mvHooked = True
        End SyncLock
        AddHandler BELREDOR.RDPro.RdProVideo.VideoEvent, AddressOf OnMobileVideoEvent
    End Sub

    Private Shared Function GetMobileVideo(key As String) As MobileVideoCall
        SyncLock _mvLock
            Dim c As MobileVideoCall = Nothing
            ' An empty or Nothing key gives Nothing without a dictionary lookup.
            If Not String.IsNullOrEmpty(key) Then _mvCalls.TryGetValue(key, c)
            Return c
        End SyncLock
    End Function

    Private Shared Function FindMobileVideoById(id As String) As MobileVideoCall
        If String.IsNullOrEmpty(id) Then Return Nothing
        SyncLock _mvLock
            ' A linear scan that returns the first call whose Id matches with an ordinal compare.
            ' Returning inside SyncLock still releases the lock.
            For Each kv As KeyValuePair(Of String, MobileVideoCall) In _mvCalls
                If String.Equals(kv.Value.Id, id) Then Return kv.Value
            Next
        End SyncLock
        Return Nothing
    End Function

    Private Shared Function MobileVideoOptionsFor(name As String) As BELREDOR.RDPro.RdProVideoOptions
        Dim opts As New BELREDOR.RDPro.RdProVideoOptions()
        Try
            ' Example: name "user1" gives the title "Video Call - user1"; an empty name gives
            ' plain "Video Call".
            opts.Title = If(String.IsNullOrEmpty(name), "Video Call", "Video Call - " & name)
        Catch ex As Exception
        End Try
        Return opts
    End Function

    Private Shared Function MobileVideoCandArray(commaList As String) As JArray
        Dim arr As New JArray()
        If Not String.IsNullOrEmpty(commaList) Then
            ' Example: "a, b,,c" gives ["a","b","c"], because parts are trimmed and empty ones are
            ' dropped. MobileVideoCandString reverses this.
            For Each part As String In commaList.Split(","c)
                Dim cand = part.Trim()
                If cand.Length > 0 Then arr.Add(CType(cand, JToken))
            Next
        End If
        Return arr
    End Function

    Private Shared Function MobileVideoCandString(token As JToken) As String
        Try
            Dim arr = TryCast(token, JArray)
            ' An array is joined back into one comma list, skipping empty items. Any other token
            ' is used as its own text, and a missing token gives an empty string.
            If arr IsNot Nothing Then
                Dim parts As New List(Of String)
                For Each item As JToken In arr
                    Dim cand = item.ToString()
                    If Not String.IsNullOrEmpty(cand) Then parts.Add(cand)
                Next
                Return String.Join(",", parts)
            End If
            If token Is Nothing Then Return String.Empty
            Return token.ToString()
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Private Shared Function BuildMobileVideoSignal(toJid As OM.Packet.Jid, t As String, id As String, fields As JObject) As OM.Packet.protocol.client.Message
        Dim msg As New OM.Packet.protocol.client.Message()
        msg.Type = CType(4, OM.Packet.protocol.client.MessageType)
        msg.To = toJid
        msg.SetAttribute("mt", 2)
        msg.SetAttribute("cmd", 156)
        Dim body As New JObject()
        ' The base keys t, id, v and dev are written first. The caller's fields are copied
        ' afterwards, so a field with one of those names overwrites it.
        body("t") = t
        body("id") = id
        body("v") = 1
        body("dev") = MobileVideoDeviceId
        If fields IsNot Nothing Then
            For Each prop As JProperty In fields.Properties()
                body(prop.Name) = prop.Value
            Next
        End If
        ' Formatting.None keeps the JSON on one line in the message body.
        msg.Body = body.ToString(Newtonsoft.Json.Formatting.None)
        Return msg
    End Function

    Private Shared Sub SendMobileVideoSignal(toJid As OM.Packet.Jid, t As String, id As String, Optional fields As JObject = Nothing)
        Try
            ' A signal with no recipient or no call id is dropped quietly. Send failures are
            ' logged, not thrown.
            If toJid Is Nothing OrElse String.IsNullOrEmpty(id) Then Return
            ExClient.Client().Send(BuildMobileVideoSignal(toJid, t, id, fields))
        Catch ex As Exception
            OM.Common.Func.LogData("SendMobileVideoSignal", ex)
        End Try
    End Sub

    Private Shared Function MobileVideoBody(msg As OM.Packet.protocol.client.Message) As JObject
        Try
            ' A Nothing body is treated as empty. Only text that starts with "{" is parsed, and
            ' text that is not valid JSON also gives Nothing.
            Dim text = If(msg.Body, String.Empty).Trim()
            If text.StartsWith("{") Then Return JObject.Parse(text)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

#End Region

End Class
