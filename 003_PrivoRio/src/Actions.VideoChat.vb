' Dispatches incoming call signalling messages to the chat forms that show and run video calls,
' and adds two small helpers for display names and typing notices. VideoChat reads the message
' type and its attributes (R request, A answer, C close, G and N close variants, K channel, gkey
' group key). It finds or creates the ChatMaster form and its ExtendsChatArgs state for the
' conversation key, then drives ringing, button and icon state on that form. The shared flags
' CALLREQUEST, VIDEOCALL and VOICECALL_KEY are read and written across calls, so one message can
' change how the next is handled. An accepted call first tries a peer-to-peer path on the form and
' falls back to a RemoteDesktop server connection only when that returns False and no connection
' exists yet.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml.Linq
Imports OM
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.SQL
Imports OM.Packet.protocol
Imports OM.User.UserFactory
Imports OM.ChatCommands
Imports OM.Common
Imports System.Text.RegularExpressions
Imports OM.Client

Partial Friend NotInheritable Class Actions

    ''' <summary>
    ''' Handles one incoming call signal. Any exception ends handling of this message, and the
    ''' outer Catch logs it.
    ''' </summary>
    Private Shared Sub VideoChat(msg As Message)
        ' xa holds the per-conversation call state, fetched again by key inside each block rather
        ' than carried from one block to the next.
        Dim xa As ExtendsChatArgs
        Try

            ' Peer-to-peer room messages are handed off whole and skip every branch below,
            ' whatever their type.
            If msg.HasAttribute("p2pvv") Then
                ChatMaster.HandleP2PVideoRoom(msg)
                Return
            End If
            Dim cMsg As New Message

            ' Only MChat and Voice are handled; any other type falls through and does nothing.
            Select Case msg.Type
                Case MessageType.MChat
                    '////1:1 videochat /////////

                    If msg.HasAttribute("G") Then
                        ' Ignores our own echoed signal: for G messages the sender name comes from
                        ' the sname attribute, otherwise from the resource part of the sender
                        ' address.
                        If msg.GetAttribute("sname").Equals(ExClient.Client().Displayname) Then
                            Return
                        End If
                    Else
                        If msg.From.Resource.Equals(ExClient.Client.Displayname) Then
                            Return
                        End If
                    End If

                    ''''Group or My Videochat/ R: Request
                    If msg.HasAttribute("R") Then
                        ' The R, C and G blocks are not exclusive; a message carrying several of
                        ' these attributes runs each of them in order.
                        If msg.GetAttribute("R").Equals("1") Then

                            Dim chatKey As String = msg.From.Bare
                            Dim chatForm As ChatMaster
                            ' Ensures a group form exists: chatroom messages build a room form
                            ' from the message, and others open a group chat with the sender
                            ' looked up by display name. Either way the form and state are then
                            ' read back by the bare sender key.
                            If (Not ICHAT_TABS.IsGroupChatFormExsits(chatKey)) Then
                                If msg.HasAttribute("chatroom") Then
                                    Call ChatRoom.CreateChatRoomForm(ExClient.Client, msg, False)

                                    chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
                                    xa = ICHAT_TABS.GetExtendsArg(chatKey)
                                Else
                                    Dim userKey As Jid = OM.User.UserCollection.GetUserByName(msg.From.Resource).JKey
                                    chatForm = ICHAT_TABS.OpenGroupChat(msg.From.BareJid, userKey, False)
                                    xa = ICHAT_TABS.GetExtendsArg(chatKey)
                                End If
                            Else
                                chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
                                xa = ICHAT_TABS.GetExtendsArg(chatKey)
                            End If

                            ' A pending outgoing request blocks incoming invites, and so does an
                            ' active voice chat (non-empty VoiceChatTag); the form has already
                            ' been opened by the time these checks run.
                            If CALLREQUEST Then
                                Return
                            End If

                            If Not xa.VoiceChatTag.Equals("") Then
                                Return
                            End If

                            ' An invite for the K channel we just left is logged and dropped.
                            ' Otherwise the invite is remembered under chatKey before the prompt
                            ' shows, naming the caller by sender resource.
                            If ChatMaster.RecentlyLeftP2PVideoChannel(msg.GetAttribute("K")) Then
                                OM.Common.Func.LogData("VIDEO-P2P room re-invite for channel we just left ignored key=" & chatKey & " channel=" & msg.GetAttribute("K"))
                                Return
                            End If
                            ChatMaster.RememberP2PVideoRoomInvite(chatKey, msg)

                            chatForm.ShowVideoVoiceRequest(xa, "video", msg.GetAttribute("K"), msg, msg.From.Resource)
                        End If
                    End If


                    ''''Group or My Videochat/ C: Close
                    Try

                        ' Each close block sits in its own Try with an empty Catch, so any failure
                        ' in it is dropped silently and the following blocks still run, unlike the
                        ' outer handler, which logs.
                        If msg.HasAttribute("C") Then

                            Dim chatKey As String

                            chatKey = msg.From.Bare

                            Dim chatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(chatKey)
                            xa = ICHAT_TABS.GetExtendsArg(chatKey)

                            ' Ends any connection with mode E, then clears the tray alert and the
                            ' ringing.
                            chatForm.CloseRD(xa, "E")
                            chatForm.CloseSystemTrayCallalert()
                            chatForm.StopRinging()
                        End If

                    Catch ex As Exception

                    End Try

                    ''''My Video 1:1 Chat : G- Close 
                    Try

                        If msg.HasAttribute("G") Then

                            Dim chatKey As String = msg.From.Bare
                            Dim chatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(chatKey)
                            xa = ICHAT_TABS.GetExtendsArg(chatKey)

                            ' A live connection is closed first. Then N selects the group video
                            ' close; otherwise the buttons are reset using the current video tag.
                            If Not xa.RDV Is Nothing Then
                                chatForm.CloseRD(xa, "E")
                            End If

                            If msg.HasAttribute("N") Then
                                chatForm.CloseVideochatinGC(xa)
                            Else
                                chatForm.Togglevideobuttons(xa, xa.VideoChatTag, "E")
                            End If
                        End If


                    Catch ex As Exception

                    End Try


                Case MessageType.Voice
                    '/////////1:1 Voice//////////
                    'Group Video Chat


                    If msg.HasAttribute("gkey") Then
                        ''''Group or My Videochat/ R: Request
                        Try

                            If msg.HasAttribute("R") Then
                                If msg.GetAttribute("R").Equals("1") Then

                                    Dim chatKey As String = msg.GetAttribute("gkey")
                                    ' The caller id must be read before msg.From is replaced by
                                    ' the group key, because the prompt names the caller from it.
                                    ' Later blocks for this same message see the replaced sender.
                                    Dim userkey As Integer = UserID(msg.From)
                                    msg.From = New Jid(msg.GetAttribute("gkey"))

                                    ' Rebuilding chatKey from the new From gives the bare form of
                                    ' gkey, the key under which the forms are looked up.
                                    chatKey = msg.From.Bare


                                    Dim chatForm As ChatMaster
                                    If (Not ICHAT_TABS.IsGroupChatFormExsits(chatKey)) Then
                                        If msg.HasAttribute("chatroom") Then
                                            Call ChatRoom.CreateChatRoomForm(ExClient.Client, msg, False)

                                            chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
                                            xa = ICHAT_TABS.GetExtendsArg(chatKey)
                                        Else
                                            ToDoTask.DoTask(chatKey)
                                            chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
                                            xa = ICHAT_TABS.GetExtendsArg(chatKey)
                                        End If
                                    Else
                                        chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
                                        xa = ICHAT_TABS.GetExtendsArg(chatKey)
                                    End If
                                    chatForm.ShowVideoVoiceRequest(xa, "video", msg.GetAttribute("K"), msg, OM.User.UserCollection.GetUser(userkey).Name)

                                End If
                            End If
                        Catch ex As Exception

                        End Try

                        ''''My Video 1:1 Chat : G- Close
                        Try

                            If msg.HasAttribute("G") Then

                                Dim chatKey As String = msg.GetAttribute("gkey")
                                Dim chatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(chatKey)
                                xa = ICHAT_TABS.GetExtendsArg(chatKey)

                                ' Unlike the MChat G block, this is one chain: a live connection
                                ' is only closed, with no button reset. With an empty tag the
                                ' buttons are toggled as if in state R.
                                If Not xa.RDV Is Nothing Then
                                    chatForm.CloseRD(xa, "E")
                                ElseIf msg.HasAttribute("N") Then
                                    chatForm.CloseVideochatinGC(xa)
                                Else
                                    If xa.VideoChatTag.Equals("") Then
                                        chatForm.Togglevideobuttons(xa, "R", "E")
                                    Else
                                        chatForm.Togglevideobuttons(xa, xa.VideoChatTag, "E")
                                    End If
                                End If
                            End If

                        Catch ex As Exception

                        End Try

                        ''''Group or My Videochat/ C: Close

                        Try

                            If msg.HasAttribute("C") Then

                                Dim chatKey As String = msg.GetAttribute("gkey")

                                Dim chatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(chatKey)
                                xa = ICHAT_TABS.GetExtendsArg(chatKey)

                                ' M marks a join refused by the member limit, so the video control
                                ' is clicked and a localized notice is shown. Any other close
                                ' tears down the call and clears VIDEOCALL.
                                If msg.HasAttribute("M") Then
                                    chatForm.Video_click(xa)
                                    MessageBox.Show(ChangeLanguageForText("For Video Conference Call, maximum 9 members only"))
                                Else
                                    chatForm.CloseRD(xa, "E")
                                    chatForm.StopVoiceRequestTimer()
                                    VIDEOCALL = False
                                    chatForm.StopRinging()
                                End If
                            End If

                        Catch ex As Exception

                        End Try

                        ''' Group Video Chat answer
                        If msg.GetAttribute("A").Equals("0") Then

                            ' A=0 is a decline from one invitee. Its name is removed from
                            ' CallRequsers, and the call resets only once there is no connection
                            ' and no invitee left. For example, with three invited, two declines
                            ' leave a count of 1 and ringing continues; the third reaches 0 and
                            ' resets.
                            Dim chatKey As String = msg.GetAttribute("gkey")

                            Dim chatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(chatKey)
                            xa = ICHAT_TABS.GetExtendsArg(chatKey)
                            chatForm.SendVoiceVideocallMessage(False, OM.User.UserCollection.GetUser(UserID(msg.To)).Name, False, msg.From.Bare)

                            Dim decliner As OM.User.LUser = OM.User.UserCollection.GetUser(UserID(msg.From))
                            If decliner IsNot Nothing Then xa.CallRequsers.Remove(decliner.Name)
                            If xa.RDV Is Nothing AndAlso xa.CallRequsers.Count = 0 Then
                                CALLREQUEST = False
                                chatForm.Togglevideobuttons(xa, xa.VideoChatTag, "E")
                                chatForm.StopRinging()
                                chatForm.StopVoiceRequestTimer()
                                chatForm.GreyIconCmd(xa, UserID(msg.From), "video")
                            End If

                        ElseIf msg.GetAttribute("A").Equals("1") Then

                            ' A=1 marks the group call as connected: the pending request flag
                            ' clears and the shared call key points at this group.
                            CALLREQUEST = False
                            Dim chatKey As String = msg.GetAttribute("gkey")

                            Dim chatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(chatKey)
                            xa = ICHAT_TABS.GetExtendsArg(chatKey)

                            xa.CallStartTime = Now.ToLocalTime()
                            chatForm.ChangeVideochatImage(xa, "G")
                            chatForm.AddMuteMicIcon(xa, True)
                            chatForm.StopRinging()
                            chatForm.StopVoiceRequestTimer()
                            VIDEOCALL = True
                            VOICECALL_KEY = chatKey
                            ' The P2P room is tried first. The server relay is built only when
                            ' that fails and no RemoteDesktop exists, with handlers attached
                            ' before ConnectToServer and the group member count passed along.
                            If Not chatForm.AttachP2PVideoRoomCall(xa) Then
                                If xa.RDV Is Nothing Then
                                    Dim number_of_member As Int16
                                    xa.RDV = New RD.RemoteDesktop()
                                    chatForm.ADDRDVhandler(xa)
                                    number_of_member = ICHAT_TABS.GetGroupUserCount(chatForm, xa)
                                    xa.RDV.ConnectToServer(IS_SSL_VOIP_SERVER, ExClient.Client().ServerIP, True, ExClient.Client().Displayname, OM.User.UserCollection.GetUser(UserID(msg.From.Bare)).Name, msg.GetAttribute("K"), False, True, False, Nothing, True, number_of_member, False, Is_Above_1_9_22_Server) '1.9.22
                                    '1.9.22
                                End If
                            End If
                        End If
                        ' Every gkey message stops here, so the 1:1 handling below sees only Voice
                        ' messages without gkey.
                        Return

                    End If

                    ''''1:1 video Chat
                    '######### R : Request type

                    If msg.HasAttribute("R") Then
                        If msg.GetAttribute("R").Equals("1") Then

                            Dim chatKey As String = msg.From.Bare
                            Dim chatForm As ChatMaster
                            ' Opens the chat window for the caller when none exists, or else
                            ' updates the existing window state. The offer is remembered before
                            ' the prompt shows.
                            If Not ICHAT_TABS.IsChatFormExsits(chatKey) Then
                                chatForm = ICHAT_TABS.OpenChatWindow(OM.User.UserCollection.GetUser(UserID(msg.From.Bare)), msg, True)
                                xa = ICHAT_TABS.GetExtendsArg(chatKey)
                            Else
                                chatForm = ICHAT_TABS.GetChatForm(chatKey)
                                xa = ICHAT_TABS.GetExtendsArg(chatKey)
                                chatForm.ChangeChatWindowState(xa)

                            End If
                            ChatMaster.RememberP2PVideoOffer(chatKey, msg)
                            chatForm.ShowVideoVoiceRequest(xa, "video", msg.GetAttribute("K"), msg)
                        End If
                    End If

                    '######### A: Answer
                    If msg.HasAttribute("A") Then
                        '####CANCEL: A=0 (Answer equal 0 if it cancelled else accepted)
                        If msg.GetAttribute("A").Equals("0") Then

                            ' Decline clears the request flag, the state and P2P video even with
                            ' no open window; UI updates run only when the form exists.
                            CALLREQUEST = False

                            Dim chatKey As String = msg.From.Bare
                            Dim chatForm As ChatMaster
                            If ICHAT_TABS.IsChatFormExsits(chatKey) Then
                                chatForm = ICHAT_TABS.GetChatForm(chatKey)
                            End If
                            xa = ICHAT_TABS.GetExtendsArg(chatKey)
                            ChatMaster.DropP2PVideo(chatKey)
                            If chatForm IsNot Nothing Then
                                chatForm.SendVoiceVideocallMessage(False, OM.User.UserCollection.GetUser(UserID(msg.To.Bare)).Name, False, chatKey)
                                chatForm.Togglevideobuttons(xa, xa.VideoChatTag, "E")
                                chatForm.ChangeVideochatImage(xa, "")
                                chatForm.StopRinging()
                                chatForm.StopVoiceRequestTimer()
                            End If

                            ''Video Chat Accepted
                        ElseIf msg.GetAttribute("A").Equals("1") Then

                            CALLREQUEST = False

                            Dim chatKey As String = msg.From.Bare
                            Dim chatForm As ChatMaster
                            If ICHAT_TABS.IsChatFormExsits(chatKey) Then
                                chatForm = ICHAT_TABS.GetChatForm(chatKey)
                            End If
                            xa = ICHAT_TABS.GetExtendsArg(chatKey)
                            ' An accept with no open window stops here, after CALLREQUEST is
                            ' cleared but before VIDEOCALL is set.
                            If chatForm Is Nothing Then Return
                            VIDEOCALL = True
                            VOICECALL_KEY = chatKey
                            chatForm.ChangeVideochatImage(xa, "G")
                            xa.CallStartTime = Now.ToLocalTime()
                            chatForm.StopRinging()
                            chatForm.StopVoiceRequestTimer()
                            ' Tries the P2P path as caller. It falls back to the server relay as a
                            ' 1:1 call (group flag False, member count 0) only when that fails and
                            ' no connection exists.
                            If Not chatForm.StartP2PVideoAsCaller(xa, msg) Then
                                If xa.RDV Is Nothing Then
                                    xa.RDV = New RD.RemoteDesktop()
                                    chatForm.ADDRDVhandler(xa)
                                    xa.RDV.ConnectToServer(IS_SSL_VOIP_SERVER, ExClient.Client.ServerIP, True, ExClient.Client().Displayname, OM.User.UserCollection.GetUser(UserID(msg.From.Bare)).Name, msg.GetAttribute("K"), False, True, False, Nothing, False, 0, False, Is_Above_1_9_22_Server) '1.9.22
                                End If
                            End If
                        End If
                    End If

                    ''''1:1 videochat // 1:1 video chat // C: close 
                    If msg.HasAttribute("C") Then
                        Dim chatKey As String = msg.From.Bare
                        Dim chatForm As ChatMaster = ICHAT_TABS.GetChatForm(chatKey)
                        xa = ICHAT_TABS.GetExtendsArg(chatKey)
                        ' When the tag is G, a call message flagged True is sent before teardown,
                        ' unlike the False sent on decline.
                        If xa.VideoChatTag.Equals("G") Then
                            chatForm.SendVoiceVideocallMessage(True, OM.User.UserCollection.GetUser(UserID(msg.To.Bare)).Name, False, chatKey)
                        End If
                        ChatMaster.DropP2PVideo(chatKey)
                        chatForm.CloseRD(xa, "E")
                        chatForm.StopRinging()
                        chatForm.StopVoiceRequestTimer()
                        chatForm.VideoCloseInChat(xa)
                        chatForm.CloseSystemTrayCallalert()


                        ' Buttons are reset only for tags R or G.
                        If xa.VideoChatTag.Equals("R") OrElse xa.VideoChatTag.Equals("G") Then
                            chatForm.Togglevideobuttons(xa, xa.VideoChatTag, "E")
                        End If
                        
                        ' Clearing RDV last lets the next accept create a fresh RemoteDesktop,
                        ' since accept builds one only when RDV is Nothing.
                        xa.RDV = Nothing
                    End If

            End Select


        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the text before the first space, or the whole name when there is none. For example,
    ''' "Ann Lee" gives "Ann", and a leading space gives an empty string. No return type is
    ''' declared, so callers receive Object.
    ''' </summary>
    Private Shared Function GetFirstNameofUser(dname As String)
        Dim displayname As String = String.Empty
        If dname.Contains(" ") Then
            ' Name has space in between.
            Dim st() As String = dname.Split(" ")
            displayname = st(0)
        Else
            displayname = dname
        End If

        Return displayname
    End Function


    ''' <summary>
    ''' Forwards a typing notice to the recent-users list, but only while that tab is selected and
    ''' recent users are shown.
    ''' </summary>
    Private Shared Sub DisplayTypingMessage(msg As Message)
        Try
            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then
                Dim details As MessageTypeDetails = GetMessageTypeDetails(msg)
                Dim typer As String = String.Empty

                Select Case msg.Type
                    Case MessageType.Chat, MessageType.Offline
                        ' Chat and Offline messages name the typist from details.Key and exit when
                        ' the sender is us. MChat uses the sender resource and exits on our own
                        ' display name.
                        Dim typingUser As OM.User.UserInfo = OM.User.UserCollection.GetUser(UserID(details.Key))

                        If UserID(msg.From) = ExClient.Client().UserId Then Exit Sub
                        typer = typingUser.Name
                    Case MessageType.MChat
                        typer = msg.From.Resource
                        If typer = ExClient.Client().Displayname Then
                            Exit Sub
                        End If
                End Select
                

                ' Other message types reach here with typer still empty. The mobile attribute is
                ' passed along as a flag.
                frmUsers.ShowTypingmsginRecentTabOnChatClose(details.Key, typer, msg.Type, msg.HasAttribute("mobile"))
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
End Class
