' Handles the assistant (Obo) reply flow and one-to-one peer-to-peer voice calls in the chat
' window. Assistant replies arrive through OnOboReplyCompleted or OnOboReplyFailed. These write
' text into txtSend or into the per-chat SendBox buffer of ExtendsChatArgs, or show a red error
' status that a six-second timer later hides. Voice call state lives in shared dictionaries
' guarded by _p2pVoiceLock: offers stored by RememberP2PVoiceOffer are consumed by
' StartP2PVoiceAsCallee, while the caller side starts in TrySendVoiceCallRequestP2P and continues
' in StartP2PVoiceAsCaller once the answer arrives. RdProVoice events reach OnP2PVoiceEvent, which
' hands its UI work to RunP2PVoiceOnUi.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms


Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports OM.DragDrop
Imports NHunspellExtender


Imports BELREDOR.RDPro
Imports OM.Packet.protocol
Imports OM.ChatCommands
Imports OM.Common
Imports OM.Plugin
Imports System.ComponentModel
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Globalization.CultureInfo
Imports OM.OMDB
Imports System.Threading

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Receives either a streamed chunk (isStream True, isDone False) or a final part. Chunks build
    ''' up in xArg.SendBox, and the accumulated text replaces txtSend only when the chat is the
    ''' active tab. Example: chunk "Hel", then final chunk "lo" with isDone: SendBox becomes "Hel"
    ''' and then "Hello", txtSend shows "Hello", then SendBox is emptied and the text passes through
    ''' GetAIResponseReplace.
    ''' </summary>
    Public Sub OnOboReplyCompleted(chatkey As String, message As String, Optional isStream As Boolean = False, Optional isDone As Boolean = True)
        Try
            ' Stops a pending error-status timer from an earlier failure so it cannot fire while
            ' this reply is being written.
            Me.StopOboErrorTimer()
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatkey)
            ' A key with no ExtendsChatArgs entry makes the reply be dropped.
            If (xArg Is Nothing) Then
                Return
            End If
            Dim ts = message
            ' A reply made only of one or two double-quote characters is also emptied.
            If (ts = """" OrElse ts = """""" OrElse ts = "```") Then 'In AI answer ``` mean avoid answer this message.
                ts = ""
            End If
            ' Literal "VbCrLf" text in the reply becomes a real line break, and bare line feeds
            ' are widened so the TextBox shows separate lines.
            Dim lastMsg = ts.Replace("VbCrLf", vbCrLf).Replace(vbLf, vbCrLf)
            Dim activeKey = ICHAT_TABS.GetActiveChatKey()
            If Not activeKey.Equals(chatkey) Then 'reply process completed on disabled tab.
                ' For a background tab the text is kept only in SendBox, because txtSend belongs
                ' to the active tab.
                lastMsg = xArg.SendBox & lastMsg
                If String.IsNullOrEmpty(xArg.SendBox) Then
                    ' Leading blanks are trimmed only from the first chunk of an empty buffer, so
                    ' spaces between words split across chunks survive.
                    lastMsg = LTrim(lastMsg)
                End If

                If isDone Then
                    lastMsg = Func.GetAIResponseReplace(lastMsg)
                End If
                xArg.SendBox = lastMsg
                ' Intermediate stream chunks return here with IsOboProcessing still True. Only the
                ' final part clears the flag and the status.
                If Not isDone AndAlso isStream Then
                    Return
                End If
                xArg.IsOboProcessing = False
                Me.HideChatStatus(False)
                Return
            End If
            ' When an improve-reply request started from a selection, only the selected text is
            ' replaced and SendBox is not used.
            If _isimprovereply_selectedtext Then
                txtSend.SelectedText = lastMsg
            Else
                If isStream Then
                    lastMsg = xArg.SendBox & lastMsg
                    If String.IsNullOrEmpty(xArg.SendBox) Then
                        lastMsg = LTrim(lastMsg)
                    End If
                    xArg.SendBox = lastMsg
                End If

                ' A non-stream reply replaces the whole send box, and a stream reply shows the
                ' full text accumulated so far.
                txtSend.Text = lastMsg
                txtSend.SelectionStart = txtSend.Text.Length
            End If
            If (isDone) Then
                ' The buffer is emptied after the final part so the next reply for this chat
                ' starts from nothing.
                xArg.SendBox = String.Empty
                txtSend.Text = Func.GetAIResponseReplace(txtSend.Text)
                txtSend.SelectionStart = txtSend.Text.Length
            ElseIf (isStream) Then
                Return
            End If
            ' activeKey equals chatkey at this point, so this clears the flag of the same chat.
            xArg = ICHAT_TABS.GetExtendsArg(activeKey)
            xArg.IsOboProcessing = False
            Me.HideChatStatus(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the processing flag and any partial streamed text for the chat, even when it is a
    ''' background tab. The error label is shown only when that chat is active, and an empty message
    ''' becomes the localized "Unable to connect to Assistant" text.
    ''' </summary>
    Public Sub OnOboReplyFailed(chatkey As String, Optional errorMessage As String = "")
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatkey)
            If xArg IsNot Nothing Then
                xArg.IsOboProcessing = False
                xArg.SendBox = String.Empty
            End If
            Me.HideChatStatus(False)

            'Don't show error status if its not active key
            Dim activeKey As String = ICHAT_TABS.GetActiveChatKey()
            If Not activeKey.Equals(chatkey) Then
                Return
            End If
            If String.IsNullOrEmpty(errorMessage) Then
                errorMessage = String.Format(ChangeLanguageForText("Unable to connect to {0}"), ChangeLanguageForText("Assistant"))
            End If
            Me.ShowOboErrorStatus(ChangeLanguageForText(errorMessage))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes over the tool strip to show the error: the spell-check label is removed from the
    ''' container so lblChatStatus can fill it, the text is drawn red (232, 17, 35) with a tooltip
    ''' holding the full message, and a timer is started to hide it.
    ''' </summary>
    Private Sub ShowOboErrorStatus(message As String)
        Try
            If lblspellcheck.Visible Then
                lblspellcheck.Visible = False
                pnlChatToolContainer.Controls.Remove(lblspellcheck)
            End If
            lblChatStatus.Visible = True
            lblChatStatus.AutoSize = False
            lblChatStatus.TextAlign = ContentAlignment.MiddleLeft
            lblChatStatus.Padding = New Padding(0, 0, 20, 0)
            lblChatStatus.Dock = DockStyle.Fill
            lblChatStatus.Font = New Font("Segoe UI", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
            lblChatStatus.ForeColor = Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(17, Byte), Integer), CType(CType(35, Byte), Integer))
            lblChatStatus.Text = message
            ToolTip1.SetToolTip(lblChatStatus, message)
            Me.StartOboErrorTimer()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any existing timer is discarded first, so only one error timer is live at a time. The
    ''' interval is 6000 ms.
    ''' </summary>
    Private Sub StartOboErrorTimer()
        Try
            Me.StopOboErrorTimer()
            _oboErrorTimer = New System.Timers.Timer()
            _oboErrorTimer.Enabled = True
            _oboErrorTimer.Interval = 6000
            AddHandler _oboErrorTimer.Elapsed, AddressOf ThreadOboErrorTimerElapsed
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so the actual hiding is posted
    ''' to the form's UI thread with BeginInvoke.
    ''' </summary>
    Private Sub ThreadOboErrorTimerElapsed()
        Try
            If Me.IsDisposed Then
                Return
            End If
            Me.BeginInvoke(New MethodInvoker(Sub() Me.OboErrorTimerElapsed()))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub OboErrorTimerElapsed()
        Try
            ' Stopping on the first tick makes the timer act once, since a System.Timers.Timer
            ' repeats by default.
            Me.StopOboErrorTimer()
            If Me.IsDisposed Then
                Return
            End If

            Me.HideChatStatus(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when no timer exists. Otherwise it stops the timer, detaches the handler and
    ''' drops the reference so a later StartOboErrorTimer creates a fresh one.
    ''' </summary>
    Private Sub StopOboErrorTimer()
        Try
            If (_oboErrorTimer Is Nothing) Then
                Return
            End If
            _oboErrorTimer.Stop()
            _oboErrorTimer.Enabled = False
            RemoveHandler _oboErrorTimer.Elapsed, AddressOf ThreadOboErrorTimerElapsed
            _oboErrorTimer = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Walks the message divs from newest to oldest and returns the content of the first one sent
    ''' by someone else. Status lines, the user's own messages, workflow messages and file-transfer
    ''' messages are skipped. Returns an empty string when nothing qualifies, when details cannot be
    ''' read, or on error.
    ''' </summary>
    Private Function GetLastReceiverMessage() As String
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' The div class name is taken from the message CSS with its "message " prefix removed.
            Dim cname As String = ICHAT_DESIGN.GetMessageCSS("").Replace("message ", "").Trim()
            Dim divcount As Int16 = ICHAT_TABS.GetClassNameDivCount(Me, xArg, cname)
            Dim styleName As String = String.Empty
            Dim elm As HtmlElement
            For i = divcount - 1 To 0 Step -1
                elm = ICHAT_TABS.GetClassNameDivElementByIndex(Me, xArg, cname, i)
                If elm Is Nothing Then
                    Continue For
                End If
                If elm.GetAttribute("classname").ToLower.Equals("status") Then
                    Continue For
                End If

                Dim tm As String = elm.GetAttribute("tm")
                Dim un As String = elm.GetAttribute("un")
                xArg.IsEditFile = False
                ' The un attribute stores the sender name with escaped single quotes, so it is
                ' decoded before comparing with the local display name.
                If StringHelper.DecodeEscapeSingleQuotes(un).Equals(ExClient.Client.Displayname) Then
                    Continue For
                End If
                Dim tempText As String = elm.InnerHtml
                If RegexHelper.IsWorkflowMessage(tempText) Then
                    Continue For
                End If
                If tempText.Contains("window.external.OpenReceivedFile") Then
                    Continue For
                End If
                If tempText.Contains("window.external.OpenOrDownloadFile") Then
                    Continue For
                End If
                Dim msg As SelectMessageArg = Me.GetSelectMessageDetails(elm, False)
                If (msg Is Nothing) Then
                    Exit For
                End If
                Return msg.Content
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Acts only on filter-file tabs, asking the page script to highlight the filter menu entry for
    ''' the chat key.
    ''' </summary>
    Public Sub SwitchToChatFilterTab(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then
                Return
            End If
            If xArg.IsFilterFileTab Then
                webChat.Document.InvokeScript("selectchatfiltermenubykey", New String() {xArg.Key})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub picChatTab_Click(sender As Object, e As System.EventArgs) Handles picChatTab.Click
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(CHAT_KEY)
            If (xArg IsNot Nothing) Then
                Me.SwitchToChatFilterTab(xArg)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' CLOSECHAT_KEY names the tab the context menu was opened on. It is cleared after being read,
    ''' whether or not a user is found.
    ''' </summary>
    Private Sub mnuViewProfile_Click(sender As Object, e As EventArgs) Handles mnuViewProfile.Click
        Try
            Dim user As LUser
            Dim xarg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(CLOSECHAT_KEY)
            If Not xarg Is Nothing Then
                user = UserCollection.GetUser(CInt(UserID(xarg.Key)))
            End If
            CLOSECHAT_KEY = String.Empty
            If Not user Is Nothing Then
                Actions.OpenUserProperties(user)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

''' <summary>
''' The "VOICE-P2P " prefix groups all P2P voice lines in the log.
''' </summary>
Private Shared Sub P2PVoiceLog(ByVal text As String)
    Func.LogData("VOICE-P2P " & text)
