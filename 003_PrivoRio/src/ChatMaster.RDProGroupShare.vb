' Runs group screen sharing for a chat window and keeps its toolbar icon in step. The host side
' collects online room members, starts a group host session in the background, and sends each
' member an offer message (cmd 154) carrying address, port, pin, fingerprint, candidates and room.
' The viewer side uses cached offers, keyed by room plus lowercased host bare id, to re-request a
' host's offer or to ask that host for a TeamTalk fallback. Per-room maps record which host is
' being viewed, requested, rejoined or last offered. Host and viewer tags per chat are merged into
' one icon state, and image changes are marshalled to the UI thread.
Imports System.Threading
Imports OM.Common
Imports OM.Packet
Imports BELREDOR.RDPro

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details


    Private Sub OnRDProPopupShareCursor(ByVal allow As Boolean)
        Try
            ' The popup key is copied to a local so the background thread keeps this key even if
            ' the field changes later.
            Dim key = _rdProHostPopupKey
            If String.IsNullOrEmpty(key) Then Return
            ' The cursor setting is only forwarded while an RDPro session is active for the key
            ' and no TeamTalk share is live for it.
            If Not RdProSessions.IsActive(key) OrElse IsTeamTalkShareLive(key) Then
                OM.Common.Func.LogData("RDPro: share popup cursor ignored for " & key & " - no active RDPro share")
                Return
            End If
            ' The share runs on a background thread so the UI thread is not blocked, and it does
            ' not keep the process alive on exit; allow becomes "1" or "0".
            Dim t As New Thread(Sub() ShareRDProCursorToCurrentSession(key, If(allow, "1", "0")))
            t.IsBackground = True
            t.Start()
        Catch ex As Exception
            Func.LogData("OnRDProPopupShareCursor", ex)
        End Try
    End Sub


    Private Sub SetDefaultRDProToolTip()
        Try
            ToolTip1.SetToolTip(picViewDesktopTest, Modcommon.ChangeLanguageForText("Remote Desktop"))
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Logs the raw message, then shows a warning whose localized header is separated from the
    ''' message by a blank line; any failure while showing it is swallowed.
    ''' </summary>
    Private Sub ShowRDProError(ByVal message As String)
        Try
            OM.Common.Func.LogData("RDPro error: " & message)
            ShowRDProDialog(String.Format("{0}{1}{2}", Modcommon.ChangeLanguageForText("Remote Desktop Test could not start."), Environment.NewLine & Environment.NewLine, message), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch ex As Exception

        End Try


    End Sub


    Private Sub RemoteDesktopTestGroup_click(ByVal xArg As ExtendsChatArgs)

        Try

            If xArg Is Nothing Then Return

            ' A click during an active session acts as a stop toggle, and the stop only happens
            ' when AskRDPro returns 1.
            If RdProSessions.IsActive(xArg.Key) Then
                If AskRDPro(Modcommon.ChangeLanguageForText("Stop the Remote Desktop session?")) = 1 Then
                    ' The role is read before StopRDProGroup runs and is passed to it as the
                    ' hosting flag.
                    Dim wasHosting = RdProSessions.RoleOf(xArg.Key) = RdProRole.Host
                    StopRDProGroup(xArg, wasHosting)
                    ShowRDProStatus(Modcommon.ChangeLanguageForText("Remote Desktop session stopped."))
                End If
                Return
            End If

            ' These values only shape the options dialog: whether anyone can watch, and whose
            ' remembered screen the user could view.
            Dim hasMembers = GetOnlineGroupMembers(xArg).Count > 0
            Dim rememberedOffer = GetRDProGroupCurrentOffer(xArg.Key)
            Dim hasViewableScreen = rememberedOffer IsNot Nothing
            Dim viewableScreenOwner = If(rememberedOffer IsNot Nothing, rememberedOffer.HostName, String.Empty)

            ' Any open options form is closed first, so only one is shown at a time.
            CloseRDProOption()
            ShowRDProOption(New frmRDProOption(hasMembers, GetRDProGroupName(xArg), hasViewableScreen, viewableScreenOwner))

        Catch ex As Exception
            Func.LogData("RemoteDesktopTestGroup_click", ex)
        End Try


    End Sub


    ''' <summary>
    ''' Builds the list of members who could view a share. It skips empty names, the local user
    ''' (matched by display name), unknown users, users with no JKey, and users logged off or
    ''' offline. On an exception it returns whatever was collected so far.
    ''' </summary>
    Private Function GetOnlineGroupMembers(ByVal xArg As ExtendsChatArgs) As List(Of RdProGroupMember)
        Dim members As New List(Of RdProGroupMember)()
        Try
            Dim chatUserNames As String() = Modcommon.ICHAT_TABS.GetGroupChatUsers(Me, xArg)
            If chatUserNames Is Nothing Then Return members

            Dim myDisplayName = ExClient.Client().Displayname
            Dim addedBare As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each chatUserName In chatUserNames
                If String.IsNullOrEmpty(chatUserName) Then Continue For
                If chatUserName = myDisplayName Then Continue For
                Dim chatUser = UserCollection.GetUserByName(chatUserName)
                If chatUser Is Nothing OrElse chatUser.JKey Is Nothing Then Continue For
                If chatUser.UserStatus = OM.User.UserStatus.Logoff OrElse chatUser.UserStatus = OM.User.UserStatus.Offline Then Continue For
                ' HashSet.Add returns False for a bare id already seen, compared without case, so
                ' a user listed twice is added once.
                If addedBare.Add(chatUser.JKey.Bare) Then
                    members.Add(New RdProGroupMember With {.ToJid = chatUser.JKey, .Name = chatUser.Name, .Joined = False})
                End If
            Next
        Catch ex As Exception
            Func.LogData("GetOnlineGroupMembers", ex)
        End Try
        Return members
    End Function


    ''' <summary>
    ''' Builds the offer cache key from the room and the lowercased host; the room part keeps its
    ''' case. For example, room "r1" with host "Bob@Srv" gives "r1|bob@srv".
    ''' </summary>
    Private Shared Function RdProGroupSessionKey(ByVal room As String, ByVal hostBare As String) As String
        Return room & "|" & If(hostBare, String.Empty).ToLowerInvariant()
    End Function


    Private Function GetRDProGroupOffer(ByVal room As String, ByVal hostBare As String) As RdProGroupOffer
        ' An empty room or host returns Nothing instead of looking up a partial key such as "r1|".
        If String.IsNullOrEmpty(room) OrElse String.IsNullOrEmpty(hostBare) Then Return Nothing
        Dim offer As RdProGroupOffer = Nothing
        _rdProGroupHostOffers.TryGetValue(RdProGroupSessionKey(room, hostBare), offer)
        Return offer
    End Function


    ''' <summary>
    ''' Returns an empty string for a missing key, so callers can chain lookups without null checks.
    ''' </summary>
    Private Function DictValue(ByVal d As Dictionary(Of String, String), ByVal key As String) As String
        Dim value As String = Nothing
        If d.TryGetValue(key, value) Then Return value
        Return String.Empty
    End Function


    ''' <summary>
    ''' Finds the most relevant cached offer for a room. It tries the viewed host first, then the
    ''' requested, rejoin and last-offered hosts, and returns the first that still has an offer. An
    ''' empty entry yields Nothing from GetRDProGroupOffer, so the search moves on.
    ''' </summary>
    Private Function GetRDProGroupCurrentOffer(ByVal room As String) As RdProGroupOffer
        Dim ids As String() = {DictValue(_rdProGroupViewHost, room), DictValue(_rdProGroupRequestHost, room), DictValue(_rdProGroupRejoinHost, room), DictValue(_rdProGroupLastOfferHost, room)}
        For Each hostBare In ids
            Dim offer = GetRDProGroupOffer(room, hostBare)
            If offer IsNot Nothing Then Return offer
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Drops one host's offer and clears only those room entries that point at that host (compared
    ''' without case), so entries naming other hosts in the room survive.
    ''' </summary>
    Private Sub ForgetRDProGroupHost(ByVal room As String, ByVal hostBare As String)
        _rdProGroupHostOffers.Remove(RdProGroupSessionKey(room, hostBare))
        For Each d In New Dictionary(Of String, String)() {_rdProGroupViewHost, _rdProGroupRejoinHost, _rdProGroupRequestHost, _rdProGroupLastOfferHost}
            If String.Equals(DictValue(d, room), hostBare, StringComparison.OrdinalIgnoreCase) Then d.Remove(room)
        Next
        ' If the last-offered host was cleared, another cached offer for the same room is
        ' promoted, taking the first key with the "room|" prefix in enumeration order.
        If Not _rdProGroupLastOfferHost.ContainsKey(room) Then
            Dim prefix As String = room & "|"
            For Each key As String In _rdProGroupHostOffers.Keys
                If key.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                    _rdProGroupLastOfferHost(room) = _rdProGroupHostOffers(key).HostBare
                    Exit For
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Uses the chat room title when there is one, otherwise the localized "the group"; this name
    ''' appears in the options dialog and in outgoing offers.
    ''' </summary>
    Private Function GetRDProGroupName(ByVal xArg As ExtendsChatArgs) As String
        Try
            If xArg IsNot Nothing AndAlso xArg.IsChatRoom AndAlso Not String.IsNullOrEmpty(xArg.ChatRoomTitle) Then
                Return xArg.ChatRoomTitle
            End If
        Catch ex As Exception
        End Try
        Return Modcommon.ChangeLanguageForText("the group")
    End Function

    Public Sub ChangeRDProImage(ByVal xArg As ExtendsChatArgs, ByVal tag As String)
        Try
            If xArg Is Nothing Then Return
            ' The tag is stored on the arg before any UI work, so GetRDProIcon can rebuild the
            ' icon later even if this chat is not shown now.
            xArg.RDProTag = tag
            ' Before the window handle exists, BeginInvoke cannot be used, so the image is applied
            ' directly.
            If Me.IsHandleCreated AndAlso Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() ApplyRDProImage(xArg, tag)))
            Else
                ApplyRDProImage(xArg, tag)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("ChangeRDProImage", ex)
        End Try
    End Sub


    Private Sub ApplyRDProImage(ByVal xArg As ExtendsChatArgs, ByVal tag As String)
        Try
            If xArg Is Nothing OrElse _sendKey Is Nothing Then Return
            ' Only the chat currently shown (the bare id of _sendKey) has its toolbar icon
            ' changed.
            If xArg.Key <> _sendKey.Bare Then Return

            Dim chatArgTag As String = tag

            ' A remotedesktopTag of "G" overrides any other tag, and an empty tag takes "RE" from
            ' it. For example, tag "R" with remotedesktopTag "G" gives the stop image, and tag ""
            ' with "RE" gives the play image.
            If Not "G".Equals(chatArgTag) AndAlso "G".Equals(xArg.remotedesktopTag) Then
                chatArgTag = "G"
            ElseIf String.IsNullOrEmpty(chatArgTag) OrElse "".Equals(chatArgTag) Then
                If "RE".Equals(xArg.remotedesktopTag) Then
                    chatArgTag = "RE"
                End If
            End If
            Select Case chatArgTag
                Case "G"
                    picViewDesktopTest.Image = My.Resources.remote_desktop_stop
                Case "R"
                    picViewDesktopTest.Image = My.Resources.remote_desktop_o
                Case "RE"
                    picViewDesktopTest.Image = My.Resources.remote_desktop_play
                ' Any other or empty state shows the grey icon and restores the default tooltip.
                Case Else
                    picViewDesktopTest.Image = My.Resources.remote_desktop_grey
                    SetDefaultRDProToolTip()
            End Select
            picViewDesktopTest.Refresh()
            RefreshRDTooltip()
        Catch ex As Exception
            OM.Common.Func.LogData("ApplyRDProImage", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Uses the same tag merging as ApplyRDProImage, but reads the stored RDProTag. In the idle
    ''' state it returns the blue image when hovered, and it returns grey when there is no arg or on
    ''' any error.
    ''' </summary>
    Private Function GetRDProIcon(Optional ByVal mousehover As Boolean = False) As Image
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Return My.Resources.remote_desktop_grey
            Dim chatArgTag As String = xArg.RDProTag

            If Not "G".Equals(chatArgTag) AndAlso "G".Equals(xArg.remotedesktopTag) Then
                chatArgTag = "G"
            ElseIf String.IsNullOrEmpty(chatArgTag) OrElse "".Equals(chatArgTag) Then
                If "RE".Equals(xArg.remotedesktopTag) Then
                    chatArgTag = "RE"
                End If
            End If

            Select Case chatArgTag
                Case "G"
                    Return My.Resources.remote_desktop_stop
                Case "R"
                    Return My.Resources.remote_desktop_o
                Case "RE"
                    Return My.Resources.remote_desktop_play
                Case Else
                    If mousehover = True Then
                        Return My.Resources.remote_desktop_blue
                    Else
                        Return My.Resources.remote_desktop_grey
                    End If
            End Select

        Catch
        End Try
        Return My.Resources.remote_desktop_grey
    End Function


    Private Sub SetRDProIconState(ByVal chatKey As String, ByVal tag As String)
        Try
            Dim arg = GetRDProArg(chatKey)
            If arg Is Nothing Then Return
            ChangeRDProImage(arg, tag)
        Catch ex As Exception
            OM.Common.Func.LogData("SetRDProIconState", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Keeps the host and viewer states for one chat apart, so ending one direction does not reset
    ''' the icon while the other is still running. An empty tag removes that direction's entry.
    ''' </summary>
    Private Sub SetRDProDirTag(ByVal chatKey As String, ByVal role As RdProRole, ByVal tag As String)
        Try
            If role = RdProRole.Host Then
                If String.IsNullOrEmpty(tag) Then _rdProHostTag.Remove(chatKey) Else _rdProHostTag(chatKey) = tag
            Else
                If String.IsNullOrEmpty(tag) Then _rdProViewerTag.Remove(chatKey) Else _rdProViewerTag(chatKey) = tag
            End If
            Dim arg = GetRDProArg(chatKey)
            If arg IsNot Nothing Then ChangeRDProImage(arg, AggregateRDProTag(chatKey))
        Catch ex As Exception
            OM.Common.Func.LogData("SetRDProDirTag", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Merges the two directions by priority G, then R, then RE, then empty. For example, host "RE"
    ''' and viewer "G" give "G".
    ''' </summary>
    Private Function AggregateRDProTag(ByVal chatKey As String) As String
        Dim host As String = If(_rdProHostTag.ContainsKey(chatKey), _rdProHostTag(chatKey), "")
        Dim viewer As String = If(_rdProViewerTag.ContainsKey(chatKey), _rdProViewerTag(chatKey), "")
        If host.Equals("G") OrElse viewer.Equals("G") Then Return "G"
        If host.Equals("R") OrElse viewer.Equals("R") Then Return "R"
        If host.Equals("RE") OrElse viewer.Equals("RE") Then Return "RE"
        Return ""
    End Function


    Private Sub ClearRDProDirTags(ByVal chatKey As String)
        _rdProHostTag.Remove(chatKey)
        _rdProViewerTag.Remove(chatKey)
    End Sub


    Private Sub ResetRDProUiToDefault(ByVal xArg As ExtendsChatArgs, ByVal reason As String)
        Try
            If xArg Is Nothing Then Return
            ClearRDProDirTags(xArg.Key)
            HideRDProHostPopup(xArg.Key)
            ClearRDProInputNotice(xArg.Key)
            ' Remove runs first on each line, so both pending maps are always cleared; hadOffer is
            ' True if either held an entry.
            Dim hadOffer As Boolean = _rdProPendingViewOffers.Remove(xArg.Key)
            hadOffer = _rdProPendingGroupViewOffers.Remove(xArg.Key) OrElse hadOffer
            EndRDProCallingUi(xArg.Key)
            ' The voice notification is only switched off when a pending offer was actually
            ' removed.
            If hadOffer Then ToggleVoipNotification(xArg, False)
            ChangeRDProImage(xArg, "")
            If _sendKey IsNot Nothing AndAlso String.Equals(xArg.Key, _sendKey.Bare) Then
                Try
                    ' For the visible chat the icon is also set straight away, since
                    ' ChangeRDProImage may have deferred its work through BeginInvoke.
                    picViewDesktopTest.Image = GetRDProIcon(False)
                    picViewDesktopTest.Refresh()
                Catch
                End Try
                EnforceRDProIconVisibility(xArg)
            End If
            Func.LogData("RDPRO-REJOIN CLEAR room=" & xArg.Key & " (" & reason & ") -> icon reset to grey")
        Catch ex As Exception
            Func.LogData("ResetRDProUiToDefault", ex)
        End Try
    End Sub




    Private Sub OnRDProGroupShare(ByVal xArg As ExtendsChatArgs, ByVal allowControl As Boolean, Optional ByVal windowHandle As Long = 0)
        Try
            ' A second share for the same room is refused, whether it comes during an active
            ' session or while the start is still in progress (the host room is set below, before
            ' the background start).
            If RdProSessions.IsActive(xArg.Key) OrElse _rdProGroupHostRoom = xArg.Key Then
                Func.LogData("RDPro group: already sharing " & xArg.Key & " - ignoring a second share")
                Return
            End If
            ' The window handle is kept per room so a later TeamTalk fallback can share the same
            ' window; a value of 0 is passed through unchanged.
            _rdProGroupShareHwnd(xArg.Key) = windowHandle
            ' Clearing the fallback flag lets this new share send one TeamTalk fallback again.
            _rdProGroupTTFallbackSent.Remove(xArg.Key)
            HookRDProEvents()

            Dim onlineMembers = GetOnlineGroupMembers(xArg)
            If onlineMembers.Count = 0 Then
                ShowRDProDialog(Modcommon.ChangeLanguageForText("Nobody else here is online to view your screen."), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' The member map is replaced with this room's snapshot and keyed by bare id, and
            ' offers go only to these members.
            _rdProGroupMembers.Clear()
            For Each member As RdProGroupMember In onlineMembers
                _rdProGroupMembers(member.ToJid.Bare) = member
            Next
            _rdProGroupHostRoom = xArg.Key
            _rdProGroupHadViewer = False
            _rdProGroupHostControl = allowControl
            _rdProGroupHostName = GetRDProGroupName(xArg)
            _rdProGroupHostInfo = Nothing

            Dim roomKey = xArg.Key
            Dim roomName = _rdProGroupHostName
            Dim groupInfo As RdHostInfo = Nothing
            ' The session starts off the UI thread; the second delegate reads groupInfo, which the
            ' first delegate sets.
            RunRDProInBackground("host.start (group share)",
                Sub()
                    groupInfo = RdProSessions.StartGroupHost(roomKey, allowControl)
                End Sub,
                Sub()
                    ' If the host room changed while starting (for example, the share was
                    ' stopped), the result is discarded and no offers go out.
                    If _rdProGroupHostRoom <> roomKey Then Exit Sub
                    If groupInfo Is Nothing Then
                        ' When the start fails, the host room is cleared so the user can try
                        ' again.
                        _rdProGroupHostRoom = Nothing
                        Return
                    End If
                    _rdProGroupHostInfo = groupInfo
                    For Each kvp As KeyValuePair(Of String, RdProGroupMember) In _rdProGroupMembers
                        SendRDProGroupOffer(kvp.Value.ToJid, roomKey, roomName, groupInfo, allowControl)
                    Next
                End Sub,
                roomKey)

        Catch ex As Exception
            Func.LogData("OnRDProGroupShare", ex)
            ShowRDProError(ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Sends one member the connection details as attributes of a normal message. Here P="1", B is
    ''' the control flag, and g/gn hold the room key and name. Members are looked up only for the
    ''' log, which shows "?" for a non-member.
    ''' </summary>
    Private Sub SendRDProGroupOffer(ByVal toJid As Jid, ByVal roomKey As String, ByVal roomName As String, ByVal info As RdHostInfo, ByVal allowControl As Boolean)
        Try
            If toJid Is Nothing OrElse info Is Nothing Then Return
            Dim m As New protocol.client.Message()
            m.Type = protocol.client.MessageType.Normal
            m.To = toJid
            m.SetAttribute("mt", 2)
            m.SetAttribute("cmd", 154)
            m.SetAttribute("P", "1")
            m.SetAttribute("ip", info.Address)
            m.SetAttribute("port", info.Port.ToString())
            m.SetAttribute("pin", info.Pin)
            m.SetAttribute("fp", info.Fingerprint)
            m.SetAttribute("B", IIf(allowControl, "1", "0"))
            m.SetAttribute("cand", info.Candidates)
            m.SetAttribute("g", roomKey)
            m.SetAttribute("gn", roomName)
            ExClient.Client().Send(m)
            Dim member As RdProGroupMember = Nothing
            _rdProGroupMembers.TryGetValue(toJid.Bare, member)
            Func.LogData(String.Format("RDPRO-GROUP OFFER peer={0} ({1}) room={2} sent", If(member Is Nothing, "?", member.Name), toJid.ToString(), roomKey))
        Catch ex As Exception
            Func.LogData("SendRDProGroupOffer", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Runs on the viewer side when the direct path fails. It picks the offer of the viewed host,
    ''' else the requested host, else the room's current offer, and asks that host with F=1 to start
    ''' TeamTalk. It does nothing when the setting is off or no offer with a target is known.
    ''' </summary>
    Private Sub RequestRDProGroupTeamTalkFallback(ByVal roomKey As String, ByVal reason As String)
        Try
            If Not RdProSettings.FallbackToTeamTalk Then Return

            Dim hostBare As String = DictValue(_rdProGroupViewHost, roomKey)
            If String.IsNullOrEmpty(hostBare) Then hostBare = DictValue(_rdProGroupRequestHost, roomKey)
            Dim offer = GetRDProGroupOffer(roomKey, hostBare)
            If offer Is Nothing Then offer = GetRDProGroupCurrentOffer(roomKey)

            If offer Is Nothing OrElse offer.HostTarget Is Nothing Then
                Func.LogData("RDPRO-GROUP FALLBACK REQUEST skipped room=" & roomKey & " (no host offer known)")
                Return
            End If

            ' The acceptance time is recorded in UTC for this room before the request is sent.
            _rdProViewerAccepted(roomKey) = DateTime.UtcNow

            SendRDProGroupSimple(offer.HostTarget, roomKey, "F", "1")

            Func.LogData("RDPRO-GROUP FALLBACK REQUEST room=" & roomKey & " host=" & offer.HostName & " (RDPro direct path failed: " & reason & ") -> asked host for TeamTalk RD")
        Catch ex As Exception
            Func.LogData("RequestRDProGroupTeamTalkFallback", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Runs on the host side when a member asks for fallback. Only one TeamTalk share is started
    ''' per room, while RDPro keeps serving the other viewers.
    ''' </summary>
    Private Sub StartRDProGroupViewerFallback(ByVal xArg As ExtendsChatArgs, ByVal roomKey As String, ByVal sendername As String)
        Try
            If xArg Is Nothing Then Return
            If Not RdProSettings.FallbackToTeamTalk Then
                Func.LogData("RDPRO-GROUP FALLBACK ignored for " & sendername & " - TeamTalk fallback is off")
                Return
            End If

            ' The request is treated as already handled if a fallback was sent for this room, if
            ' the global remote desktop is running for this room, or if the chat already has a
            ' remotedesktopTag.
            Dim alreadyRunningOrRequested = _rdProGroupTTFallbackSent.Contains(roomKey) _
                OrElse (Modcommon.REMOTEDESK AndAlso String.Equals(Modcommon.REMOTEDESK_KEY, roomKey)) _
                OrElse Not String.IsNullOrEmpty(xArg.remotedesktopTag)
            If alreadyRunningOrRequested Then
                Func.LogData("RDPRO-GROUP FALLBACK member=" & sendername & " room=" & roomKey & " - TeamTalk share already requested/running for this room")
                Return
            End If

            ' The room is marked before the share starts, so later requests from other members are
            ' ignored until the next OnRDProGroupShare clears the mark.
            _rdProGroupTTFallbackSent.Add(roomKey)
            Dim hostWindowHandle As Long = 0
            _rdProGroupShareHwnd.TryGetValue(roomKey, hostWindowHandle)
            Func.LogData("RDPRO-GROUP FALLBACK member=" & sendername & " room=" & roomKey & " -> TeamTalk group share for viewers RDPro cannot reach (RDPro continues for the others)")
            ' The stored handle is passed as an IntPtr, along with whether it is 0.
            SendTeamTalkDesktopShareDirect(xArg, New IntPtr(hostWindowHandle), hostWindowHandle = 0)
        Catch ex As Exception
            Func.LogData("StartRDProGroupViewerFallback", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Sends a control message that has one attribute plus the room key; it is used for R=1
    ''' (re-request offer) and F=1 (fallback).
    ''' </summary>
    Private Sub SendRDProGroupSimple(ByVal toJid As Jid, ByVal roomKey As String, ByVal attr As String, ByVal value As String)
        Try
            If toJid Is Nothing Then Return
            Dim m As New protocol.client.Message()
            m.Type = protocol.client.MessageType.Normal
            m.To = toJid
            m.SetAttribute("mt", 2)
            m.SetAttribute("cmd", 154)
            m.SetAttribute(attr, value)
            m.SetAttribute("g", roomKey)
            ExClient.Client().Send(m)
        Catch ex As Exception
            Func.LogData("SendRDProGroupSimple", ex)
        End Try
    End Sub


    Private Sub OnRDProGroupJoin(ByVal xArg As ExtendsChatArgs, ByVal allowControl As Boolean)
        Try
            HookRDProEvents()

            Dim hostBare As String = DictValue(_rdProGroupRejoinHost, xArg.Key)
            Dim offer = GetRDProGroupOffer(xArg.Key, hostBare)
            ' The room's current offer is used only when no rejoin host was recorded; a recorded
            ' host whose offer is gone fails here instead of switching to another host.
            If offer Is Nothing AndAlso String.IsNullOrEmpty(hostBare) Then offer = GetRDProGroupCurrentOffer(xArg.Key)
            If offer Is Nothing Then
                _rdProGroupRejoinHost.Remove(xArg.Key)
                ' With no offer left, the rejoin entry is dropped and the room's icon and pending
                ' state are reset.
                ResetRDProUiToDefault(xArg, "rejoin target no longer sharing")
                Func.LogData("RDPRO-REJOIN FAIL room=" & xArg.Key & " host=" & hostBare & " (no cached offer; share ended)")
                ShowRDProStatus(Modcommon.ChangeLanguageForText("Nobody here is sharing their screen right now."))
                Return
            End If

            ' Only one viewer may be open at a time, across all rooms.
            If RdProSessions.IsViewing(xArg.Key) OrElse RdProSessions.HasActiveViewer() Then
                Func.LogData("RDPRO-REJOIN SKIP room=" & xArg.Key & " host=" & offer.HostBare & " (a viewer is already open)")
                Return
            End If

            ' The request is marked pending before it is sent, and the requested host is recorded
            ' so fallback and current-offer lookups can find it.
            RdProSessions.MarkViewRequestPending(xArg.Key)
            _rdProGroupRequestHost(xArg.Key) = offer.HostBare
            SendRDProGroupSimple(offer.HostTarget, xArg.Key, "R", "1")
            ' The icon shows the requesting state ("R") until the host answers.
            ChangeRDProImage(xArg, "R")
            Func.LogData("RDPRO-REJOIN SEND room=" & xArg.Key & " host=" & offer.HostName & " (" & offer.HostBare & ") session=" & RdProGroupSessionKey(xArg.Key, offer.HostBare) & " dir=" & offer.HostName & "->me -> re-requested offer (R=1)")
            ShowRDProStatus(String.Format("{0} {1}", Modcommon.ChangeLanguageForText("Joining"), offer.HostName))

        Catch ex As Exception
            Func.LogData("OnRDProGroupJoin", ex)
            ShowRDProError(ex.Message)
        End Try
    End Sub

End Class
