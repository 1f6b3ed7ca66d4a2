' Handles incoming voice-call signalling for one-to-one chats, group chats and chat rooms by
' reading attributes on a received message and updating the matching chat window and its
' ExtendsChatArgs. Voicechat branches on the message type, then checks single-letter attributes in
' a fixed order: R equal to 1 raises a request, C closes a call, G greys it, A carries an accept
' (1) or decline (0), N and F refine C and G, and K is handed to the request panel and to the
' connection. Windows and their state are looked up in ICHAT_TABS by a conversation's bare
' address. The shared flags CALLREQUEST, VOICECALL and VOICECALL_KEY record a pending request and
' the active call across messages.
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Common
Imports OM.Plugin
Imports OM.File
Imports OM.RD
Imports System.DirectoryServices


Partial Friend NotInheritable Class Actions


#Region "Actions"

    ''' <summary>
    ''' Processes one received message, and any message type other than GROUPCHAT or CHAT falls
    ''' through the Select untouched. For GROUPCHAT the room key is msg.From.Bare and the caller's
    ''' nickname is msg.From.Resource. For CHAT with a gkey attribute the room key comes from gkey
    ''' instead. Exceptions not caught by an inner block are logged under Voicechat and swallowed.
    ''' </summary>
    Private Shared Sub Voicechat(msg As protocol.client.Message)
        Try
            Dim voicechatmsg As New protocol.client.Message
            ' Reused by every section, and each section reloads it from ICHAT_TABS for its own key
            ' before use.
            Dim arg As ExtendsChatArgs
            Select Case msg.Type
                Case MessageType.GROUPCHAT
                    Dim GROUPKEY As String = msg.From.Bare
                    ' A resource equal to this client's display name means the message came from
                    ' this client itself, so the whole sub exits, including the C and G sections
                    ' below.
                    If msg.From.Resource IsNot Nothing AndAlso msg.From.Resource.Equals(CLIENT.Displayname) Then Exit Sub
                    If msg.HasAttribute("R") AndAlso msg.GetAttribute("R").Equals("1") Then
                        ' A request for a room without an open window first creates that window so
                        ' the request panel has a form to appear on.
                        If Not ICHAT_TABS.IsGroupChatFormExsits(GROUPKEY) Then
                            Dim _FromUser As Jid
                            Dim GroupChatForm As ChatMaster
                            ' The chatroom attribute selects the room path, built from the message
                            ' itself. Otherwise an ordinary group window is opened via
                            ' OpenGroupChat.
                            If msg.HasAttribute("chatroom") Then
                                ChatRoom.CreateChatRoomForm(CLIENT, msg, False)
                                GroupChatForm = ICHAT_TABS.GetGroupChatForm(GROUPKEY)
                                arg = ICHAT_TABS.GetExtendsArg(GROUPKEY)
                            Else
                                ' The sender's nickname is resolved through GetUserByName, and
                                ' that user's JKey is passed as the user for the new group window.
                                _FromUser = UserCollection.GetUserByName(msg.From.Resource).JKey
                                GroupChatForm = ICHAT_TABS.OpenGroupChat(msg.From.BareJid, _FromUser, False, False, False, True, "", False, "", "", "", "", "", "", False, 0L)
                                arg = ICHAT_TABS.GetExtendsArg(GROUPKEY)
                            End If
                            GroupChatForm.ShowVideoVoiceRequest(arg, "voice", msg.GetAttribute("K"), msg, msg.From.Resource)
                        Else
                            Dim GroupChatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(GROUPKEY)
                            arg = ICHAT_TABS.GetExtendsArg(GROUPKEY)
                            GroupChatForm.ShowVideoVoiceRequest(arg, "voice", msg.GetAttribute("K"), msg, msg.From.Resource)
                        End If
                    End If

                    'Handling VoiceCall close in group with C tag. And close whole call when no users left.
                    Try
                        ' When C is present this block ends with Exit Sub, so the G block below
                        ' does not run for the same message unless an exception interrupts it
                        ' first.
                        If msg.HasAttribute("C") Then
                            Dim GroupChatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(GROUPKEY)
                            arg = ICHAT_TABS.GetExtendsArg(GROUPKEY)
                            If arg Is Nothing Then
                                Exit Sub
                            End If
                            ' N together with C closes the "V" session in this window and resets
                            ' the call icon before the teardown check.
                            If msg.HasAttribute("N") Then
                                GroupChatForm.CloseRD(arg, "V", "", False, False)
                                GroupChatForm.ChangeVoicechatImage(arg, "", False, False)
                            End If
                            If msg.HasAttribute("F") Then 'when call is failed
                                ' F carries failure text, shown alongside the sender's nickname.
                                MessageBox.Show(msg.GetAttribute("F") & " for " & msg.From.Resource)
                            End If
                            ' The whole call is torn down only when no connection object exists
                            ' and CheckCallRequestUsersCount returns 0. A count of 1 leaves
                            ' ringing and the request panel in place.
                            If arg.RDVC Is Nothing AndAlso GroupChatForm.CheckCallRequestUsersCount(arg) = 0 Then
                                ' Clearing the shared flag lets later requests through, since the
                                ' gkey path below drops new requests while it is True.
                                CALLREQUEST = False
                                GroupChatForm.StopRinging()
                                GroupChatForm.ClearCallingMessage(arg)
                                ' Both the per-conversation reqPanel flag and the form's visible
                                ' reqPanel control are reset, so the state and the screen agree.
                                arg.reqPanel = False
                                arg.VoiceChatTag = ""
                                GroupChatForm.ToggleVoipNotification(arg, False)
                                GroupChatForm.reqPanel.Visible = False
                                GroupChatForm.ChangeVoicechatImage(arg, "", False, False)
                            End If
                            Exit Sub
                        End If
                    Catch ex As Exception
                        Common.Func.LogData("Voicechat", ex)
                    End Try


                    'Handling VoiceCall (grey) in group with G tag.
                    Try
                        ' G has three outcomes. An open video session (RDV) is closed. Otherwise N
                        ' resets any pending request and closes the group voice chat. Without N,
                        ' only the buttons are toggled using the current VoiceChatTag.
                        If msg.HasAttribute("G") Then
                            Dim GroupChatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(GROUPKEY)
                            arg = ICHAT_TABS.GetExtendsArg(GROUPKEY)
                            If arg Is Nothing Then
                                Exit Sub
                            End If
                            If arg.RDV IsNot Nothing Then
                                'to show accept or reject call in video call
                                GroupChatForm.CloseRD(arg, "V", "", False, False)
                            ElseIf msg.HasAttribute("N") Then
                                If CALLREQUEST Then
                                    CALLREQUEST = False
                                    GroupChatForm.StopRinging()
                                    arg.reqPanel = False
                                    arg.VoiceChatTag = ""
                                    GroupChatForm.reqPanel.Visible = False
                                    GroupChatForm.ChangeVoicechatImage(arg, "", False, False)
                                    GroupChatForm.HideVoiceVideoRequestPanel(arg)
                                End If
                                GroupChatForm.CloseVoicechatinGC(arg)
                            Else
                                GroupChatForm.Togglevideobuttons(arg, arg.VoiceChatTag, "V", False)
                            End If

                        End If
                    Catch ex As Exception
                        Common.Func.LogData("Voicechat", ex)
                    End Try

                Case MessageType.CHAT
                    ' A gkey attribute marks a group call relayed through a direct message. This
                    ' whole block ends with Exit Sub, so the one-to-one handling further down
                    ' never runs for such messages.
                    If msg.HasAttribute("gkey") Then 'dispatching from the groupchat

                        Try
                            If msg.HasAttribute("R") AndAlso msg.GetAttribute("R").Equals("1") Then
                                Dim frmkey As String = msg.GetAttribute("gkey")
                                ' The caller's id is captured before msg.From is overwritten,
                                ' because after that From holds the group address and no longer
                                ' identifies the caller.
                                Dim fromUserId As Integer = UserID(msg.From)
                                ' From is replaced with the group address so CreateChatRoomForm
                                ' and ShowVideoVoiceRequest see the group as the sender. frmkey is
                                ' then re-derived as its bare form, which drops any resource part.
                                msg.From = New Jid(msg.GetAttribute("gkey"))
                                frmkey = msg.From.Bare

                                If Not ICHAT_TABS.IsGroupChatFormExsits(frmkey) Then
                                    If msg.HasAttribute("chatroom") Then
                                        ChatRoom.CreateChatRoomForm(CLIENT, msg, False)
                                        Dim GroupChatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(frmkey)
                                        arg = ICHAT_TABS.GetExtendsArg(frmkey)
                                        GroupChatForm.ShowVideoVoiceRequest(arg, "voice", msg.GetAttribute("K"), msg, (UserCollection.GetUser(fromUserId).Name))
                                    Else
                                        ' For a non-room group with no window, DoTask is called
                                        ' with the key, and the window and state are then fetched
                                        ' from ICHAT_TABS by that same key.
                                        ToDoTask.DoTask(frmkey)
                                        Dim GroupChatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(frmkey)
                                        arg = ICHAT_TABS.GetExtendsArg(frmkey)
                                        GroupChatForm.ShowVideoVoiceRequest(arg, "voice", msg.GetAttribute("K"), msg, (UserCollection.GetUser(fromUserId).Name))
                                    End If
                                Else
                                    Dim GroupChatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(frmkey)
                                    arg = ICHAT_TABS.GetExtendsArg(frmkey)
                                    ' An already open window ignores a new request while any
                                    ' request is pending or its VoiceChatTag is non-empty, so a
                                    ' second invite does not replace the first.
                                    If CALLREQUEST OrElse Not arg.VoiceChatTag.Equals("") Then Exit Sub
                                    GroupChatForm.ShowVideoVoiceRequest(arg, "voice", msg.GetAttribute("K"), msg, (UserCollection.GetUser(fromUserId).Name))
                                End If
                            End If
                        Catch ex As Exception
                            Common.Func.LogData("Voicechat", ex)
                        End Try


                        Try
                            If msg.HasAttribute("G") Then
                                ' Here the raw gkey value is the lookup key, not its Bare form as
                                ' in the request block above.
                                Dim frmkey As String = msg.GetAttribute("gkey")
                                Dim GroupChatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(frmkey)
                                arg = ICHAT_TABS.GetExtendsArg(frmkey)
                                ' Nothing happens without state. With RDV open the video session
                                ' is closed. Otherwise N closes the group voice chat, and without
                                ' N only the icon is reset.
                                If arg IsNot Nothing Then
                                    If arg.RDV IsNot Nothing Then
                                        GroupChatForm.CloseRD(arg, "V", "", False, False)
                                    Else
                                        If msg.HasAttribute("N") Then
                                            GroupChatForm.CloseVoicechatinGC(arg)
                                        Else
                                            GroupChatForm.ChangeVoicechatImage(arg, "", False, False)
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            Common.Func.LogData("Voicechat", ex)
                        End Try
                        'Handling VoiceCall close in group with C tag.
                        Try
                            ' C closes the relayed group's voice session and stops the request
                            ' timer. F adds a message box naming the sender, found by user id.
                            If msg.HasAttribute("C") Then
                                Dim frmkey As String = msg.GetAttribute("gkey")
                                Dim GroupChatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(frmkey)
                                arg = ICHAT_TABS.GetExtendsArg(frmkey)
                                GroupChatForm.CloseRD(arg, "V", "", False, False)
                                GroupChatForm.StopVoiceRequestTimer()
                                If msg.HasAttribute("F") Then 'when call is failed
                                    Dim fromUserId As Integer = UserID(msg.From)
                                    MessageBox.Show(msg.GetAttribute("F") & " For " & UserCollection.GetUser(fromUserId).Name)
                                End If
                            End If
                        Catch ex As Exception
                            Common.Func.LogData("Voicechat", ex)
                        End Try

                        ' A equal to 0 is one invitee declining.
                        If msg.HasAttribute("A") AndAlso msg.GetAttribute("A").Equals("0") Then
                            Dim frmkey As String = msg.GetAttribute("gkey")
                            Dim GroupChatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(frmkey)
                            arg = ICHAT_TABS.GetExtendsArg(frmkey)
                            If arg Is Nothing Then
                                Exit Sub
                            End If
                            Dim toUserId As Integer = UserID(msg.To)
                            ' A call message with False as its first argument is sent to the group
                            ' key, naming the user in msg.To.
                            GroupChatForm.SendVoiceVideocallMessage(False, UserCollection.GetUser(toUserId).Name, False, msg.From.Bare)
                            Dim decliner As LUser = UserCollection.GetUser(UserID(msg.From))
                            ' The decliner is removed from CallRequsers before the count check. If
                            ' the sender is not a known user, the list is left unchanged.
                            If decliner IsNot Nothing Then arg.CallRequsers.Remove(decliner.Name)
                            ' Teardown happens only when there is no connection and the count
                            ' reaches 0, after which the decliner's icon is greyed through
                            ' GreyIconCmd.
                            If arg.RDVC Is Nothing AndAlso GroupChatForm.CheckCallRequestUsersCount(arg) = 0 Then
                                CALLREQUEST = False
                                GroupChatForm.StopRinging()
                                arg.reqPanel = False
                                GroupChatForm.reqPanel.Visible = False
                                GroupChatForm.ToggleVoipNotification(arg, False)
                                GroupChatForm.StopVoiceRequestTimer()
                                GroupChatForm.ChangeVoicechatImage(arg, "", False, False)
                                GroupChatForm.GreyIconCmd(arg, UserID(msg.From), "voice")
                            End If
                        ElseIf msg.HasAttribute("A") AndAlso msg.GetAttribute("A").Equals("1") AndAlso CALLREQUEST = True Then
                            CALLREQUEST = False
                            Dim frmkey As String = msg.GetAttribute("gkey")
                            Dim GroupChatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(frmkey)
                            arg = ICHAT_TABS.GetExtendsArg(frmkey)
                            If arg Is Nothing Then
                                Exit Sub
                            End If
                            ' These shared values mark this group as holding the active call, and
                            ' the start time is recorded on its state.
                            VOICECALL = True
                            VOICECALL_KEY = frmkey
                            arg.CallStartTime = Now.ToLocalTime
                            GroupChatForm.StopVoiceRequestTimer()
                            GroupChatForm.ChangeVoicechatImage(arg, "G", False, False)
                            GroupChatForm.AddMuteMicIcon(arg, True)
                            ' A connection is created only when the conversation has none, so
                            ' later accepts reuse it. Here ADDRDVChandler runs after
                            ' ConnectToServer, the reverse of the one-to-one path below.
                            If arg.RDVC Is Nothing Then
                                GroupChatForm.StopRinging()
                                arg.RDVC = New RemoteDesktop
                                Dim Ismultiuserchat As Boolean = False
                                If arg.IsGroupChat OrElse arg.IsChatRoom Then Ismultiuserchat = True
                                ' The peer name comes from the accepting user's bare address and K
                                ' is the session value. The result of Is_Above_1_9_22_Server is
                                ' passed as the final argument.
                                arg.RDVC.ConnectToServer(IS_SSL_VOIP_SERVER, CLIENT.ServerIP, True, CLIENT.Displayname, UserCollection.GetUser(UserID(msg.From.Bare)).Name, msg.GetAttribute("K"), False, False, True, IntPtr.Zero, Ismultiuserchat, 0, False, Is_Above_1_9_22_Server())
                                GroupChatForm.ADDRDVChandler(arg)
                                GroupChatForm.RDPopupInPopupView(arg)
                            End If
                        End If

                        Exit Sub
                    End If


                    'Handling VoiceCall (grey) with G tag.
                    Try
                        ' For a one-to-one G, the window and state are looked up by the sender's
                        ' bare address and the "V" session is closed.
                        If msg.HasAttribute("G") Then
                            Dim frmkey As String

                            frmkey = msg.From.Bare
                            Dim ChatForm As frmChat = Nothing
                            If ICHAT_TABS.IsChatFormExsits(frmkey) Then
                                ChatForm = ICHAT_TABS.GetChatForm(frmkey)
                            End If
                            arg = ICHAT_TABS.GetExtendsArg(frmkey)
                            ChatForm.CloseRD(arg, "V", "", False, False)
                        End If
                    Catch ex As Exception
                        Common.Func.LogData("Voicechat", ex)
                    End Try


                    ' A one-to-one request opens the chat window when needed. An existing window
                    ' also gets ChangeChatWindowState after the request is shown.
                    If msg.HasAttribute("R") AndAlso msg.GetAttribute("R").Equals("1") Then
                        Dim frmkey As String = msg.From.Bare
                        If Not ICHAT_TABS.IsChatFormExsits(frmkey) Then
                            Dim ChatForm As frmChat = CType(ICHAT_TABS.OpenChatWindow(UserCollection.GetUser(UserID(msg.From.Bare)), msg, True, False, False, False, False, False, False), frmChat)
                            arg = ICHAT_TABS.GetExtendsArg(frmkey)
                            ChatForm.ShowVideoVoiceRequest(arg, "voice", msg.GetAttribute("K"), msg, "")
                        Else
                            Dim ChatForm As frmChat = CType(ICHAT_TABS.GetChatForm(frmkey), frmChat)
                            arg = ICHAT_TABS.GetExtendsArg(frmkey)
                            ChatForm.ShowVideoVoiceRequest(arg, "voice", msg.GetAttribute("K"), msg, "")
                            ChatForm.ChangeChatWindowState(arg, Nothing)
                        End If
                    End If


                    ' A carries the peer's answer to this client's one-to-one request: 0 declines
                    ' and 1 accepts.
                    If msg.HasAttribute("A") Then
                        If msg.GetAttribute("A").Equals("0") Then
                            Dim frmkey As String
                            frmkey = msg.From.Bare
                            Dim ChatForm As frmChat = Nothing
                            If ICHAT_TABS.IsChatFormExsits(frmkey) Then
                                ChatForm = CType(ICHAT_TABS.GetChatForm(frmkey), frmChat)
                            End If
                            ' If the sender has no window but a request is pending, the pending
                            ' request's conversation (CALLREQUEST_KEY) is reset instead. No
                            ' decline message is sent on that path.
                            If ChatForm Is Nothing AndAlso Modcommon.CALLREQUEST = True Then
                                ChatForm = CType(ICHAT_TABS.GetChatForm(Modcommon.CALLREQUEST_KEY), frmChat)
                                arg = ICHAT_TABS.GetExtendsArg(Modcommon.CALLREQUEST_KEY)
                                ChatForm.ChangeVoicechatImage(arg, "", False, False)
                                ChatForm.HideVoiceVideoRequestPanel(arg)
                            Else
                                arg = ICHAT_TABS.GetExtendsArg(frmkey)
                                If arg Is Nothing Then
                                    Exit Sub
                                End If
                                ChatForm.ChangeVoicechatImage(arg, "", False, False)
                                ChatForm.HideVoiceVideoRequestPanel(arg)
                                ' The declining path reports back to the sender's key with False
                                ' as the first argument, naming the user in msg.To.
                                ChatForm.SendVoiceVideocallMessage(False, UserCollection.GetUser(UserID(msg.To.Bare)).Name, False, frmkey)
                            End If
                            ' The request timer is stopped on both decline paths.
                            ChatForm.StopVoiceRequestTimer()
                        ElseIf msg.GetAttribute("A").Equals("1") Then
                            Dim frmkey As String
                            frmkey = msg.From.Bare
                            Dim ChatForm As frmChat = Nothing
                            If ICHAT_TABS.IsChatFormExsits(frmkey) Then
                                ChatForm = CType(ICHAT_TABS.GetChatForm(frmkey), frmChat)
                            End If
                            arg = ICHAT_TABS.GetExtendsArg(frmkey)
                            If arg Is Nothing Then
                                Exit Sub
                            End If
                            ' An accept is acted on only if a request is pending or the
                            ' conversation already has a VoiceChatTag. For example, CALLREQUEST
                            ' False with tag "" exits here, while tag "G" proceeds.
                            If Not CALLREQUEST Then
                                If arg.VoiceChatTag Is Nothing OrElse arg.VoiceChatTag = "" Then
                                    Exit Sub
                                End If
                            End If
                            ' The pending flag is cleared before the window check, so it is reset
                            ' even when no window exists and the sub exits.
                            CALLREQUEST = False
                            If ChatForm Is Nothing Then Exit Sub
                            arg.CallStartTime = Now.ToLocalTime
                            VOICECALL = True
                            VOICECALL_KEY = frmkey
                            ' When the window's _sendKey matches the sender, the icon changes now.
                            ' Otherwise only VoiceChatTag is set to G, and the icon is left
                            ' unchanged.
                            If ChatForm._sendKey.Bare.Equals(frmkey) Then
                                ChatForm.ChangeVoicechatImage(arg, "G", False, False)
                            Else
                                arg.VoiceChatTag = "G"
                            End If
                            ChatForm.StopRinging()
                            ChatForm.StopVoiceRequestTimer()

                            ' A new connection object is created unless the one-to-one call is
                            ' already connected. Its handlers are attached before ConnectToServer is called.
                            If arg.RDVC Is Nothing OrElse Not arg.RDVC.Voicechat Then
                                arg.RDVC = New RemoteDesktop
                                ChatForm.ADDRDVChandler(arg)
                                Dim Ismultiuserchat As Boolean = False
                                ' Group and room conversations are flagged as multi-user for
                                ' ConnectToServer.
                                If arg.IsGroupChat OrElse arg.IsChatRoom Then Ismultiuserchat = True
                                arg.RDVC.ConnectToServer(IS_SSL_VOIP_SERVER, CLIENT.ServerIP, True, CLIENT.Displayname, UserCollection.GetUser(UserID(msg.From.Bare)).Name, msg.GetAttribute("K"), False, False, True, IntPtr.Zero, Ismultiuserchat, 0, False, Is_Above_1_9_22_Server())
                                ChatForm.RDPopupInPopupView(arg)
                            End If
                        End If
                    End If


                    ' For a one-to-one close, the call is shut down, the request UI and tray alert
                    ' are cleared, and VOICECALL is reset. VOICECALL_KEY keeps its last value.
                    If msg.HasAttribute("C") Then
                        Dim frmkey As String
                        frmkey = msg.From.Bare
                        Dim ChatForm As frmChat = Nothing
                        If ICHAT_TABS.IsChatFormExsits(frmkey) Then
                            ChatForm = CType(ICHAT_TABS.GetChatForm(frmkey), frmChat)
                        End If
                        arg = ICHAT_TABS.GetExtendsArg(frmkey)
                        If arg Is Nothing Then
                            Exit Sub
                        End If
                        ' The tag is read before CloseRD and ChangeVoicechatImage run. Only a call
                        ' that was in the G state sends the message with True to the sender's key.
                        Dim groupVoicechat As Boolean = False
                        If arg.VoiceChatTag.Equals("G") Then
                            groupVoicechat = True
                        End If
                        ChatForm.CloseRD(arg, "V", "", False, False)
                        ChatForm.ChangeVoicechatImage(arg, "", False, False)
                        If groupVoicechat Then
                            ChatForm.SendVoiceVideocallMessage(True, UserCollection.GetUser(UserID(msg.To.Bare)).Name, False, frmkey)
                        End If
                        ChatForm.HideRequestcall(arg)
                        ChatForm.CloseSystemTrayCallalert()
                        VOICECALL = False
                        If msg.HasAttribute("F") Then 'When call fail and also show messges during call
                            ' F carries text shown when a call fails or during a call, naming the
                            ' sender by user id.
                            MessageBox.Show(msg.GetAttribute("F") & " For " & UserCollection.GetUser(UserID(msg.From.Bare)).Name)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' Catches anything raised outside the inner Try blocks, including the one-to-one R, A
            ' and C sections, and logs it under Voicechat.
            Common.Func.LogData("Voicechat", ex)
        End Try
    End Sub


#End Region

End Class