End Sub

'Keeps every UI touch on the main form's message loop.
Private Shared Sub RunP2PVoiceOnUi(work As MethodInvoker)
    Try
        ' The main window that runs (the default instance is a new form on any other thread). Without a
        ' created handle there is no message loop to post to, so the work runs synchronously on the calling thread.
        Dim main = Application.OpenForms.OfType(Of frmMain)().FirstOrDefault()
        ' On the UI thread InvokeRequired is False and the work runs inline. From another thread
        ' BeginInvoke queues it and returns at once, so the caller cannot assume it has already
        ' run.
        If main IsNot Nothing AndAlso main.IsHandleCreated AndAlso main.InvokeRequired Then
            main.BeginInvoke(work)
        Else
            work.Invoke()
        End If
    Catch ex As Exception
        Func.LogData("RunP2PVoiceOnUi", ex)
    End Try
End Sub

'Active P2P voice calls keyed by chat key (one call per chat).
'P2P offer held for each chat until the call gets accepted.
'OS each voice peer reported in its call signals.

Private Shared Sub HookP2PVoiceEvents()
    ' The flag is tested and set under the lock so that concurrent first calls attach the handler
    ' only once per process.
    SyncLock _p2pVoiceLock
        If _p2pVoiceHooked Then Return
        _p2pVoiceHooked = True
    End SyncLock
    AddHandler RdProVoice.VoiceEvent, AddressOf OnP2PVoiceEvent
