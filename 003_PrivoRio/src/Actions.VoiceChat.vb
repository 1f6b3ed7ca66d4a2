' Dispatches incoming voice-call signalling messages to the chat windows they concern, choosing
' each action only from which attributes the message carries. Room P2P voice goes straight to
' ChatMaster. Group chats are keyed by the sender's bare JID and group voice chats by the "gkey"
' attribute. Any other groupvoicechat message is handled as a one-to-one call keyed by the peer's
' bare JID. Each branch fetches the window and its ExtendsChatArgs tag through ICHAT_TABS; the tag
' holds per-conversation call state (RDV, RDVC, VoiceChatTag, reqPanel, CallRequsers), while the
' shared flags CALLREQUEST, VOICECALL and VOICECALL_KEY track a ringing request and which
' conversation owns the active call.
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Security
Imports System.Security.Cryptography
Imports OM.Security.Cryptography
Imports OM.Packet.protocol.server
Imports OM.Packet.protocol
Imports OM.Packet
Imports OM.User
Imports OM.Packet.protocol.client
Imports OM.DB.core
Imports OM.Packet.protocol.iq.commands
Imports System.Data.SqlClient
Imports OM.Packet.protocol.iq.avatar
Imports OM.Client.xTLS
Imports OM.Packet.protocol.server.files
Imports OM.File
Imports System.Security.Cryptography.X509Certificates
Imports OM.Common

