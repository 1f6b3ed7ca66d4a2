' Handles incoming voice, video and remote desktop call requests for the chat window, and the
' user's answer to them. A request enters through ShowVideoVoiceRequest, which rings, shows
' notifications and marks the conversation's tags with "R". The answer comes through
' AcceptVideoVoiceRequest or CancelVideoVoiceRequest, which send a signalling message back and, on
' accept, open a RemoteDesktop connection or a P2P path. ReJoinChannel reconnects to a stored
' channel without signalling. State is shared through globals such as CALLREQUEST,
' CALLREQUEST_KEY, VOICECALL, VIDEOCALL, VOICECALL_KEY and REMOTEDESK, and through
' per-conversation fields on ExtendsChatArgs; the Change*Image methods repaint toolbar icons only
' when that conversation's key equals _sendKey.Bare.
Imports System.Runtime.InteropServices
Imports OM.Packet.XMPP.client
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Common
Imports OM.Client
Imports OM.Packet
Imports OM.User
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Presents an incoming call request of type "voice", "video" or "remotedesktop". Remote
    ''' desktop requests may be dropped as duplicates or taken by the RDPro fallback before anything
    ''' rings. Otherwise it plays the ring, records CALLREQUEST/CALLREQUEST_KEY, shows notifications
    ''' and stores the sender's channel and name on the conversation. Every exception is logged and
    ''' swallowed, so a failed step leaves the state set so far in place.
    ''' </summary>
    Public Sub ShowVideoVoiceRequest(xArg As ExtendsChatArgs, callType As String, chan As String,
                                     msg As Protocol.client.Message, Optional sendername As String = "")
        Try

            If xArg IsNot Nothing Then
                OM.Common.Func.LogData("RDPro: RD request received (" & callType & ") for " & xArg.Key)
            End If

            ' In a one-to-one chat an open viewer always makes the request a duplicate. In a group
            ' chat or chat room it is a duplicate only when the sender matches the recorded group
            ' offer's host, case-insensitively. Example: host "Ann" and sender "ann" means the
            ' request is ignored; sender "Bob" goes on to ring.
            If xArg IsNot Nothing AndAlso callType.ToLower().Equals("remotedesktop") Then
                Dim activeViewer = BELREDOR.RDPro.RdProSessions.IsViewing(xArg.Key)
                If activeViewer Then
                    Dim isAuthorativeDup As Boolean = True
                    If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                        Dim groupOffer As RdProGroupOffer = GetRDProGroupOffer(xArg.Key, DictValue(_rdProGroupViewHost, xArg.Key))
                        isAuthorativeDup = groupOffer IsNot Nothing AndAlso
                            String.Equals(groupOffer.HostName, sendername, StringComparison.OrdinalIgnoreCase)
                    End If
                    If isAuthorativeDup Then
                        OM.Common.Func.LogData("RDPRO-VIEWER REJECT duplicate TeamTalk RD request from " & sendername &
                                      " for " & xArg.Key & " - an RDPro viewer of the same share is already open")
                        Exit Sub
                    End If
                End If
            End If

            ' When the RDPro fallback accepts the request itself, no ring, panel or notification
            ' is shown.
            If TryAutoAcceptRDProFallback(xArg, callType, chan, sendername) Then
                Exit Sub
            End If

            Dim voicecall As Boolean = callType.Equals("voice")
            Dim remotedesk As Boolean = callType.Equals("remotedesktop")
            ' The codec settings are kept in a global, so they replace any earlier value and apply
            ' to later calls as well.
            If msg.HasAttribute("codecsettings") Then
                OM.Common.Modcommon.VOICE_CODEC_SETTINGS = msg.GetAttribute("codecsettings")
            End If

            ' True when the incoming conversation is the one currently bound to _sendKey; it is
            ' handed to ShowVoipNotification.
            Dim sendkey = _sendKey.ToString().Equals(xArg.SendKey.ToString())
            reqPanel.Dock = DockStyle.Right
            Playring()
            reqPanel.Controls.Clear()
            xArg.reqPanel = True

            FlashBeginChat(Handle)
            ' HideRequestcall checks both of these globals, and StartRingingForVoiceCall rings
            ' only while CALLREQUEST is set.
            CALLREQUEST = True
            CALLREQUEST_KEY = xArg.Key
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                ShowMessageNotification(sendername, xArg.Key, Me, Nothing,
                    True, sendername, chan, Not voicecall, "", remotedesk)
            Else
                ' For a one-to-one chat the sendername argument is replaced by the contact name
                ' looked up from the conversation key.
                sendername = UserCollection.GetUser(UserID(xArg.Key)).Name
                ShowMessageNotification(sendername, xArg.Key, Me, Nothing,
                    True, sendername, chan, Not voicecall, "", remotedesk)
            End If
            ' These comparisons are case-sensitive. Any callType other than exactly "voice" or
            ' "remotedesktop" takes the video branch.
            If voicecall Then
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    ToolTip1.SetToolTip(picVoiceChat, sendername)
                    xArg.Vchannel = chan
                    xArg.Vsender = sendername
                End If
                ' The icon is repainted only for the conversation now on screen; for any other
                ' conversation only the "R" tag is stored.
                If _sendKey.Equals(xArg.SendKey) Then
                    ChangeVoicechatImage(xArg, "R")
                Else
                    xArg.VoiceChatTag = "R"
                End If

            ElseIf remotedesk Then
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    ToolTip1.SetToolTip(picViewDesktop, sendername)
                    xArg.Dchannel = chan
                    xArg.Dsender = sendername
                    ' While a voice or video call runs on this conversation, its Vchannel/Vsender
                    ' are kept, so the desktop share's channel does not overwrite the running
                    ' call's channel.
                    If Not IsVoiceOrVideoCallActive(xArg) Then
                        xArg.Vchannel = chan
                        xArg.Vsender = sendername
                    End If
                End If
            Else
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    ToolTip1.SetToolTip(picVideoChat, sendername)
                    xArg.Vchannel = chan
                    xArg.Vsender = sendername
                End If
                ' Both branches store "R", but only the conversation on screen also has its video
                ' buttons toggled.
                If _sendKey.Equals(xArg.SendKey) Then
                    xArg.VideoChatTag = "R"
                    Togglevideobuttons(xArg, xArg.VideoChatTag, "E", False)
                Else
                    xArg.VideoChatTag = "R"
                End If
            End If
            ShowVoipNotification(xArg.Key, sendername, chan, voicecall, sendkey, remotedesk)


            ' The message body is replaced before the emoji conversion below, so the tab shows the
            ' translated "Calling..." text instead of the raw request.
            msg.Body = ChangeLanguageForText("Calling...")
            xArg.LastMessage = ChangeLanguageForText("Calling...")

            ' The recent-tab grid is updated only when some other chat is active. When
            ' ACTIVECHAT_KEY is Nothing there is no update.
            If ACTIVECHAT_KEY IsNot Nothing Then
                If Not ACTIVECHAT_KEY.Equals(xArg.Key) Then
                    frmUsers.ChangeRecentTabUserGrid(xArg.Key, IsActiveWindowAndChat(), xArg.LastMessage, xArg.IsGroupChat, xArg.IsChatRoom, False, False, sendername,
                                                     False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
                End If
            End If


            ' A failure in emoji conversion is dropped here so it does not reach the outer
            ' handler's log.
            Try
                ChangeEmojiMsgToCodeIntab(xArg, msg, False)
            Catch ex As Exception

            End Try
        Catch ex As Exception
            OM.Common.Func.LogData("ShowVideoVoiceRequest", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows or hides the microphone-mute icon. When showing, picMore and pnlMoreIcons are removed
    ''' and added again after picMicMute, so the mute icon comes before them in the container's
    ''' control order.
    ''' </summary>
    Public Sub AddMuteMicIcon(xarg As ExtendsChatArgs, show As Boolean)
        Try
            If show Then
                pnlChatToolContainer.Controls.Remove(picMore)
                pnlChatToolContainer.Controls.Remove(pnlMoreIcons)
                pnlChatToolContainer.Controls.Add(picMicMute)
                pnlChatToolContainer.Controls.Add(picMore)
                pnlChatToolContainer.Controls.Add(pnlMoreIcons)

                DisplayChatToolMoreIcons(xarg)
            Else
                pnlChatToolContainer.Controls.Remove(picMicMute)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("AddMuteMIcIcon", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reconnects this side to a call channel already stored on the conversation (Vchannel/Vsender
    ''' or Dchannel/Dsender) without sending any accept message. For a voice or video rejoin, an
    ''' existing voice or video session is closed first through ClosePreviousRD.
    ''' </summary>
    Public Sub ReJoinChannel(xArg As ExtendsChatArgs, callType As String)
        Try
            If Not callType.ToLower.Equals("desktop") Then
                If VOICECALL OrElse VIDEOCALL Then
                    ClosePreviousRD()
                End If
            End If
            If callType.ToLower.Equals("voice") Then
                VOICECALL = True
                VOICECALL_KEY = xArg.Key
                ChangeVoicechatImage(xArg, "G")
                xArg.RDVC = New OM.RD.RemoteDesktop
                AddMuteMicIcon(xArg, True)
                Dim groupCall As Boolean = False
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    groupCall = True
                End If
                ' OrElse short-circuits here. A one-to-one voice call always goes to the server,
                ' and a group call goes there only when StartP2PRoomVoice returns False.
                If Not groupCall OrElse Not StartP2PRoomVoice(xArg) Then
                    xArg.RDVC.ConnectToServer(Is_SSL_VOIP_SERVER, DirectCast(ExClient.Client(), XMPPConnection).ServerIP, False, ExClient.Client().Displayname, xArg.Vsender, xArg.Vchannel, False, False, True, Nothing,
                                              groupCall, Nothing, False, Is_Above_1_9_22_Server())
                End If
                ADDRDVChandler(xArg)
                xArg.RDVC.ActivatePopup(xArg.MuteChatTag, False, True, REMOTEDESK, "")
            ElseIf callType.Equals("desktop") Then
                xArg.RD = New OM.RD.RemoteDesktop
                ADDRDhandler(xArg)
                Dim groupCall As Boolean = False
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    groupCall = True
                End If
                ' The desktop branch sets no global call flags; it only connects and turns the
                ' remote desktop icon to "G".
                xArg.RD.ConnectToServer(Is_SSL_VOIP_SERVER, DirectCast(ExClient.Client(), XMPPConnection).ServerIP, False, ExClient.Client().Displayname, xArg.Dsender, xArg.Dchannel, True, False, False, Nothing,
                                        groupCall, Nothing, False, Is_Above_1_9_22_Server())
                ChangeRemoteDesktopImage(xArg, "G")

            Else
                VIDEOCALL = True
                ' Video calls also record their conversation in VOICECALL_KEY, which
                ' IsVoiceOrVideoCallActive reads for both kinds of call.
                VOICECALL_KEY = xArg.Key
                ChangeVideochatImage(xArg, "G")
                ' When a P2P video room starts, RDV stays Nothing and no server connection is
                ' made.
                If StartP2PVideoRoom(xArg) Then
                    xArg.RDV = Nothing
                Else
                    xArg.RDV = New OM.RD.RemoteDesktop
                    AddMuteMicIcon(xArg, True)
                    Dim tab = ICHAT_TABS.GetGroupChatForm(xArg.Key)
                    ADDRDVhandler(xArg)
                    ' The member count of the group tab is passed to the server connection. This
                    ' branch passes the group flag as True even for a one-to-one rejoin.
                    Dim groupCount As Int16 = ICHAT_TABS.GetGroupUserCount(tab, xArg)
                    xArg.RDV.ConnectToServer(Is_SSL_VOIP_SERVER, DirectCast(ExClient.Client(), XMPPConnection).ServerIP, False, ExClient.Client().Displayname, xArg.Vsender, xArg.Vchannel, False, True, False, Nothing,
                                             True, groupCount, False, Is_Above_1_9_22_Server())
                End If
            End If

        Catch ex As Exception
            OM.Common.Func.LogData("RejoinChannel", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ends a pending request only when it belongs to this conversation: it stops the ring, hides
    ''' the panel and notification, and refreshes the recent-tab row. If CALLREQUEST_KEY is Nothing,
    ''' the Equals call throws and the exception is logged.
    ''' </summary>
    Public Sub HideRequestcall(xArg As ExtendsChatArgs)
        Try
            If CALLREQUEST_KEY.Equals(xArg.Key) AndAlso CALLREQUEST = True Then
                StopRinging()
                CALLREQUEST = False
                xArg.reqPanel = False
                reqPanel.Visible = False
                ToggleVoipNotification(xArg, False)
                frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, xArg.LastMessage, xArg.IsGroupChat, xArg.IsChatRoom, False, True, xArg.Vsender,
                                                 False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("RejoinChannel", ex)
        End Try
    End Sub
    Public Sub CloseSystemTrayCallalert()
        Try
            ' Only the first notification flagged _callrequest is closed. Each value in
            ' ChatBottomForms is cast to Notification, so any other type throws and is logged.
            For Each Key As Object In ChatBottomForms.Keys
                Dim xNotofication As Notification = DirectCast(ChatBottomForms(Key), Notification)
                If xNotofication._callrequest Then
                    xNotofication.Close()
                    Exit For
                End If
            Next
        Catch ex As Exception
            OM.Common.Func.LogData("CloseSystemTrayCallalert", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the voice tag on the conversation and updates the RDPro popup for any conversation;
    ''' the toolbar is repainted only for the one on screen. "G" shows the stop image and the mute
    ''' icon and clears the calling text, "RE" shows the play image, "R" and "V" show the pending
    ''' image, and an empty or unknown tag resets to the idle image.
    ''' </summary>
    Public Sub ChangeVoicechatImage(xArg As ExtendsChatArgs, Optional voicechattag As String = "", Optional checkusersinchannel As Boolean = False, Optional vsender As Boolean = False)
        Try
            xArg.VoiceChatTag = voicechattag
            RefreshRDProPopupVoice(xArg.Key, voicechattag)

            If xArg.Key <> _sendKey.Bare Then
                Exit Sub
            End If

            If xArg.RD IsNot Nothing Then
                xArg.RD.ChangeVoicechatPopup(xArg.MuteChatTag, voicechattag)
            End If

            Select Case voicechattag
                Case "G"
                    picVoiceChat.Image = My.Resources.voice_chat_stop
                    AddMuteMicIcon(xArg, True)
                    ClearCallingMessage(xArg)
                Case "RE"
                    picVoiceChat.Image = My.Resources.voicechat_play
                    ClearCallingMessage(xArg)
                Case "R"
                    picVoiceChat.Image = My.Resources.voice_chat_o
                    ' vsender True marks this side as the caller, so the translated "Calling..."
                    ' text is stored before it is shown as the chat status.
                    If vsender = True Then
                        xArg.CallingMessage = ChangeLanguageForText("Calling...")
                    End If

                    If Not String.IsNullOrEmpty(xArg.CallingMessage) Then
                        SetChatStatus(xArg.CallingMessage)
                    End If
                Case "V"
                    picVoiceChat.Image = My.Resources.voice_chat_o
                Case Else
                    picVoiceChat.Image = My.Resources.voice_chat
            End Select
            picVoiceChat.Refresh()

            RefreshVoiceTooltip()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Remote desktop counterpart of ChangeVoicechatImage. It returns before storing the tag when
    ''' xArg or _sendKey is Nothing. For "R", the icon changes only when vsender is True; otherwise
    ''' only a stored calling message is shown. The RDPro image is applied last, after the remote
    ''' desktop image.
    ''' </summary>
    Public Sub ChangeRemoteDesktopImage(xArg As ExtendsChatArgs, remotedesktoptag As String, Optional checkusersinchannel As Boolean = False, Optional vsender As Boolean = False)
        Try
            If xArg Is Nothing Then
                Exit Sub
            End If

            If _sendKey Is Nothing Then
                Exit Sub
            End If

            xArg.remotedesktopTag = remotedesktoptag

            If xArg.Key <> _sendKey.Bare Then
                Exit Sub
            End If

            Select Case remotedesktoptag
                Case "G"
                    picViewDesktop.Image = My.Resources.remote_desktop_stop
                    ' The picture-in-picture popup opens only when this conversation is the active
                    ' remote desktop, its RD session is flagged RemoteDesktop and Senderr, and the
                    ' tag is "G".
                    If REMOTEDESK AndAlso xArg.Key.Equals(REMOTEDESK_KEY) AndAlso xArg.RD IsNot Nothing AndAlso xArg.RD.RemoteDesktop = True AndAlso xArg.RD.Senderr AndAlso xArg.remotedesktopTag.Equals("G") Then
                        RDPopupInPopupView(xArg)
                    End If
                Case "RE"
                    picViewDesktop.Image = My.Resources.remote_desktop_play
                Case "R"
                    If vsender = True Then
                        picViewDesktop.Image = My.Resources.remote_desktop_o
                        xArg.CallingMessage = ChangeLanguageForText("Calling...")
                    End If
                    If Not String.IsNullOrEmpty(xArg.CallingMessage) Then
                        SetChatStatus(xArg.CallingMessage)
                    End If
                Case Else
                    picViewDesktop.Image = My.Resources.remote_desktop_grey
            End Select
            picViewDesktop.Refresh()
            RefreshRDTooltip()
            ApplyRDProImage(xArg, xArg.RDProTag)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Video counterpart of the voice method. The RDPro popup is refreshed with the conversation's
    ''' voice tag, not the new video tag. "G" also opens the picture-in-picture popup and queues an
    ''' RDPro popup clear; "E" shows the pending image without status text.
    ''' </summary>
    Public Sub ChangeVideochatImage(xArg As ExtendsChatArgs, videochattag As String, Optional checkusersinchannel As Boolean = False, Optional vsender As Boolean = False)
        Try
            xArg.VideoChatTag = videochattag
            RefreshRDProPopupVoice(xArg.Key, xArg.VoiceChatTag)

            If xArg.Key <> _sendKey.Bare Then
                Exit Sub
            End If

            Select Case videochattag
                Case "G"
                    picVideoChat.Image = My.Resources.video_stop
                    RDPopupInPopupView(xArg)
                    ClearCallingMessage(xArg)
                    QueueRDProPopupClear()
                Case "RE"
                    picVideoChat.Image = My.Resources.video_play
                    ClearCallingMessage(xArg)
                Case "R"
                    picVideoChat.Image = My.Resources.video_o
                    If vsender = True Then
                        xArg.CallingMessage = ChangeLanguageForText("Calling...")
                    End If
                    If Not String.IsNullOrEmpty(xArg.CallingMessage) Then
                        SetChatStatus(xArg.CallingMessage)
                    End If
                Case "E"
                    picVideoChat.Image = My.Resources.video_o
                Case Else
                    picVideoChat.Image = My.Resources.video_grey
            End Select
            picVideoChat.Refresh()

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True only when a voice or video flag is set and VOICECALL_KEY equals this conversation's
    ''' key. Example: VOICECALL True, VOICECALL_KEY "a@x" and key "b@x" gives False. Any exception
    ''' gives False.
    ''' </summary>
    Private Function IsVoiceOrVideoCallActive(xArg As ExtendsChatArgs) As Boolean
        Try
            If xArg Is Nothing Then Return False
            If Not (VOICECALL OrElse VIDEOCALL) Then Return False
            If String.IsNullOrEmpty(VOICECALL_KEY) Then Return False
            Return VOICECALL_KEY.Equals(xArg.Key)
        Catch ex As Exception
            OM.Common.Func.LogData("IsVoiceOrVideoCallActive", ex)
            Return False
        End Try
    End Function
    Public Sub AcceptVideoVoiceRequest(xArg As ExtendsChatArgs, callType As String, chan As String, Optional sendername As String = "")
        Try
            ' A remote desktop request that matches a pending RDPro view offer is handed to
            ' OnRDProShareAccept, and none of the steps below run.
            If callType.ToLower().Equals("remotedesktop") AndAlso xArg IsNot Nothing Then
                If _rdProPendingViewOffers.ContainsKey(xArg.Key) OrElse
                   _rdProPendingGroupViewOffers.ContainsKey(xArg.Key) Then
                    StopRinging()
                    ToggleVoipNotification(xArg, False)
                    OnRDProShareAccept(xArg, "remotedesktop", chan, sendername)
                    Exit Sub
                End If
            End If

            Try
                Dim remotedesk As Boolean = callType.ToLower().Equals("remotedesktop")
                ' Accepting a remote desktop share during a call on the same conversation leaves
                ' Vchannel/Vsender to that call.
                Dim isVideoVoiceCall As Boolean = remotedesk AndAlso IsVoiceOrVideoCallActive(xArg)
                StopVoiceRequestTimer()
                StopRinging()
                reqPanel.Controls.Clear()
                reqPanel.Visible = False
                xArg.reqPanel = False

                ToggleVoipNotification(xArg, False)

                Dim oChannel = chan
                Dim osendername = sendername
                If Not isVideoVoiceCall Then
                    xArg.Vchannel = chan
                    xArg.Vsender = sendername
                End If
                CloseSystemTrayCallalert()
                ' In a one-to-one chat, osendername becomes the name of the SendKey user. That
                ' name labels the grid row and becomes Vsender and Dsender.
                If xArg.IsGroupChat = False AndAlso xArg.IsChatRoom = False Then
                    sendername = xArg.ToUser.Name
                    osendername = UserCollection.GetUser(UserID(xArg.SendKey)).Name
                    If Not isVideoVoiceCall Then xArg.Vsender = osendername
                End If
                If remotedesk Then
                    xArg.Dchannel = oChannel
                    xArg.Dsender = osendername
                End If
                frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, xArg.LastMessage, xArg.IsGroupChat, xArg.IsChatRoom, False, True, osendername,
                                                 False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)

                CALLREQUEST = False

                ' Only a voice or video accept closes running sessions, so a remote desktop can be
                ' accepted alongside an open call.
                If Not remotedesk Then
                    If VOICECALL OrElse VIDEOCALL OrElse REMOTEDESK Then
                        ClosePreviousRD()
                    End If
                End If
                ' A group reply goes to the sender found by name and carries gkey (plus chatroom
                ' for rooms); a one-to-one reply goes to SendKey with mt=2. A=1 and K=the channel
                ' are common to both, and each branch below adds cmd 56 for voice, 54 for remote
                ' desktop or 55 for video.
                Dim msg As New Message
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    msg.Type = 4
                    msg.To = UserCollection.GetUserByName(osendername).JKey
                    msg.SetAttribute("gkey", xArg.SendKey.Bare)
                    If xArg.IsChatRoom Then msg.SetAttribute("chatroom", "1")
                Else
                    msg.Type = 4
                    msg.To = xArg.SendKey
                    msg.SetAttribute("mt", 2)
                End If
                msg.SetAttribute("A", "1")
                msg.SetAttribute("K", chan)
                Dim autoAcceptedP2P As Boolean = False
                If callType.ToLower.Equals("voice") Then
                    VOICECALL = True
                    VOICECALL_KEY = xArg.Key
                    ChangeVoicechatImage(xArg, "G")
                    msg.SetAttribute("cmd", 56)
                    xArg.RDVC = New OM.RD.RemoteDesktop
                    If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                        AddMuteMicIcon(xArg, True)
                        If Not StartP2PRoomVoice(xArg) Then
                            xArg.RDVC.ConnectToServer(Is_SSL_VOIP_SERVER, DirectCast(ExClient.Client(), XMPPConnection).ServerIP, False, ExClient.Client().Displayname, xArg.Vsender, xArg.Vchannel, False,
                                                      False, True, Nothing, True, Nothing, False, Is_Above_1_9_22_Server())
                        ElseIf GetRtcGroupOffer(xArg.Key, xArg.Vchannel) IsNot Nothing Then
                            autoAcceptedP2P = True
                        End If
                    Else
                        AddMuteMicIcon(xArg, True)
                        ' StartP2PVoiceAsCallee receives the prepared reply. When it returns True,
                        ' this method does not send that reply.
                        If StartP2PVoiceAsCallee(xArg, msg) Then
                            autoAcceptedP2P = True
                        Else
                            xArg.RDVC.ConnectToServer(Is_SSL_VOIP_SERVER, DirectCast(ExClient.Client(), XMPPConnection).ServerIP, False, ExClient.Client().Displayname, xArg.ToUser.Name, xArg.Vchannel, False,
                                                      False, True, Nothing, False, Nothing, False, Is_Above_1_9_22_Server())
                        End If
                    End If

                    ADDRDVChandler(xArg)
                    RDPopupInPopupView(xArg)
                    If VIDEOCALL = True Then
                        ChangeVideochatImage(xArg, "G")
                    End If
                ElseIf remotedesk Then
                    REMOTEDESK = True
                    msg.SetAttribute("cmd", 54)
                    ' The first share on a conversation uses RD; if RD already exists, a second
                    ' session RDB is opened with its own handler and the thirteenth argument set
                    ' True.
                    If xArg.RD Is Nothing Then
                        xArg.RD = New OM.RD.RemoteDesktop
                        ADDRDhandler(xArg)
                        REMOTEDESKRECEIVE_KEY = xArg.Key
                        If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                            xArg.RD.ConnectToServer(Is_SSL_VOIP_SERVER, DirectCast(ExClient.Client(), XMPPConnection).ServerIP, False, ExClient.Client().Displayname, osendername, msg.GetAttribute("K"),
                                                    True, False, False, Nothing, True, Nothing, False, Is_Above_1_9_22_Server())
                        Else
                            xArg.RD.ConnectToServer(Is_SSL_VOIP_SERVER, DirectCast(ExClient.Client(), XMPPConnection).ServerIP, False, ExClient.Client().Displayname, UserCollection.GetUser(UserID(xArg.Key)).Name,
                                                    msg.GetAttribute("K"), True, False, False, Nothing, False, Nothing, False, Is_Above_1_9_22_Server())
                        End If
                    Else
                        xArg.RDB = New OM.RD.RemoteDesktop
                        ADDRDBhandler(xArg)
                        xArg.RDB.ConnectToServer(Is_SSL_VOIP_SERVER, DirectCast(ExClient.Client(), XMPPConnection).ServerIP, False, ExClient.Client().Displayname, UserCollection.GetUser(UserID(xArg.Key)).Name,
                                                 msg.GetAttribute("K"), True, False, False, Nothing, False, Nothing, True, Is_Above_1_9_22_Server())
                    End If
                Else
                    VIDEOCALL = True
                    VOICECALL_KEY = xArg.Key
                    ' VIDEOCALL was set just above, so this test is always True.
                    If VIDEOCALL = True Then
                        ChangeVideochatImage(xArg, "G")
                    End If
                    RDPopupInPopupView(xArg)
                    msg.SetAttribute("cmd", 55)
                    ' RDV is created first and reset to Nothing if the group P2P room starts
                    ' instead.
                    xArg.RDV = New OM.RD.RemoteDesktop
                    If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                        If StartP2PVideoRoom(xArg) Then
                            xArg.RDV = Nothing
                        Else
                            AddMuteMicIcon(xArg, True)
                            Dim tab = ICHAT_TABS.GetGroupChatForm(xArg.Key)
                            ADDRDVhandler(xArg)
                            Dim groupCount As Int16 = ICHAT_TABS.GetGroupUserCount(tab, xArg)
                            xArg.RDV.ConnectToServer(Is_SSL_VOIP_SERVER, DirectCast(ExClient.Client(), XMPPConnection).ServerIP, False, ExClient.Client().Displayname, xArg.Vsender, xArg.Vchannel, False,
                                                     True, False, Nothing, True, groupCount, False, Is_Above_1_9_22_Server())
                        End If
                    Else
                        If StartP2PVideoAsCallee(xArg, msg) Then
                            autoAcceptedP2P = True
                        Else
                            AddMuteMicIcon(xArg, True)
                            ADDRDVhandler(xArg)
                            xArg.RDV.ConnectToServer(Is_SSL_VOIP_SERVER, DirectCast(ExClient.Client(), XMPPConnection).ServerIP, False, ExClient.Client().Displayname, xArg.ToUser.Name,
                                                     xArg.Vchannel, False, True, False, Nothing, False, Nothing, False, Is_Above_1_9_22_Server())
                        End If
                    End If
                End If

                ' After the branches, the reply is sent unless a P2P path has claimed it. The
                ' other-device cancel then runs in every case that reaches this point without an
                ' exception.
                If Not autoAcceptedP2P Then
                    ExClient.Client().Send(msg)
                End If
                CancelVideoVoiceRequestofOtherDevices(xArg, callType)
            Catch ex As Exception
                OM.Common.Func.LogData(ex)
            End Try
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends A=0 with the same cmd mapping (56 voice, 54 remote desktop, 55 anything else) to the
    ''' user's own JID (MyJid) rather than to the caller. The sendername parameter is not used.
    ''' Returns without sending when xArg is Nothing.
    ''' </summary>
    Public Sub CancelVideoVoiceRequestofOtherDevices(xArg As ExtendsChatArgs, callType As String, Optional sendername As String = "")
        Try
            If xArg Is Nothing Then
                Exit Sub
            End If
            Dim msg As New Message
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                msg.Type = 4
                msg.To = ExClient.Client().MyJid
                msg.SetAttribute("gkey", xArg.SendKey.Bare)
                If xArg.IsChatRoom Then msg.SetAttribute("chatroom", "1")
            Else
                msg.Type = 4
                msg.To = ExClient.Client().MyJid
            End If
            msg.SetAttribute("A", "0")
            If callType.Equals("voice") Then
                msg.SetAttribute("cmd", 56)
            ElseIf callType.Equals("remotedesktop") Then
                msg.SetAttribute("cmd", 54)
            Else
                msg.SetAttribute("cmd", 55)
            End If
            ExClient.Client().Send(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#Region "Call glue"

    ''' <summary>A call request still unanswered rings.</summary>
    Private Sub StartRingingForVoiceCall()
        ' Called without a pending request, this does nothing.
        If CALLREQUEST Then Playring()
    End Sub

    ''' <summary>
    ''' The user declines the other side's call request (type "voice", "video" or "remotedesktop"): the caller is told
    ''' (A=0, through the call signalling the offer came by, as the accept would go) and this screen stops ringing.
    ''' </summary>
    Public Sub CancelVideoVoiceRequest(xArg As ExtendsChatArgs, type As String, name As String)
        Try
            If xArg Is Nothing Then Exit Sub
            ' LCase makes the type tests below case-insensitive. In groups, name selects who
            ' receives the decline.
            Dim kind As String = LCase(type)
            ' A share the sharer offered (RDPro) is declined on cmd 154, which stops his share.
            If kind = "remotedesktop" AndAlso (_rdProPendingViewOffers.ContainsKey(xArg.Key) OrElse _rdProPendingGroupViewOffers.ContainsKey(xArg.Key)) Then
                HideVoiceVideoRequestPanel(xArg)
                OnRDProShareCancel(xArg, kind, name)
                Exit Sub
            End If
            ' A voice decline first goes through DeclineVoiceCallRtc. Only when that returns False
            ' is the A=0 message sent.
            If Not (kind = "voice" AndAlso DeclineVoiceCallRtc(xArg.Key)) Then
                Dim msg As New Message With {.Type = 4}
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    msg.To = UserCollection.GetUserByName(name).JKey
                    msg.SetAttribute("gkey", xArg.SendKey.Bare)
                    If xArg.IsChatRoom Then msg.SetAttribute("chatroom", "1")
                Else
                    msg.To = xArg.SendKey
                    msg.SetAttribute("mt", 2)
                End If
                msg.SetAttribute("A", "0")
                ' Example: type "Video" gives kind "video", which is neither "voice" nor
                ' "remotedesktop", so cmd is 55.
                msg.SetAttribute("cmd", If(kind = "voice", 56, If(kind = "remotedesktop", 54, 55)))
                ExClient.Client().Send(msg)
            End If
            HideVoiceVideoRequestPanel(xArg)
            StopVoiceRequestTimer()
            ' Only a video decline resets the video icon; voice and remote desktop declines both
            ' reset the voice icon.
            If String.Equals(type, "video", StringComparison.OrdinalIgnoreCase) Then
                ChangeVideochatImage(xArg, String.Empty, False, False)
            Else
                ChangeVoicechatImage(xArg, String.Empty, False, False)
            End If
            ClearCallingMessage(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