End Sub

Private Shared Function IsP2PVoiceChat(ByVal xArg As ExtendsChatArgs) As Boolean
    ' P2P applies only to one-to-one chats, never to group chats or chat rooms, and only while
    ' RdProVoice is enabled.
    Return xArg IsNot Nothing AndAlso Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso RdProVoice.Enabled
End Function

' Tears down the P2P call of a chat, if any.
Public Shared Sub DropP2PVoice(ByVal key As String)
    ' Any voice room for the key is left and hung up first. Then the one-to-one call record is
    ' removed under the lock and hung up outside it. An empty key or a missing record ends after
    ' the room step.
    Dim p = GetP2PRoom(key)
    If p IsNot Nothing Then
        MarkP2PVoiceChannelLeft(p.Channel)
        p.HangUp()
    End If
    Dim c As P2PVoiceCall = Nothing
    SyncLock _p2pVoiceLock
        If String.IsNullOrEmpty(key) OrElse Not _p2pVoiceCalls.TryGetValue(key, c) Then Return
        _p2pVoiceCalls.Remove(key)
    End SyncLock
    P2PVoiceLog("drop key=" & key)
    Try
        ' Disposing the expiry timer keeps ExpireP2PVoiceRequest from running for a call that is
        ' already gone. Disposal errors are ignored.
        If c.Expire IsNot Nothing Then c.Expire.Dispose()
    Catch
    End Try
    c.HangUp()