Partial Friend NotInheritable Class Actions
    ''' <summary>
    ''' Handles one incoming message. The outer Try logs any unexpected exception and drops the
    ''' message. The inner Try blocks let later attribute checks still run after an earlier one
    ''' fails.
    ''' </summary>
    Private Shared Sub Voicechat(ByVal msg As OM.Packet.protocol.client.Message)
        Try

            ' A "p2pv" attribute marks room P2P voice traffic, which ChatMaster handles entirely,
            ' so none of the type-based branches below ever see it.
            If msg.HasAttribute("p2pv") Then
                ChatMaster.HandleP2PRoomVoice(msg)
                Return
            End If

            Dim tag As ExtendsChatArgs
            Dim myGC As ChatMaster
            Dim ss As New OM.Packet.protocol.client.Message
            Select Case msg.Type
                Case MessageType.groupchat
                    ' Group chat windows are keyed by the room's bare JID, while the resource part
                    ' names the member who sent the message.
                    Dim g_key As String = msg.From.Bare
                    ' A message whose resource equals our own display name is treated as our own
                    ' and ignored, so this client never rings for a call it started.
                    If msg.From.Resource IsNot Nothing AndAlso msg.From.Resource.Equals(ExClient.Client.Displayname) Then
                        Exit Sub
                    End If
                    ' R=1 is an incoming call request that carries its channel key in K.
                    If msg.HasAttribute("R") AndAlso msg.GetAttribute("R").Equals("1") Then
                        ' A re-invite to a channel this client has just left is dropped, so
                        ' leaving a call does not immediately ring again.
                        If ChatMaster.RecentlyLeftP2PVoiceChannel(msg.GetAttribute("K")) Then
                            Func.LogData("VOICE-P2P room re-invite ignored (channel just left) channel=" & msg.GetAttribute("K"))
                            Exit Sub
                        End If
                        ' The invite is recorded against the room key before any window is opened
                        ' or shown.
                        ChatMaster.RememberP2PRoomInvite(g_key, msg)
                        ' With no window open for the room, one is created first: a chatroom form
                        ' when the message carries "chatroom", otherwise a group chat opened for
                        ' the member named in the resource.
                        If ICHAT_TABS.IsGroupChatFormExsits(g_key) = False Then
                            If msg.HasAttribute("chatroom") Then
                                ChatRoom.CreateChatRoomForm(ExClient.Client, msg, False)
                                myGC = ICHAT_TABS.GetGroupChatForm(g_key)
                                tag = ICHAT_TABS.GetExtendsArg(g_key)
                            Else
                                Dim key As Jid = UserCollection.GetUserByName(msg.From.Resource).JKey
                                myGC = ICHAT_TABS.OpenGroupChat(msg.From.BareJid, key)
                                tag = ICHAT_TABS.GetExtendsArg(g_key)
                            End If
                            ' The request prompt receives the channel key K and the sender's
                            ' resource as the caller's name.
                            myGC.ShowVideoVoiceRequest(tag, "voice", msg.GetAttribute("K"), msg, msg.From.Resource)
                        Else
                            myGC = ICHAT_TABS.GetGroupChatForm(g_key)
                            tag = ICHAT_TABS.GetExtendsArg(g_key)
                            myGC.ShowVideoVoiceRequest(tag, "voice", msg.GetAttribute("K"), msg, msg.From.Resource)
                        End If
                    End If

                    Try
                        ' C marks a cancelled or closed call. Once the tag is found, this block
                        ' always ends handling of the message, so the G check below is skipped.
                        If msg.HasAttribute("C") Then
                            myGC = ICHAT_TABS.GetGroupChatForm(g_key)
                            tag = ICHAT_TABS.GetExtendsArg(g_key)
                            If tag Is Nothing Then
                                Exit Sub
                            End If
                            If msg.HasAttribute("N") Then
                                ' N also tears down the voice session and resets the call button
                                ' image.
                                myGC.CloseRD(tag, "V")
                                myGC.ChangeVoicechatImage(tag)
                            End If

                            ' F carries text to show the user, with the sender's name appended.
                            If msg.HasAttribute("F") Then
                                MessageBox.Show(msg.GetAttribute("F") & " for " & msg.From.Resource)
                            End If


                            ' Ringing state is reset only when no voice connection exists and
                            ' CheckCallRequestUsersCount reports zero. If other invitees are still
                            ' pending, the request panel stays up.
                            If tag.RDVC Is Nothing AndAlso myGC.CheckCallRequestUsersCount(tag) = 0 Then
                                CALLREQUEST = False
                                myGC.StopRinging()
                                myGC.ClearCallingMessage(tag)
                                tag.reqPanel = False
                                tag.VoiceChatTag = ""
                                myGC.ToggleVoipNotification(tag, False)
                                myGC.reqPanel.Visible = False
                                myGC.ChangeVoicechatImage(tag)
                            End If
                            Exit Sub
                        End If
                    Catch ex As Exception
                        Func.LogData("Voicechat", ex)
                    End Try

                    Try
                        ' G ends a session. An open RDV connection is closed. Otherwise, N closes
                        ' the group's voice chat, first clearing a request that is still ringing.
                        ' Without N, only the video buttons are refreshed.
                        If msg.HasAttribute("G") Then
                            myGC = ICHAT_TABS.GetGroupChatForm(g_key)
                            tag = ICHAT_TABS.GetExtendsArg(g_key)
                            If tag Is Nothing Then
                                Exit Sub
                            End If
                            If tag.RDV IsNot Nothing Then
                                myGC.CloseRD(tag, "V")
                            Else
                                If msg.HasAttribute("N") Then
                                    If CALLREQUEST Then
                                        CALLREQUEST = False
                                        myGC.StopRinging()
                                        tag.reqPanel = False
                                        tag.VoiceChatTag = ""
                                        myGC.reqPanel.Visible = False
                                        myGC.ChangeVoicechatImage(tag)
                                        myGC.HideVoiceVideoRequestPanel(tag)
                                    End If
                                    myGC.CloseVoicechatinGC(tag)
                                Else
                                    myGC.Togglevideobuttons(tag, tag.VoiceChatTag, "V", False)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        Func.LogData("Voicechat", ex)
                    End Try

                Case MessageType.groupvoicechat
                    ' A gkey attribute routes the message to the group window named by gkey rather
                    ' than by the sender.
                    If msg.HasAttribute("gkey") Then
                        Try
                            If msg.HasAttribute("R") AndAlso msg.GetAttribute("R").Equals("1") Then
                                Dim g_key As String = msg.GetAttribute("gkey")
                                ' The caller's user id is read before From is overwritten with the
                                ' group JID, because the prompt later needs the caller's name.
                                Dim user_id As Integer = UserID(msg.From)
                                ' From is replaced so that the stored invite and the window lookup
                                ' both use the group's bare JID.
                                msg.From = New Jid(msg.GetAttribute("gkey"))
                                g_key = msg.From.Bare
                                If ChatMaster.RecentlyLeftP2PVoiceChannel(msg.GetAttribute("K")) Then
                                    Func.LogData("VOICE-P2P room re-invite ignored (channel just left) channel=" & msg.GetAttribute("K"))
                                    Exit Sub
                                End If
                                ChatMaster.RememberP2PRoomInvite(g_key, msg)
                                If ICHAT_TABS.IsGroupChatFormExsits(g_key) = False Then
                                    If msg.HasAttribute("chatroom") Then
                                        ChatRoom.CreateChatRoomForm(ExClient.Client, msg, False)
                                        myGC = ICHAT_TABS.GetGroupChatForm(g_key)
                                        tag = ICHAT_TABS.GetExtendsArg(g_key)
                                    Else
                                        ToDoTask.DoTask(g_key)
                                        myGC = ICHAT_TABS.GetGroupChatForm(g_key)
                                        tag = ICHAT_TABS.GetExtendsArg(g_key)
                                    End If
                                    myGC.ShowVideoVoiceRequest(tag, "voice", msg.GetAttribute("K"), msg, UserCollection.GetUser(user_id).Name)
                                Else
                                    myGC = ICHAT_TABS.GetGroupChatForm(g_key)
                                    tag = ICHAT_TABS.GetExtendsArg(g_key)
                                    ' With an existing window, a new request is ignored while any
                                    ' request is ringing or while this group already has a
                                    ' VoiceChatTag, for example "G" during a connected call.
                                    If CALLREQUEST OrElse Not tag.VoiceChatTag.Equals("") Then
                                        Exit Sub
                                    End If

                                    myGC.ShowVideoVoiceRequest(tag, "voice", msg.GetAttribute("K"), msg, UserCollection.GetUser(user_id).Name)
                                End If
                            End If
                        Catch ex As Exception
                            Func.LogData("Voicechat", ex)
                        End Try

                        Try
                            ' G closes an open RDV session. Otherwise, N closes the group's voice
                            ' chat, and without N only the call image is refreshed.
                            If msg.HasAttribute("G") Then
                                Dim g_key As String = msg.GetAttribute("gkey")
                                myGC = ICHAT_TABS.GetGroupChatForm(g_key)
                                tag = ICHAT_TABS.GetExtendsArg(g_key)
                                If tag IsNot Nothing Then
                                    If tag.RDV IsNot Nothing Then
                                        myGC.CloseRD(tag, "V")
                                    Else
                                        If msg.HasAttribute("N") Then
                                            myGC.CloseVoicechatinGC(tag)
                                        Else
                                            myGC.ChangeVoicechatImage(tag)
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            Func.LogData("Voicechat", ex)
                        End Try
                        Try
                            ' C closes the voice session and stops the request timer. A failure
                            ' here is logged, and the A checks below still run.
                            If msg.HasAttribute("C") Then
                                Dim g_key As String = msg.GetAttribute("gkey")
                                Dim mGC As ChatMaster = ICHAT_TABS.GetGroupChatForm(g_key)
                                tag = ICHAT_TABS.GetExtendsArg(g_key)
                                mGC.CloseRD(tag, "V")
                                mGC.StopVoiceRequestTimer()
                                If msg.HasAttribute("F") Then
                                    MessageBox.Show(msg.GetAttribute("F") & " For " & UserCollection.GetUser(UserID(msg.From)).Name)
                                End If
                            End If
                        Catch ex As Exception
                            Func.LogData("Voicechat", ex)
                        End Try


                        ' A=0 is a decline from one invitee. We send the declined-call message and
                        ' remove that user from CallRequsers. The ringing UI is reset only when no
                        ' call is connected and CheckCallRequestUsersCount reaches zero.
                        If msg.HasAttribute("A") AndAlso msg.GetAttribute("A").Equals("0") Then
                            Dim g_key As String = msg.GetAttribute("gkey")
                            Dim mGC As ChatMaster = ICHAT_TABS.GetGroupChatForm(g_key)
                            tag = ICHAT_TABS.GetExtendsArg(g_key)
                            If tag Is Nothing Then
                                Exit Sub
                            End If
                            ' The message is sent under the local user's name, taken from To, and
                            ' keyed by the sender's bare JID.
                            mGC.SendVoiceVideocallMessage(False, UserCollection.GetUser(UserID(msg.To)).Name, False, msg.From.Bare)
                            Dim decliner As LUser = UserCollection.GetUser(UserID(msg.From))
                            ' A decliner unknown to UserCollection leaves CallRequsers unchanged.
                            If decliner IsNot Nothing Then tag.CallRequsers.Remove(decliner.Name)
                            If tag.RDVC Is Nothing AndAlso mGC.CheckCallRequestUsersCount(tag) = 0 Then
                                CALLREQUEST = False
                                mGC.StopRinging()
                                tag.reqPanel = False
                                mGC.reqPanel.Visible = False
                                mGC.ToggleVoipNotification(tag, False)
                                mGC.StopVoiceRequestTimer()
                                mGC.ChangeVoicechatImage(tag)
                                mGC.GreyIconCmd(tag, UserID(msg.From), "voice")
                            End If
                        ElseIf msg.HasAttribute("A") AndAlso msg.GetAttribute("A").Equals("1") Then
                            'startvoice
                            If CALLREQUEST Then
                                ' An accept starts the call only while this client still has a
                                ' request outstanding. A late or duplicate accept after
                                ' CALLREQUEST was cleared does nothing.
                                CALLREQUEST = False
                                Dim g_key As String = msg.GetAttribute("gkey")
                                Dim mGC As ChatMaster = ICHAT_TABS.GetGroupChatForm(g_key)
                                tag = ICHAT_TABS.GetExtendsArg(g_key)
                                If tag Is Nothing Then
                                    Exit Sub
                                End If
                                ' VOICECALL and VOICECALL_KEY record that the active call belongs
                                ' to this group.
                                VOICECALL = True
                                VOICECALL_KEY = g_key
                                tag.CallStartTime = Now.ToLocalTime
                                mGC.StopVoiceRequestTimer()
                                mGC.ChangeVoicechatImage(tag, "G")
                                mGC.AddMuteMicIcon(tag, True)
                                ' A connection is set up only if none exists. ChatMaster first
                                ' tries to attach P2P room voice. Only when that returns False
                                ' does the new RemoteDesktop connect to the VoIP server using
                                ' channel K.
                                If tag.RDVC Is Nothing Then
                                    mGC.StopRinging()
                                    tag.RDVC = New OM.RD.RemoteDesktop
                                    Dim is_voip_room As Boolean = False
                                    ' The flag tells ConnectToServer whether the conversation is a
                                    ' group or a chatroom.
                                    If tag.IsGroupChat OrElse tag.IsChatRoom Then is_voip_room = True
                                    If Not mGC.AttachP2PRoomVoice(tag) Then tag.RDVC.ConnectToServer(IS_SSL_VOIP_SERVER, ExClient.Client.ServerIP, True, ExClient.Client.Displayname, UserCollection.GetUser(UserID(msg.From.Bare)).Name, msg.GetAttribute("K"), False, False, True, Nothing, is_voip_room, 0, False, Is_Above_1_9_22_Server)
                                    mGC.ADDRDVChandler(tag)
                                    mGC.RDPopupInPopupView(tag)
                                End If
                            End If
                        End If
                        ' Every gkey message stops here. The code below only sees groupvoicechat
                        ' messages without gkey, and handles them as one-to-one calls keyed by the
                        ' peer's bare JID.
                        Exit Sub
                    End If
                    Try
                        ' G closes the voice session in the sender's one-to-one window.
                        If msg.HasAttribute("G") Then
                            Dim mChat As frmChat = Nothing
                            Dim other As String = msg.From.Bare
                            If ICHAT_TABS.IsChatFormExsits(other) Then
                                mChat = ICHAT_TABS.GetChatForm(other)
                            End If
                            tag = ICHAT_TABS.GetExtendsArg(other)
                            mChat.CloseRD(tag, "V")
                        End If
                    Catch ex As Exception
                        Func.LogData("Voicechat", ex)
                    End Try

                    ' R=1 is an incoming one-to-one voice offer with channel K.
                    If msg.HasAttribute("R") AndAlso msg.GetAttribute("R").Equals("1") Then
                        Dim other As String = msg.From.Bare
                        ' When the offer carries pairid, ClaimVoiceRing decides whether this
                        ' message may ring. If it returns False because a paired request from the
                        ' same peer is already ringing, this duplicate is logged and ignored, so
                        ' the user sees a single prompt.
                        If msg.HasAttribute("pairid") AndAlso Not ChatMaster.ClaimVoiceRing(other, msg.GetAttribute("pairid")) Then
                            Func.LogData("VOICE-P2P cmd 56 request from " & other & " ignored (paired cmd 157 ring already ringing)")
                            Exit Sub
                        End If
                        ' The offer is stored against the peer before any window shows it.
                        ChatMaster.RememberP2PVoiceOffer(other, msg)
                        ' If the conversation is closed, it is opened with this message so the
                        ' prompt has a window. If it is already open, its prompt is shown and
                        ' ChangeChatWindowState is applied.
                        If ICHAT_TABS.IsChatFormExsits(other) = False Then
                            Dim chatf As frmChat = ICHAT_TABS.OpenChatWindow(UserCollection.GetUser(UserID(msg.From.Bare)), msg)
                            tag = ICHAT_TABS.GetExtendsArg(other)
                            chatf.ShowVideoVoiceRequest(tag, "voice", msg.GetAttribute("K"), msg, "")
                        Else
                            Dim mChat As frmChat = ICHAT_TABS.GetChatForm(other)
                            tag = ICHAT_TABS.GetExtendsArg(other)
                            mChat.ShowVideoVoiceRequest(tag, "voice", msg.GetAttribute("K"), msg, "")
                            mChat.ChangeChatWindowState(tag)
                        End If
                    End If
                    If msg.HasAttribute("A") Then
                        ' A=0 means the peer declined, so any P2P state held for the peer is
                        ' dropped first.
                        If msg.GetAttribute("A").Equals("0") Then
                            Dim mChat As frmChat = Nothing
                            Dim other As String = msg.From.Bare
                            ChatMaster.DropP2PVoice(other)
                            If ICHAT_TABS.IsChatFormExsits(other) Then
                                mChat = ICHAT_TABS.GetChatForm(other)
                            End If
                            ' If no window is open for the peer but a request is ringing, the
                            ' CALLREQUEST_KEY window is reset instead. Otherwise the peer's window
                            ' is reset and the declined-call message is sent under the local
                            ' user's name.
                            If mChat Is Nothing AndAlso CALLREQUEST Then
                                mChat = ICHAT_TABS.GetChatForm(CALLREQUEST_KEY)
                                tag = ICHAT_TABS.GetExtendsArg(CALLREQUEST_KEY)
                                mChat.ChangeVoicechatImage(tag)
                                mChat.HideVoiceVideoRequestPanel(tag)
                            Else
                                tag = ICHAT_TABS.GetExtendsArg(other)
                                If tag Is Nothing Then
                                    Exit Sub
                                End If
                                mChat.ChangeVoicechatImage(tag)
                                mChat.HideVoiceVideoRequestPanel(tag)
                                mChat.SendVoiceVideocallMessage(False, UserCollection.GetUser(UserID(msg.To.Bare)).Name, False, other)
                            End If
                            ' The request timer is stopped in whichever window was chosen above.
                            mChat.StopVoiceRequestTimer()
                        ElseIf msg.GetAttribute("A").Equals("1") Then
                            Dim mChat As frmChat = Nothing
                            Dim other As String = msg.From.Bare
                            If ICHAT_TABS.IsChatFormExsits(other) Then
                                mChat = ICHAT_TABS.GetChatForm(other)
                            End If
                            tag = ICHAT_TABS.GetExtendsArg(other)
                            If tag Is Nothing Then
                                Exit Sub
                            End If
                            ' An accept is honoured only while a request is ringing or the
                            ' conversation already has a VoiceChatTag. For example,
                            ' CALLREQUEST=False with VoiceChatTag="" exits, while VoiceChatTag="G"
                            ' continues.
                            If CALLREQUEST = False Then
                                If tag.VoiceChatTag Is Nothing OrElse tag.VoiceChatTag = "" Then
                                    Exit Sub
                                End If
                            End If
                            CALLREQUEST = False
                            If mChat Is Nothing Then Exit Sub
                            tag.CallStartTime = Now.ToLocalTime
                            VOICECALL = True
                            VOICECALL_KEY = other
                            ' The button image changes only when this window's current target is
                            ' the peer. Otherwise only the tag is set to "G".
                            If mChat._sendKey.Bare.Equals(other) Then
                                mChat.ChangeVoicechatImage(tag, "G")
                            Else
                                tag.VoiceChatTag = "G"
                            End If
                            mChat.StopRinging()
                            mChat.StopVoiceRequestTimer()
                            ' A second accept finds the call already connected and keeps it.
                            If tag.RDVC Is Nothing OrElse Not tag.RDVC.Voicechat Then
                                tag.RDVC = New OM.RD.RemoteDesktop
                                ' Handlers are attached to the fresh RemoteDesktop before it
                                ' connects.
                                mChat.ADDRDVChandler(tag)
                                Dim is_voip_room As Boolean = False
                                If tag.IsGroupChat OrElse tag.IsChatRoom Then is_voip_room = True
                                ' A one-to-one call first tries a direct P2P link as caller.
                                ' Because OrElse short-circuits, groups and chatrooms skip that
                                ' attempt. Both they and a failed P2P start fall back to the VoIP
                                ' server with channel K.
                                If is_voip_room OrElse Not mChat.StartP2PVoiceAsCaller(tag, msg, UserCollection.GetUser(UserID(msg.From.Bare)).Name) Then
                                    tag.RDVC.ConnectToServer(IS_SSL_VOIP_SERVER, ExClient.Client.ServerIP, True, ExClient.Client.Displayname, UserCollection.GetUser(UserID(msg.From.Bare)).Name, msg.GetAttribute("K"), False, False, True, Nothing, is_voip_room, 0, False, Is_Above_1_9_22_Server)
                                End If
                                mChat.RDPopupInPopupView(tag)
                            End If
                        End If
                    End If
                    ' C means the peer ended the call or the request.
                    If msg.HasAttribute("C") Then
                        Dim mChat As frmChat = Nothing
                        Dim other As String = msg.From.Bare
                        If ICHAT_TABS.IsChatFormExsits(other) Then
                            mChat = ICHAT_TABS.GetChatForm(other)
                        End If
                        tag = ICHAT_TABS.GetExtendsArg(other)
                        If tag Is Nothing Then
                            Exit Sub
                        End If
                        Dim isroom As Boolean = False
                        ' The tag is checked before CloseRD runs. Only a call marked "G", which
                        ' happens on accept, sends the call-ended message below.
                        If tag.VoiceChatTag.Equals("G") Then
                            isroom = True
                        End If
                        mChat.CloseRD(tag, "V")
                        mChat.ChangeVoicechatImage(tag)
                        If isroom = True Then
                            mChat.SendVoiceVideocallMessage(True, UserCollection.GetUser(UserID(msg.To.Bare)).Name, False, other)
                        End If
                        mChat.HideRequestcall(tag)
                        mChat.CloseSystemTrayCallalert()
                        ' VOICECALL is cleared here, but VOICECALL_KEY keeps its last value.
                        VOICECALL = False
                        If msg.HasAttribute("F") Then
                            MessageBox.Show(msg.GetAttribute("F") & " For " & UserCollection.GetUser(UserID(msg.From.Bare)).Name)
                        End If

                    End If

            End Select
        Catch ex As Exception
            ' Any exception not caught by an inner block ends handling of the message and is
            ' logged under "Voicechat".
            Func.LogData("Voicechat", ex)
        End Try

    End Sub
End Class
