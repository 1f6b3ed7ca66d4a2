Imports OM.Common.Func
Imports OM.ChatCommands
Imports OM.Packet
Imports BELREDOR.RDPro
Imports System.Drawing.Imaging
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms
Imports OM.OMDB
Imports OM.RD
Imports OM.File
Imports OM.DragDrop
Imports System.Text.RegularExpressions
Imports OM.Upnpnat

Imports OM.User
Imports OM.Client
Imports OM.Common
Imports OM.Plugin
Imports System.Media
Imports System.Web.UI.WebControls

Partial Public Class ChatMaster

    Inherits Details


#Region "RDPro (in-messenger remote screen sharing)"

#End Region

#Region "RDPro routing & helpers"

    ''' <summary>
    ''' Sends our gathered candidate list to the remote host. For a group share
    ''' the candidates go to the host of the offer, tagged with the group key.
    ''' </summary>
    Public Sub SendRDProCandidates(chatKey As String, candidates As String)
        Try
            Dim xArg = GetRDProArg(chatKey)
            If xArg Is Nothing OrElse xArg.SendKey Is Nothing Then
                LogData("RDPro: viewer candidates dropped - no chat for " & chatKey)
                Return
            End If

            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                ' A group share is answered by the host of the offer, not the group.
                Dim offer = GetRDProGroupOffer(chatKey, DictValue(_rdProGroupViewHost, chatKey))
                If offer Is Nothing Then offer = GetRDProGroupCurrentOffer(chatKey)
                If offer Is Nothing OrElse offer.HostTarget Is Nothing Then
                    LogData("RDPro group: viewer candidates dropped - no host for " & chatKey)
                    Return
                End If
                Dim grp As New protocol.client.Message
                grp.Type = protocol.client.MessageType.message
                grp.To = offer.HostTarget
                ' These are the same attributes as the one-to-one send, addressed to the host,
                ' plus "g" naming the group chat the candidates belong to.
                grp.SetAttribute("mt", 2)
                grp.SetAttribute("cmd", 154)
                grp.SetAttribute("A", "1")
                grp.SetAttribute("cand", candidates)
                grp.SetAttribute("g", chatKey)
                Client().Send(grp)
                LogData("RDPro group: sent candidates to " & offer.HostName &
                        " [" & candidates & "]")
                Return
            End If

            Dim m As New protocol.client.Message
            m.Type = protocol.client.MessageType.message
            m.To = xArg.SendKey
            m.SetAttribute("mt", 2)
            m.SetAttribute("cmd", 154)
            m.SetAttribute("A", "1")
            m.SetAttribute("cand", candidates)
            Client().Send(m)
            LogData("RDPro: sent candidates to " & GetRDProPeerName(xArg) &
                    " [" & candidates & "]")
        Catch ex As Exception
            LogData("SendRDProCandidates", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the user a yes/no RDPro consent question. Returns 1 for Yes, 0 for No
    ''' or an error, and -1 when another prompt is already open.
    ''' </summary>
    Private Function AskRDPro(prompt As String) As Integer
        ' The flag is shared by every open chat, so only one RDPro prompt is on screen across the
        ' whole messenger. A second request gets -1 at once instead of a stacked dialog.
        If _rdProPromptOpen Then
            LogData("RDPro: a prompt is already open - ignoring this request")
            Return -1
        End If
        _rdProPromptOpen = True
        Try
            ' Line breaks are flattened so the prompt logs as a single line.
            LogData("RDPro: prompt shown: " & prompt.Replace(Environment.NewLine, " "))
            Dim answer As DialogResult = ShowRDProDialog(prompt, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            LogData("RDPro: prompt answered: " & answer.ToString())
            If answer = DialogResult.Yes Then
                Return 1
            End If
            Return 0
        Catch ex As Exception
            LogData("AskRDPro", ex)
            Return 0
        Finally
            ' The flag is cleared in Finally, so a No, a Yes or an exception never leaves later
            ' prompts blocked.
            _rdProPromptOpen = False
        End Try
    End Function

    ''' <summary>
    ''' TeamTalk sends its copy of the same "remote desktop" request as a fallback.
    ''' When the RDPro share for this chat was accepted within the last minute,
    ''' the fallback request is accepted at once instead of asking again.
    ''' Returns True when the request was handled here.
    ''' </summary>
    Private Function TryAutoAcceptRDProFallback(xArg As ExtendsChatArgs, str As String,
                                                chan As String, sendername As String) As Boolean
        Try
            If xArg Is Nothing Then Return False
            If Not str.ToLower().Equals("remotedesktop") Then Return False
            Dim acceptedAt As DateTime
            ' The entry is removed before the age check, so one acceptance auto-accepts at most
            ' one fallback request. A stale entry is discarded rather than kept.
            If Not _rdProViewerAccepted.TryGetValue(xArg.Key, acceptedAt) Then Return False
            _rdProViewerAccepted.Remove(xArg.Key)
            ' Older than 60000 ms (one minute) means the request is not this share's duplicate. It
            ' then goes through the normal ask.
            If DateTime.UtcNow.Subtract(acceptedAt).TotalMilliseconds > RDPRO_FALLBACK_AUTOACCEPT_MS Then Return False
            LogData("RDPro: duplicate RD request ignored - auto-accepting TeamTalk fallback for already-accepted RDPro share (" & xArg.Key & ")")
            AcceptVideoVoiceRequest(xArg, "remotedesktop", chan, sendername)
            Return True
        Catch ex As Exception
            LogData("TryAutoAcceptRDProFallback", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows the incoming share request alert and rings. When the alert cannot
    ''' be shown, the user is asked with a plain prompt instead.
    ''' </summary>
    Private Sub ShowRDProShareRequest(xArg As ExtendsChatArgs, sendername As String)
        Try
            LogData("RDPro: share request alert shown for " & sendername)
            ShowVoipNotification(xArg.Key, sendername, String.Empty, False, True, True)
            Playring()
        Catch ex As Exception
            LogData("ShowRDProShareRequest", ex)
            ' This runs only when the alert or ring failed. The offer is taken out of the pending
            ' list first, so a later accept or cancel for this chat does not find it again.
            Dim offer As RdProPendingViewOffer = Nothing
            If _rdProPendingViewOffers.TryGetValue(xArg.Key, offer) Then
                _rdProPendingViewOffers.Remove(xArg.Key)
            End If
            ' AskRDPro returns -1 while another prompt is open. That result is not 1, so a busy
            ' prompt ends as a decline of this offer.
            If offer IsNot Nothing AndAlso AskRDPro(String.Format("{0} {1}", sendername, ChangeLanguageForText("wants to share their screen with you."))) = 1 Then
                StartRDProViewerConnect(xArg, offer)
            ElseIf offer IsNot Nothing Then
                StopRDProSession(xArg, True, "declined", "", RdProRole.Viewer)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Finds the live call the RDPro popup should be drawn around, and its layout:
    ''' "video" or "voice" for a call, "rd" when there is none.
    ''' </summary>
    Private Shared Function GetRDProPopupCall(ByRef layout As String) As ExtendsChatArgs
        layout = "rd"
        Try
            ' The voice-call key is tried before the popup's own chat. Within one chat, video is
            ' tried before voice, so a live call always decides the layout over the popup's chat.
            For Each tag As String In New String() {VOICECALL_KEY, _rdProHostPopupKey}
                If String.IsNullOrEmpty(tag) Then Continue For
                Dim xArg = ICHAT_TABS.GetExtendsArg(tag)
                If xArg Is Nothing Then Continue For
                If VIDEOCALL AndAlso xArg.RDV IsNot Nothing AndAlso xArg.VideoChatTag = "G" Then
                    layout = "video"
                    Return xArg
                End If
                If VOICECALL AndAlso xArg.RDVC IsNot Nothing AndAlso xArg.VoiceChatTag = "G" Then
                    layout = "voice"
                    Return xArg
                End If
            Next
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Decides whether the RDPro popup takes over a call's own popup. It does for
    ''' the voice or video pair of the call it is drawn around; the takeover is
    ''' then handled on the owner chat's thread.
    ''' </summary>
    Private Shared Function RDProTakesCallPopup(rd As RemoteDesktop) As Boolean
        Try
            Dim job As New RdProPopupTakeoverJob()
            If rd Is Nothing OrElse _rdProHostPopup Is Nothing OrElse _rdProHostPopup.IsDisposed Then Return False
            ' The sending side of a TeamTalk remote desktop is never taken over.
            If rd.RemoteDesktop AndAlso rd.Senderr Then Return False
            Dim layout As String = String.Empty
            Dim callArg As ExtendsChatArgs = GetRDProPopupCall(layout)
            If callArg Is Nothing Then Return False
            ' Only that call's own voice or video RemoteDesktop is taken over, never some other
            ' chat's.
            If rd IsNot callArg.RDVC AndAlso rd IsNot callArg.RDV Then Return False
            job.Owner = _rdProHostPopupOwner
            job.ChatKey = _rdProHostPopupKey
            ' BeginInvoke needs a created handle. Without one the takeover job is not queued, but
            ' the call popup is still reported as taken.
            If job.Owner IsNot Nothing AndAlso job.Owner.IsHandleCreated Then
                job.Owner.BeginInvoke(New MethodInvoker(AddressOf job.Run))
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The user accepted a share request. A pending group offer is answered
    ''' first; otherwise the one-to-one offer for this chat starts the viewer.
    ''' </summary>
    Public Sub OnRDProShareAccept(xArg As ExtendsChatArgs, str As String,
                                  chan As String, sname As String)
        Try
            StopRinging()
            If xArg Is Nothing Then Return

            Dim groupOffer As RdProGroupOffer = Nothing
            ' A group offer wins. When both kinds are pending for the same key, the one-to-one
            ' offer is left in the pending list.
            If _rdProPendingGroupViewOffers.TryGetValue(xArg.Key, groupOffer) Then
                _rdProPendingGroupViewOffers.Remove(xArg.Key)
                LogData("RDPro group: share request accepted for " & sname)
                StartRDProGroupViewer(xArg, xArg.Key, groupOffer, "accept")
                Return
            End If

            Dim offer As RdProPendingViewOffer = Nothing
            If _rdProPendingViewOffers.TryGetValue(xArg.Key, offer) Then
                _rdProPendingViewOffers.Remove(xArg.Key)
            End If
            If offer Is Nothing Then Return

            LogData("RDPro: share request accepted for " & sname)
            StartRDProViewerConnect(xArg, offer)

        Catch ex As Exception
            LogData("OnRDProShareAccept", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The user declined a share request. A declined one-to-one request stops
    ''' the session and tells the host.
    ''' </summary>
    Public Sub OnRDProShareCancel(xArg As ExtendsChatArgs, str As String,
                                  sname As String)
        Try
            StopRinging()
            If xArg Is Nothing Then Return
            ' Dictionary.Remove returns True only when the key was present. A declined group offer
            ' sends nothing to the host and stops no session.
            If _rdProPendingGroupViewOffers.Remove(xArg.Key) Then
                LogData("RDPro group: share request declined for " & sname)
                Return
            End If
            ' Removing an absent key is harmless. The decline is still sent even when no
            ' one-to-one offer was pending.
            _rdProPendingViewOffers.Remove(xArg.Key)
            LogData("RDPro: share request declined for " & sname)
            StopRDProSession(xArg, True, "declined", "", RdProRole.Viewer)
        Catch ex As Exception
            LogData("OnRDProShareCancel", ex)
        End Try
    End Sub

#End Region

#Region "RDPro viewer (the <B>remote</B> side receiving"

    Private Shared Function GetRDProViewerTitle(remoteName As String) As String
        Return ChangeLanguageForText("Remote Desktop of") & " " & remoteName
    End Function

    ''' <summary>
    ''' Starts viewing an RDPro screen share once consent is given. A second
    ''' viewer for the same peer is refused. When the offer carries no candidate
    ''' list, the host's own address is used as the only candidate. The connect
    ''' itself runs in the background.
    ''' </summary>
    Private Sub StartRDProViewerConnect(xArg As ExtendsChatArgs,
                                        offer As RdProPendingViewOffer)
        Try
            Dim job As New RdProViewerConnectJob()
            job.Owner = Me
            If xArg Is Nothing OrElse offer Is Nothing Then Return
            ' The duplicate check runs before the acceptance time is recorded, so a refused second
            ' viewer does not arm the TeamTalk fallback auto-accept.
            If RdProSessions.IsViewing(xArg.Key) Then
                LogData("RDPRO-VIEWER REJECT duplicate peer=" & offer.Sender _
                        & " session=" & xArg.Key & " dir=" & offer.Sender _
                        & "->me - already viewing this peer")
                Return
            End If
            LogData("RDPRO-VIEWER START peer=" & offer.Sender & " session=" & xArg.Key _
                    & " dir=" & offer.Sender & "->me")
            ' This timestamp arms TryAutoAcceptRDProFallback for one minute. It is set before the
            ' background connect so a fallback arriving during the connect is still matched.
            _rdProViewerAccepted(xArg.Key) = DateTime.UtcNow
            LogData("RDPro: RDPro connection started (viewer) for " & xArg.Key)
            HookRDProEvents()
            job.Key = xArg.Key
            job.Ip = offer.Ip
            job.Port = offer.Port
            job.Pin = offer.Pin
            job.ViewOnly = Not offer.AllowControl
            job.Sender = offer.Sender
            job.Candidates = offer.Candidates
            ' The flag is recorded before the substitute candidate is filled in, so it reflects
            ' what the peer actually sent.
            SetRDProPeerSentNoCandidates(job.Key, String.IsNullOrEmpty(job.Candidates))
            ' An offer from an older build carries no list - take the host's
            ' own address as the only candidate.
            If String.IsNullOrEmpty(job.Candidates) Then
                LogData("RDPro: the offer from " & job.Sender & " carried no candidate list - that side is on an older build")
                job.Candidates = FormatRDProEndpoint(job.Ip, job.Port)
            End If
            LogData($"RDPro: accepting offer from {job.Sender} host={job.Ip}:{job.Port} viewOnly={job.ViewOnly} cand=[{job.Candidates}]")
            SetRDProDirTag(xArg.Key, RdProRole.Viewer, "R")
            ' The connect and its follow-up run off the UI thread, so the chat window stays
            ' responsive while candidates are tried.
            RunRDProInBackground("viewer.connect", AddressOf job.Connect, AddressOf job.AfterConnect, Nothing)
        Catch ex As Exception
            LogData("StartRDProViewerConnect", ex)
            ShowRDProError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Displays a prompt in a modal message box owned by an invisible top-most
    ''' form centred on this chat's screen, so the prompt comes up in front, and
    ''' returns the result.
    ''' </summary>
    Private Function ShowRDProDialog(text As String, buttons As MessageBoxButtons,
                                     icon As MessageBoxIcon) As DialogResult
        ' WorkingArea excludes the taskbar. For an area at 0,0 sized 1920x1040, the invisible
        ' owner sits at 960,520, so the box centres on this chat's screen.
        Dim oHost = Screen.FromControl(Me).WorkingArea
        Using owner As New Form
            owner.FormBorderStyle = FormBorderStyle.None
            owner.ShowInTaskbar = False
            owner.StartPosition = FormStartPosition.Manual
            owner.Size = New Size(1, 1)
            owner.Location = New Point(oHost.Left + oHost.Width \ 2,
                                       oHost.Top + oHost.Height \ 2)
            ' The owner is fully transparent and top-most. It is shown and activated so the
            ' message box it owns comes up in front of other windows.
            owner.Opacity = 0
            owner.TopMost = True
            owner.Show()
            owner.Activate()
            ' The Using block disposes the invisible owner as soon as the user answers.
            Return MessageBox.Show(owner, text, PRODUCT_NAME, buttons, icon)
        End Using
    End Function

    ''' <summary>
    ''' Runs one RDPro step on a background thread; onSuccess reports the outcome.
    ''' </summary>
    Private Sub RunRDProInBackground(what As String, work As Action,
                                     onSuccess As Action, Optional fallbackChatKey As String = Nothing)
        Dim job As New RdProBackgroundJob()
        job.Owner = Me
        job.What = what
        job.Work = work
        job.OnSuccess = onSuccess
        job.FallbackChatKey = fallbackChatKey
        ' As a background thread it does not keep the process alive on exit. Its name reads, for
        ' example, "rdpro-viewer.connect".
        Dim t As New System.Threading.Thread(AddressOf job.Run) With {
             .IsBackground = True,
             .Name = "rdpro-" & job.What}
        t.Start()
    End Sub

#End Region

#Region "RDPro signalling & tooltip helpers"

    ''' <summary>
    ''' Summarizes the RDPro fields a signal carried for the log; the pin is masked.
    ''' </summary>
    Private Shared Function DescribeRDProSignal(msg As protocol.client.Message) As String
        Try
            If msg Is Nothing Then Return "(no message)"
            Dim f = BuildRDProFields(msg)
            Dim parts As New List(Of String)
            ' Fields come out in this fixed order. Absent keys are skipped and keys outside this
            ' list never reach the log.
            For Each key As String In New String() {"P", "R", "A", "C", "F", "B", "os", "ip", "port",
                                          "fp", "cand"}
                If f.ContainsKey(key) Then parts.Add(key & "=" & f(key))
            Next
            ' Only the presence of a pin is logged, never its value.
            If f.ContainsKey("pin") Then parts.Add("pin=******")
            Return String.Join(" ", parts.ToArray())
        Catch ex As Exception
            Return "(unreadable: " & ex.Message & ")"
        End Try
    End Function

    ''' <summary>
    ''' The first address of an ip attribute. The selection rides as a comma
    ''' separated list; the socket takes one plain address.
    ''' </summary>
    Private Shared Function FirstRDProAddress(ip As String) As String
        ' Examples: "a, b" gives "a", and ", b" gives "b". A null or empty value is returned
        ' unchanged. When no part is non-blank, the whole trimmed value is returned.
        If String.IsNullOrEmpty(ip) Then Return ip
        For Each a In ip.Split(","c)
            Dim t = a.Trim()
            If t.Length > 0 Then Return t
        Next
        Return ip.Trim()
    End Function

    ''' <summary>
    ''' One candidate as an "ip:port" string, bracketing an IPv6 address the way a
    ''' URL does - brackets keep the value free of a list separator and let an
    ''' IPv6 address parse back unambiguously.
    ''' </summary>
    Private Shared Function FormatRDProEndpoint(ip As String, port As Integer) As String
        ' An IPv4 address has no colon and is left bare. An already bracketed value, such as
        ' "[::1]" with port 80, becomes "[::1]:80" without doubled brackets.
        If Not String.IsNullOrEmpty(ip) AndAlso ip.Contains(":") AndAlso Not ip.StartsWith("[") Then
            Return String.Format("[{0}]:{1}", ip, port)
        End If
        Return String.Format("{0}:{1}", ip, port)
    End Function

    ''' <summary>
    ''' The display name of the peer in this conversation, or an empty string.
    ''' </summary>
    Private Function GetRDProPeerName(xArg As ExtendsChatArgs) As String
        Try
            If xArg IsNot Nothing AndAlso xArg.ToUser IsNot Nothing Then Return xArg.ToUser.Name
        Catch
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Writes a short RDPro status line to the log and to the screen-share tooltip,
    ''' so the user always sees which step last succeeded.
    ''' </summary>
    Private Sub ShowRDProStatus(message As String)
        Try
            LogData("RDPro: " & message)
            ' When RefreshRDTooltip reports it set the tooltip, the status goes to the log only.
            If RefreshRDTooltip() Then Return
            ' While idle the default screen-sharing tooltip is restored; otherwise
            ' the status line is shown.
            If IsRDProIdleHere() Then
                SetDefaultRDProToolTip()
            Else
                ToolTip1.SetToolTip(picViewDesktopTest, message)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Whether this conversation has no RDPro tag set and no active RDPro session,
    ''' so its tooltip may show the idle screen-sharing text.
    ''' </summary>
    Private Function IsRDProIdleHere() As Boolean
        Try
            ' With no send key the chat is not treated as idle, so the default tooltip is not
            ' restored.
            If _sendKey Is Nothing Then Return False
            Dim xArg As ExtendsChatArgs = GetRDProArg(_sendKey.Bare)
            If xArg Is Nothing Then Return False
            ' A null tag counts as no tag.
            Dim tag As String = If(xArg.RDProTag, String.Empty)
            If Not String.IsNullOrEmpty(tag) AndAlso Not tag.Equals("") Then Return False
            Return Not RdProSessions.IsActive(xArg.Key)
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "The RDPro popup - built on the frmVideoIcon constructor"

    ''' <summary>
    ''' Queues a check on the UI thread that keeps the RDPro popup clear of any
    ''' call popup on screen.
    ''' </summary>
    Private Sub QueueRDProPopupClear()
        Try
            If _rdProHostPopup Is Nothing Then Return
            ' Without a window handle BeginInvoke cannot be used, so the check runs right away on
            ' the calling thread.
            If MyBase.IsHandleCreated Then
                MyBase.BeginInvoke(New MethodInvoker(AddressOf KeepRDProPopupClearOfCallPopups))
            Else
                KeepRDProPopupClearOfCallPopups()
            End If
        Catch ex As Exception
            LogData("QueueRDProPopupClear", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the RDPro popup clear of any TeamTalk call popup standing on the same
    ''' spot, so the two are never seen stacked on each other.
    ''' </summary>
    Private Sub KeepRDProPopupClearOfCallPopups()
        Try
            ' The shared field is read once, so one pass works on one popup even if the field is
            ' cleared meanwhile.
            Dim theirPopup As frmVideoIcon = _rdProHostPopup
            If theirPopup Is Nothing OrElse theirPopup.IsDisposed Then Return

            Dim theyAreIn As New List(Of frmVideoIcon)()
            For Each tag As String In New String() {VOICECALL_KEY, REMOTEDESK_KEY, _rdProHostPopupKey}
                If String.IsNullOrEmpty(tag) Then Continue For
                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(tag)
                If xArg Is Nothing Then Continue For
                For Each rd In New RemoteDesktop() {xArg.RDV, xArg.RDVC, xArg.RD}
                    If rd Is Nothing OrElse rd.frmpopup Is Nothing Then Continue For
                    If rd.frmpopup.IsDisposed Then Continue For
                    ' The same form can be reached through more than one key, so each popup is
                    ' checked only once.
                    If Not theyAreIn.Contains(rd.frmpopup) Then theyAreIn.Add(rd.frmpopup)
                Next
            Next
            For Each otherPopup In theyAreIn
                If otherPopup.Bounds.IntersectsWith(theirPopup.Bounds) Then
                    ' The popup is moved to the left of the other one with a 6 px gap and the same
                    ' top, clamped at 0. Example: the other popup at Left 1500 and ours 300 wide
                    ' gives 1194. The other at Left 100 gives 0.
                    theirPopup.Location = New Point(
                        Math.Max(0, otherPopup.Left - theirPopup.Width - 6),
                        otherPopup.Top)
                    LogData("RDPro: share popup moved clear of a TeamTalk call popup")
                End If
            Next
        Catch ex As Exception
            LogData("KeepRDProPopupClearOfCallPopups", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues a refresh of the RDPro popup on the UI thread.
    ''' </summary>
    Private Sub QueueRDProPopupRefresh()
        Try
            If _rdProHostPopup Is Nothing Then Return
            ' Unlike the clear check, a refresh with no window handle is dropped.
            If MyBase.IsHandleCreated Then
                MyBase.BeginInvoke(New MethodInvoker(
                    Sub() RefreshRDProPopupVoice(String.Empty, String.Empty)))
            End If
        Catch ex As Exception
            LogData("QueueRDProPopupRefresh", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the live RDPro popup in the layout that now applies.
    ''' </summary>
    Private Sub RefreshRDProPopupVoice(chatKey As String, voicechattag As String)
        Try
            If _rdProHostPopup Is Nothing OrElse _rdProHostPopup.IsDisposed Then Return
            ' The rebuild uses the stored popup key, so the popup stays with the chat it was shown
            ' for.
            ShowRDProHostPopup(_rdProHostPopupKey)
        Catch ex As Exception
            LogData("RefreshRDProPopupVoice", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the RDPro popup for a conversation. It is drawn around the live voice
    ''' or video call when there is one, or standalone otherwise, and is built
    ''' through the frmVideoIcon constructor the same way a call popup is.
    ''' </summary>
    Private Sub ShowRDProHostPopup(chatKey As String)
        Try
            ' While TeamTalk shares this conversation's desktop, its screen is
            ' the single popup - RDPro does not draw a second one.
            If IsTeamTalkShareLive(chatKey) Then
                LogData("RDPro: share popup not shown for " & chatKey & " - TeamTalk RD owns it")
                Return
            End If
            Dim layout As String = String.Empty
            Dim xArg As ExtendsChatArgs = GetRDProPopupCall(layout)
            ' The popup is reused only when the chat, layout and call are all unchanged, and then
            ' only its mute state is updated. Any change rebuilds it.
            If _rdProHostPopup IsNot Nothing AndAlso Not _rdProHostPopup.IsDisposed _
               AndAlso String.Equals(_rdProHostPopupKey, chatKey) AndAlso String.Equals(_rdProPopupLayout, layout) _
               AndAlso _rdProPopupCallArg Is xArg Then
                If xArg IsNot Nothing Then
                    _rdProHostPopup.ChangeMuteMicvideo(String.Equals(xArg.MuteChatTag, "S"))
                End If
                QueueRDProPopupClear()
                Return
            End If
            ' Closing saves the old position into _rdProPopupX/_rdProPopupY, which the new popup
            ' is built at.
            CloseRDProPopupForm()
            ' The call's own popups give way to the RDPro popup.
            If xArg IsNot Nothing Then
                If xArg.RDVC IsNot Nothing Then xArg.RDVC.DeActivatePopup()
                If xArg.RDV IsNot Nothing Then xArg.RDV.DeActivatePopup()
            End If

            ' frmVideoIcon reads ALLOW_CONTROL and MUTE_MIC as it builds; both are
            ' set for this popup only and restored afterwards.
            Dim prevControl As Boolean = ALLOW_CONTROL
            Dim prevMute As String = MUTE_MIC
            Dim callMutes As Boolean = (xArg IsNot Nothing AndAlso String.Equals(xArg.MuteChatTag, "S"))
            Dim _f As frmVideoIcon
            Try
                ' The globals are restored in Finally, so a failing constructor never leaves them
                ' changed for other popups. MUTE_MIC is saved and restored so nothing the build
                ' leaves in it outlives this popup.
                ALLOW_CONTROL = RdProSessions.HostAllowsControl(chatKey)
                _f = New frmVideoIcon(chatKey, callMutes, _rdProPopupX, _rdProPopupY,
                                      layout = "video" OrElse layout = "voice", False,
                                      True, If(xArg Is Nothing, String.Empty, xArg.VoiceChatTag))
            Finally
                ALLOW_CONTROL = prevControl
                MUTE_MIC = prevMute
            End Try
            AddHandler _f.EndRDCall, AddressOf OnRDProPopupEndRD
            AddHandler _f.Sharecursor, AddressOf OnRDProPopupShareCursor
            ' Around a call, the popup's mute and end buttons act on that call;
            ' standalone, the voice button is hidden.
            If layout = "voice" Then
                AddHandler _f.MuteMicIcon, AddressOf xArg.RDVC.MuteMicVoice
                AddHandler _f.EndVideoCall, AddressOf xArg.RDVC.EndVoiceCall
            ElseIf layout = "video" Then
                AddHandler _f.MuteMicIcon, AddressOf xArg.RDV.MuteMicVoice
                AddHandler _f.EndVoiceCall, AddressOf xArg.RDV.EndVoiceCall
                AddHandler _f.EndVideoCall, AddressOf xArg.RDV.EndVideoCall
            Else
                _f.SetVoiceChatButton(False, String.Empty)
            End If
            Dim form As frmVideoIcon = _f
            ' The shared fields are set only after the form is built, so a failed build leaves no
            ' popup recorded. CloseRDProPopupForm has already cleared the old one.
            _rdProHostPopup = form
            _rdProHostPopupKey = chatKey
            _rdProHostPopupOwner = Me
            _rdProPopupCallArg = xArg
            _rdProPopupLayout = layout
            form.SetConnectionInfo("P2P", ChangeLanguageForText("Remote Desktop - P2P Connected"))
            ' While this popup shows, RDPro decides whether a call's popup is taken over.
            RemoteDesktop.PopupTakeover = AddressOf RDProTakesCallPopup
            QueueRDProPopupClear()
            LogData("RDPro: share popup shown for " & chatKey & " layout=" & layout)
        Catch ex As Exception
            LogData("ShowRDProHostPopup", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Whether the given call still has an incoming voice or video request ringing.
    ''' </summary>
    Private Function IsVoiceVideoRequestRinging(xArg As ExtendsChatArgs) As Boolean
        Try
            If xArg Is Nothing Then Return False
            ' "R" on either tag marks a request still ringing.
            Return String.Equals(xArg.VoiceChatTag, "R") OrElse String.Equals(xArg.VideoChatTag, "R")
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "RDPro popup lifecycle & handlers"

    ''' <summary>
    ''' Whether TeamTalk currently shares this conversation's desktop.
    ''' </summary>
    Private Function IsTeamTalkShareLive(chatKey As String) As Boolean
        Try
            ' Only the chat holding REMOTEDESK_KEY counts, and only while this side is the sender.
            If Not REMOTEDESK OrElse Not String.Equals(REMOTEDESK_KEY, chatKey) Then Return False
            Dim xArg = ICHAT_TABS.GetExtendsArg(chatKey)
            Return xArg IsNot Nothing AndAlso xArg.RD IsNot Nothing AndAlso xArg.RD.Senderr
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Closes the RDPro popup form and remembers where it stood.
    ''' </summary>
    Private Sub CloseRDProPopupForm()
        Try
            Dim popup = _rdProHostPopup
            ' The shared fields are cleared before Close, so anything reached during the close
            ' sees no popup. The key and owner are kept for a rebuild; HideRDProHostPopup clears
            ' those.
            _rdProHostPopup = Nothing
            _rdProPopupCallArg = Nothing
            _rdProPopupLayout = String.Empty
            If popup Is Nothing Then Return
            ' The handlers are detached before Close, so this form no longer calls back into the
            ' RDPro handlers.
            RemoveHandler popup.EndRDCall, AddressOf OnRDProPopupEndRD
            RemoveHandler popup.Sharecursor, AddressOf OnRDProPopupShareCursor
            If Not popup.IsDisposed Then
                ' The position is saved only from a live form. A disposed popup leaves the last
                ' saved spot in place.
                _rdProPopupX = popup.Location.X
                _rdProPopupY = popup.Location.Y
                popup.Close()
            End If
        Catch ex As Exception
            LogData("CloseRDProPopupForm", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the RDPro popup - for any chat, or only when it belongs to chatKey -
    ''' and gives the call it was drawn around its own popup back.
    ''' </summary>
    Private Sub HideRDProHostPopup(Optional chatKey As String = Nothing)
        Try
            If _rdProHostPopup Is Nothing Then Return
            ' Nothing hides the popup whatever chat owns it. A key hides it only for that chat.
            If chatKey IsNot Nothing AndAlso Not String.Equals(_rdProHostPopupKey, chatKey) Then Return
            ' The call is captured before CloseRDProPopupForm clears _rdProPopupCallArg. Without
            ' that, the call could not get its popup back.
            Dim popupArg As ExtendsChatArgs = _rdProPopupCallArg
            CloseRDProPopupForm()
            _rdProHostPopupKey = String.Empty
            _rdProHostPopupOwner = Nothing
            RemoteDesktop.PopupTakeover = Nothing
            If popupArg IsNot Nothing Then
                RDPopupInPopupView(popupArg)
            End If
        Catch ex As Exception
            LogData("HideRDProHostPopup", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The user pressed End on the popup; the end is handled on the owner
    ''' chat's thread.
    ''' </summary>
    Private Sub OnRDProPopupEndRD()
        Try
            Dim job As New RdProPopupEndJob()
            ' With no recorded owner this chat runs the end. BeginInvoke lets the popup's click
            ' handler return before the session is torn down.
            job.Owner = If(_rdProHostPopupOwner, Me)
            job.ChatKey = _rdProHostPopupKey
            job.Owner.BeginInvoke(New MethodInvoker(AddressOf job.Run))
        Catch ex As Exception
            LogData("OnRDProPopupEndRD", ex)
        End Try
    End Sub
#End Region

End Class