End Sub

'Reads the OS the sender stamped into a call message - an os attribute or an
'"os" JSON body field. Empty string when absent.
Private Shared Function ReadVoiceSignalOs(ByVal msg As client.Message) As String
    ' The os attribute wins over the body. The body is parsed as JSON only when it starts with "{"
    ' and mentions an "os" key, and the value is trimmed and lower-cased. Parse errors give an
    ' empty string.
    Try
        If msg Is Nothing Then Return String.Empty
        If msg.HasAttribute("os") AndAlso Not String.IsNullOrEmpty(msg.GetAttribute("os")) Then
            Return msg.GetAttribute("os").Trim().ToLowerInvariant()
        End If
        Dim body As String = (If(msg.Body, String.Empty)).Trim()
        If body.StartsWith("{") AndAlso body.Contains("""os""") Then
            Dim o = JObject.Parse(body)("os")
            If o IsNot Nothing Then Return o.ToString().Trim().ToLowerInvariant()
        End If
    Catch
    End Try
    Return String.Empty
End Function

' Remembers the OS a voice peer reported in its call offer/answer.
Private Shared Sub NoteVoicePeerOs(ByVal key As String, ByVal msg As client.Message, ByVal clearIfAbsent As Boolean)
    ' With clearIfAbsent True, a message without an OS removes the value left from an earlier
    ' call. With False, the known value is kept.
    If String.IsNullOrEmpty(key) Then Return
    Dim os = ReadVoiceSignalOs(msg)
    SyncLock _p2pVoiceLock
        If Not String.IsNullOrEmpty(os) Then
            _p2pVoicePeerOs(key) = os
        ElseIf clearIfAbsent Then
            _p2pVoicePeerOs.Remove(key)
        End If
    End SyncLock
End Sub

Private Shared Function IsNonWindowsOs(ByVal os As String) As Boolean
    ' Any non-empty value not starting with "win" counts as non-Windows: "windows" gives False and
    ' "linux" gives True. An unknown OS (empty) is treated as Windows.
    Return Not String.IsNullOrEmpty(os) AndAlso Not os.StartsWith("win")
End Function

' True when the voice peer of a chat runs a non-Windows OS.
Private Shared Function IsVoicePeerNonWindows(ByVal chatKey As String) As Boolean
    ' The OS reported in call signals takes priority. IsRemoteOsNonWindows is consulted only when
    ' none was stored.
    Dim os As String = Nothing
    SyncLock _p2pVoiceLock
        _p2pVoicePeerOs.TryGetValue(chatKey, os)
    End SyncLock
    If Not String.IsNullOrEmpty(os) Then Return IsNonWindowsOs(os)
    Return IsRemoteOsNonWindows(chatKey)
End Function

' "name (os)" of the first non-Windows member of a voice room. Nothing when
' every member is on Windows.
Private Shared Function NonWindowsRoomMember(ByVal channel As String) As String
    ' Room members are stored under keys of the form "channel|name", matched here
    ' case-insensitively. Example: channel "abc" with entry "abc|Ann" set to "linux" returns "Ann
    ' (linux)". The first match in dictionary enumeration order wins.
    If String.IsNullOrEmpty(channel) Then Return Nothing
    Dim prefix = channel & "|"
    SyncLock _p2pVoiceLock
        For Each pair In _p2pVoicePeerOs
            If pair.Key.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) AndAlso IsNonWindowsOs(pair.Value) Then
                Return pair.Key.Substring(prefix.Length) & " (" & pair.Value & ")"
            End If
        Next
    End SyncLock
    Return Nothing
End Function

Private Shared Sub RefreshVoiceTooltipFor(ByVal key As String)
    PostP2PVoiceUi(Sub() RefreshVoiceTooltip(key))
End Sub

''' <summary>
''' The lookup is done under the lock. Returns Nothing for an empty key or when the chat has no
''' call.
''' </summary>
Private Shared Function GetP2PVoice(ByVal key As String) As P2PVoiceCall
    SyncLock _p2pVoiceLock
        Dim c As P2PVoiceCall = Nothing
        If Not String.IsNullOrEmpty(key) Then _p2pVoiceCalls.TryGetValue(key, c)
        Return c
    End SyncLock
End Function

'=== One-to-one (no chatroom) voice call over P2P ===

Private Function TrySendVoiceCallRequestP2P(ByVal xArg As ExtendsChatArgs, ByVal msg As client.Message) As Boolean
    ' Returns False for chats that do not use P2P, so the caller can take the ordinary request
    ' path. The key and channel are copied into locals before the request is queued, so the worker
    ' thread never reads xArg. The UI thread returns at once.
    If Not IsP2PVoiceChat(xArg) Then Return False
    Dim xkey = xArg.Key, xvchannel = xArg.Vchannel
    DropP2PVoice(xkey)
    HookP2PVoiceEvents()
    ThreadPool.QueueUserWorkItem(Sub() PostVoiceCallRequest(xkey, xvchannel, msg))
    Return True
End Function

''' <summary>
''' Runs when an unanswered request times out. An answered call is left alone, and the hang-up is
''' marshalled to the UI thread.
''' </summary>
Private Shared Sub ExpireP2PVoiceRequest(ByVal state As Object)
    Dim c = TryCast(state, P2PVoiceCall)
    If c IsNot Nothing AndAlso Not c.Answered Then RunP2PVoiceOnUi(Sub() c.HangUp())
End Sub

'Caller-side: connects the P2P call once the callee's answer carries its
'candidate list.
Public Function StartP2PVoiceAsCaller(ByVal xArg As ExtendsChatArgs, ByVal answer As client.Message, ByVal peerName As String) As Boolean
    Try
        If xArg Is Nothing OrElse xArg.RDVC Is Nothing Then Return False
        ' The OS from the answer replaces the stored one, or clears it when absent.
        NoteVoicePeerOs(xArg.Key, answer, True)
        Dim c = GetP2PVoice(xArg.Key)
        ' A missing or empty pcand attribute means the callee did not accept P2P. The same holds
        ' when there is no call record or voice engine, and in those cases the method returns
        ' False.
        Dim cand = If(answer.HasAttribute("pcand"), answer.GetAttribute("pcand"), String.Empty)
        If c Is Nothing OrElse c.Voice Is Nothing OrElse String.IsNullOrEmpty(cand) Then
            'The callee answered without P2P -- fall back to TeamTalk voice.
            If c IsNot Nothing Then
                P2PVoiceLog("callee answered without P2P - TeamTalk voice key=" & xArg.Key)
                DropP2PVoice(xArg.Key)
            End If
            Return False
        End If
        'Dual-ring call: the callee answered on cmd 56, so withdraw the cmd 157 ring.
        If Not String.IsNullOrEmpty(c.RtcId) AndAlso Not c.RtcAnswered Then
            P2PVoiceLog("dual ring answered on cmd 56 key=" & xArg.Key & " - cmd 157 ring withdrawn id=" & c.RtcId)
            SendVoiceCallRtcClose(c)
            c.RtcId = String.Empty
        End If
        ' Marking the call answered before connecting stops ExpireP2PVoiceRequest from hanging it
        ' up.
        c.Answered = True
        Dim shell = xArg.RDVC
        Dim channel = answer.GetAttribute("K")
        c.Shell = shell
        ' The fallback captures the channel and the callee's candidates so P2PVoiceFallback can
        ' later work with the same data.
        c.Fallback = Sub() P2PVoiceFallback(c.Key, c, peerName, channel, cand)
        ' The voice shell is prepared on this thread before the connect work is queued. The call's
        ' HangUp, SetMuted and HasPeer methods are passed as its callbacks.
        shell.PrepareP2PVoice(ExClient.Client.Displayname, peerName, channel, False, AddressOf c.HangUp, AddressOf c.SetMuted, AddressOf c.HasPeer)
        Dim voice = c.Voice
        ThreadPool.QueueUserWorkItem(Sub() P2PVoiceConnect(c.Key, c, voice, shell, channel, cand))
        P2PVoiceLog("caller connecting P2P key=" & xArg.Key & " peer=[" & cand & "]")
        Return True
    Catch ex As Exception
        ' On any error the call is dropped and the shell's P2P state cleared, and False is
        ' returned.
        Func.LogData("StartP2PVoiceAsCaller", ex)
        DropP2PVoice(If(xArg Is Nothing, "", xArg.Key))
        If xArg IsNot Nothing AndAlso xArg.RDVC IsNot Nothing Then xArg.RDVC.ClearP2PVoice()
        Return False
    End Try
End Function

'Remembers the P2P voice call offer of each chat for the local user's answer.
Public Shared Sub RememberP2PVoiceOffer(ByVal key As String, ByVal msg As client.Message)
    ' The previous offer for the chat is always removed. A new one is stored only when p2p is "1"
    ' and both ppin and pcand are present. RtcId and RtcPeer (the sender) are filled only when an
    ' rtcid attribute exists.
    Try
        NoteVoicePeerOs(key, msg, True)
        SyncLock _p2pVoiceLock
            _p2pVoiceOffers.Remove(key)
            If msg.HasAttribute("p2p") AndAlso msg.GetAttribute("p2p").Equals("1") AndAlso msg.HasAttribute("ppin") AndAlso msg.HasAttribute("pcand") Then
                _p2pVoiceOffers(key) = New P2PVoiceOffer() With {.Pin = msg.GetAttribute("ppin"), .Candidates = msg.GetAttribute("pcand"), .Channel = If(msg.HasAttribute("K"), msg.GetAttribute("K"), String.Empty), .Received = DateTime.UtcNow, .RtcId = If(msg.HasAttribute("rtcid"), msg.GetAttribute("rtcid"), String.Empty), .RtcPeer = If(msg.HasAttribute("rtcid"), DirectCast(msg, OM.Packet.protocol.XElement).From, Nothing)}
            End If
        End SyncLock
    Catch ex As Exception
        Func.LogData("RememberP2PVoiceOffer", ex)
    End Try
End Sub
'Callee-side entry into a P2P voice call: accepts the caller's remembered
'offer. Returns False when no fresh offer exists.
Private Function StartP2PVoiceAsCallee(ByVal xArg As ExtendsChatArgs, ByVal answer As client.Message) As Boolean
    Try
        If Not IsP2PVoiceChat(xArg) OrElse xArg.RDVC Is Nothing Then Return False
        Dim offer As P2PVoiceOffer = Nothing
        SyncLock _p2pVoiceLock
            ' The offer is removed as it is read, so each offer can be accepted at most once.
            If _p2pVoiceOffers.TryGetValue(xArg.Key, offer) Then _p2pVoiceOffers.Remove(xArg.Key)
        End SyncLock
        If offer Is Nothing Then Return False
        ' The offer must be for the chat's current voice channel and at most 120 seconds old. An
        ' offer received 130 seconds ago is ignored.
        If Not String.Equals(offer.Channel, xArg.Vchannel) OrElse (DateTime.UtcNow - offer.Received).TotalSeconds > 120 Then
            P2PVoiceLog("callee: stale P2P offer ignored key=" & xArg.Key)
            Return False
        End If
        HookP2PVoiceEvents()
        DropP2PVoice(xArg.Key)
        Dim key = xArg.Key, shell = xArg.RDVC, peerName = xArg.ToUser.Name, chan0 = xArg.Vchannel
        ' The callee record starts as answered and keeps the answer message. SendP2PVoiceAnswer
        ' sends it later, once local candidates are known.
        Dim c As New P2PVoiceCall() With {.Key = key, .Shell = shell, .Answer = answer, .Answered = True, .RtcId = offer.RtcId, .RtcPeer = offer.RtcPeer}
        c.Fallback = Sub() P2PVoiceFallback(key, c, peerName, chan0, Nothing)
        shell.PrepareP2PVoice(ExClient.Client.Displayname, peerName, chan0, False, AddressOf c.HangUp, AddressOf c.SetMuted, AddressOf c.HasPeer)
        SyncLock _p2pVoiceLock
            ' The call is registered before the accept work is queued, so GetP2PVoice and
            ' DropP2PVoice see it while the accept runs.
            _p2pVoiceCalls(key) = c
        End SyncLock
        ThreadPool.QueueUserWorkItem(Sub() P2PVoiceAccept(key, c, offer.Pin, shell, offer.Candidates))
        P2PVoiceLog("callee accepting P2P key=" & key & " caller=[" & offer.Candidates & "]")
        Return True
    Catch ex As Exception
        Func.LogData("StartP2PVoiceAsCallee", ex)
        Return False
    End Try
End Function

''' <summary>
''' The call is recovered from the voice object's Tag. Events from voices without a P2PVoiceCall
''' tag, and names other than the three below, are ignored.
''' </summary>
Private Shared Sub OnP2PVoiceEvent(ByVal sender As RdProVoice, ByVal name As String, ByVal params As JObject)
    Dim c As P2PVoiceCall = TryCast(sender.Tag, P2PVoiceCall)
    If c Is Nothing Then Return
    Select Case name
        Case "call.candidates"
            Dim cand = RdProVoice.JoinList(TryCast(params("candidates"), JArray))
            RunP2PVoiceOnUi(Sub()
                ' Candidates that arrive after the local side ended the call are discarded.
                If c.LocalEnd Then Return
                If c.Answer Is Nothing OrElse Not c.AnswerSent Then
                    ' Offered records that a non-empty candidate list went out as an offer.
                    If cand.Length > 0 Then c.Offered = True
                    SendVoiceCallOffer(c, cand)
                ElseIf c.Answer IsNot Nothing AndAlso c.AnswerSent Then
                    SendP2PVoiceAnswer(c, cand)
                End If
            End Sub)
        Case "call.connected"
            P2PVoiceLog("connected key=" & c.Key & " " & params.ToString(Formatting.None))
            RefreshVoiceTooltipFor(c.Key)
        Case "call.ended"
            Dim reason = RdProVoice.Text(params("reason"))
            ' Connected is read on the event thread before posting, so the UI handler sees the
            ' state at the moment the call ended.
            Dim wasConnected = sender.Connected
            RunP2PVoiceOnUi(Sub() OnP2PVoiceEnded(c, reason, wasConnected))
    End Select
End Sub

''' <summary>
''' Sends the answer at most once per call and never after a local end. Dual-ring calls answer
''' through a separate cmd 157 signal to RtcPeer carrying the candidates, and the stored answer
''' message is not sent.
''' </summary>
Private Shared Sub SendP2PVoiceAnswer(ByVal c As P2PVoiceCall, ByVal cand As String)
    Try
        If c.Answer Is Nothing OrElse c.AnswerSent OrElse c.LocalEnd Then Return
        ' The flag is set before sending so a second candidates event cannot send the answer
        ' again.
        c.AnswerSent = True
        'Dual-ring call: answer through cmd 157.
        If Not String.IsNullOrEmpty(c.RtcId) Then
            SendVoiceCallRtc(c.RtcPeer, "A", "1", c.RtcId, "cand", cand)
            P2PVoiceLog("callee answered cmd 157 call id=" & c.RtcId & " key=" & c.Key)
            Return
        End If
        ' With an empty candidate list, p2p and pcand are not added. The caller then finds no
        ' pcand in StartP2PVoiceAsCaller and gets False.
        If Not String.IsNullOrEmpty(cand) Then c.Answer.SetAttribute("p2p", "1") : c.Answer.SetAttribute("pcand", cand)
        ExClient.Client.Send(c.Answer)
        P2PVoiceLog("callee answered with P2P candidates key=" & c.Key)
    Catch ex As Exception
        Func.LogData("SendP2PVoiceAnswer", ex)
    End Try
End Sub

End Class
