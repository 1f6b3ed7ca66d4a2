' Handles incoming video-call signals and typing notices for group chats, group-key calls and
' one-to-one chats. VideoChat finds or opens the matching chat form and its ExtendsChatArgs, then
' drives the ringing, the request timer, the video buttons and the RemoteDesktop session kept in
' pmarg.RDV. It updates the shared CALLREQUEST, VIDEOCALL and VOICECALL_KEY flags so that other
' handlers can see whether a call is pending or active. DisplayTypingMessage sends typing notices
' to the recent-users tab, and GetFirstNameofUser trims a display name to its first word.
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Common
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Runtime.CompilerServices
Imports OM.DragDrop
Imports System.Collections.Generic
Imports OM.Snip
Imports OM.Plugin
Imports OM.ChatCommands


Partial Class Actions
    ''' <summary>
    ''' Handles one incoming video-call signal. Branches go by msg.Type and then by attributes:
    ''' "R"="1" shows a request, "A"="0" or "1" handles a reject or accept, and "C" ends the
    ''' call. Any failure (unknown user, missing form) drops the rest of the signal, and the
    ''' outer Catch logs it.
    ''' </summary>
    Private Shared Sub VideoChat(ByVal msg As Message)
        ' The outer Try logs errors through Func.LogData. The inner Try blocks below swallow their
        ' own errors so the next attribute check on the same message still runs.
        Try
            Dim element As New Message
            Dim pmform As ChatMaster
            Dim pmarg As ExtendsChatArgs
            ' Message types other than GROUP_CHAT and RDP_REQ match no Case and are ignored
            ' without any action.
            Select Case msg.Type
                Case MessageType.GROUP_CHAT
                    ' This suppresses echoes. A message with "G" names its sender in the "sname"
                    ' attribute, and any other message names the sender in the From resource. A
                    ' match with the local display name means the local user sent it, so nothing
                    ' is done.
                    If msg.HasAttribute("G") Then
                        If msg.GetAttribute("sname").Equals(ExClient.Client.Displayname) Then
                            Exit Sub
                        End If

                    Else
                        If (CType(msg, XElement).From.Resource.Equals(ExClient.Client.Displayname)) Then
                            Exit Sub
                        End If

                    End If

                    If msg.HasAttribute("R") Then
                        If msg.GetAttribute("R").Equals("1") Then
                            Dim from As String = CType(msg, XElement).From.Bare
                            ' If no group form exists for the sender's bare JID, one is created. A
                            ' "chatroom" attribute builds a chat-room form; otherwise a group chat
                            ' opens with the sender resolved by display name.
                            If Not ICHAT_TABS.IsGroupChatFormExsits(from) Then
                                If msg.HasAttribute("chatroom") Then
                                    ChatRoom.CreateChatRoomForm(ExClient.Client, msg, False)

                                    pmform = ICHAT_TABS.GetGroupChatForm(from)
                                    pmarg = ICHAT_TABS.GetExtendsArg(from)
                                Else

                                    ' GetUserByName resolves the resource, which is a display
                                    ' name. An unknown name makes .JKey throw, and the outer Catch
                                    ' ends the handling.
                                    Dim frmtojid As Jid = UserCollection.GetUserByName(CType(msg, XElement).From.Resource).JKey
                                    pmform = ICHAT_TABS.OpenGroupChat(CType(msg, XElement).From.BareJid, frmtojid, False, False, False, True, "", False, "", "", "", "", "", "", False, 0L)

                                    pmarg = ICHAT_TABS.GetExtendsArg(from)

                                End If
                            Else

                                pmform = ICHAT_TABS.GetGroupChatForm(from)
                                pmarg = ICHAT_TABS.GetExtendsArg(from)

                            End If

                            ' The request is shown only when no call request is pending and this
                            ' tab has no voice chat tag. When the user is busy, Exit Sub also
                            ' skips any "C" or "G" attribute on the same message.
                            If (Not CALLREQUEST) AndAlso pmarg.VoiceChatTag.Equals("") Then
                                pmform.ShowVideoVoiceRequest(pmarg, "video", msg.GetAttribute("K"), msg, CType(msg, XElement).From.Resource)
                            Else
                                Exit Sub
                            End If

                        End If

                    End If

                    Try

                        If msg.HasAttribute("C") Then
                            Dim from As String = CType(msg, XElement).From.Bare
                            pmform = ICHAT_TABS.GetGroupChatForm(from)
                            pmarg = ICHAT_TABS.GetExtendsArg(from)
                            ' The session is closed with "E" before RDV is cleared. An accept
                            ' handler builds a new RemoteDesktop only when RDV Is Nothing, so
                            ' clearing it lets a later call connect again.
                            pmform.CloseRD(pmarg, "E", "", False, False)
                            pmarg.RDV = Nothing
                            pmform.CloseSystemTrayCallalert()
                            pmform.StopRinging()
                        End If
                    Catch ex As Exception
                    End Try

                    Try
                        If msg.HasAttribute("G") Then
                            Dim fromjid As String = CType(msg, XElement).From.Bare
                            pmform = ICHAT_TABS.GetGroupChatForm(fromjid)
                            pmarg = ICHAT_TABS.GetExtendsArg(fromjid)

                            ' Any open session is closed first. "N" then closes video inside the
                            ' group chat, and without "N" the buttons are reset using the tab's
                            ' current VideoChatTag.
                            If pmarg.RDV IsNot Nothing Then
                                pmform.CloseRD(pmarg, "E", "", False, False)

                            End If

                            If msg.HasAttribute("N") Then
                                pmform.CloseVideochatinGC(pmarg)
                            Else
                                pmform.Togglevideobuttons(pmarg, pmarg.VideoChatTag, "E", False)

                            End If

                        End If

                    Catch ex As Exception
                    End Try
                Case MessageType.RDP_REQ
                    ' A "gkey" attribute marks a call keyed to a group. Without it, the call is
                    ' handled as a one-to-one chat in the Else part.
                    If msg.HasAttribute("gkey") Then
                        Try
                            If msg.HasAttribute("R") Then
                                If msg.GetAttribute("R").Equals("1") Then
                                    Dim fromjid As String = msg.GetAttribute("gkey")
                                    ' The sender's ID must be read before the next line replaces
                                    ' From with the group key. Afterwards From points to the group
                                    ' and the sender's identity is gone.
                                    Dim senderId As Integer = CInt(Modcommon.UserID(CType(msg, XElement).From))
                                    ' From is rewritten so that form lookup and CreateChatRoomForm
                                    ' use the group key. The msg passed on to
                                    ' ShowVideoVoiceRequest also carries this rewritten From.
                                    CType(msg, XElement).From = New Jid(msg.GetAttribute("gkey"))
                                    fromjid = CType(msg, XElement).From.Bare
                                    If Not ICHAT_TABS.IsGroupChatFormExsits(fromjid) Then
                                        If msg.HasAttribute("chatroom") Then
                                            ChatRoom.CreateChatRoomForm(ExClient.Client, msg, False)

                                            pmform = ICHAT_TABS.GetGroupChatForm(fromjid)
                                            pmarg = ICHAT_TABS.GetExtendsArg(fromjid)
                                        Else

                                            ToDoTask.DoTask(fromjid)
                                            pmform = ICHAT_TABS.GetGroupChatForm(fromjid)
                                            pmarg = ICHAT_TABS.GetExtendsArg(fromjid)

                                        End If
                                    Else

                                        pmform = ICHAT_TABS.GetGroupChatForm(fromjid)
                                        pmarg = ICHAT_TABS.GetExtendsArg(fromjid)

                                    End If

                                    ' The caller's name comes from the senderId saved earlier. If
                                    ' GetUser returns Nothing, the inner Catch drops only this
                                    ' request part.
                                    pmform.ShowVideoVoiceRequest(pmarg, "video", msg.GetAttribute("K"), msg, UserCollection.GetUser(senderId).Name)

                                End If

                            End If

                        Catch ex As Exception
                        End Try


                        Try
                            If msg.HasAttribute("G") Then
                                Dim fromjid As String = msg.GetAttribute("gkey")
                                pmform = ICHAT_TABS.GetGroupChatForm(fromjid)
                                pmarg = ICHAT_TABS.GetExtendsArg(fromjid)
                                ' Unlike the GROUP_CHAT path, an open session here is only closed,
                                ' and the "N" and toggle handling is skipped. An empty
                                ' VideoChatTag is replaced by "R" when the buttons are toggled.
                                If pmarg.RDV IsNot Nothing Then
                                    pmform.CloseRD(pmarg, "E", "", False, False)
                                Else
                                    If msg.HasAttribute("N") Then
                                        pmform.CloseVideochatinGC(pmarg)
                                    Else
                                        If pmarg.VideoChatTag.Equals("") Then
                                            pmform.Togglevideobuttons(pmarg, "R", "E", False)
                                        Else
                                            pmform.Togglevideobuttons(pmarg, pmarg.VideoChatTag, "E", False)
                                        End If
                                    End If
                                End If

                            End If

                        Catch ex As Exception
                        End Try

                        Try
                            If msg.HasAttribute("C") Then
                                Dim fromjid As String = msg.GetAttribute("gkey")
                                pmform = ICHAT_TABS.GetGroupChatForm(fromjid)
                                pmarg = ICHAT_TABS.GetExtendsArg(fromjid)
                                ' "M" marks an over-limit video conference. The video action is
                                ' reversed through Video_click and the limit message is shown;
                                ' otherwise the session is torn down and VIDEOCALL is reset.
                                If msg.HasAttribute("M") Then
                                    pmform.Video_click(pmarg)
                                    MessageBox.Show(Modcommon.ChangeLanguageForText("For Video Conference Call, maximum 9 members only"))
                                Else
                                    pmform.CloseRD(pmarg, "E", "", False, False)
                                    pmarg.RDV = Nothing
                                    pmform.StopVoiceRequestTimer()
                                    VIDEOCALL = False
                                    pmform.StopRinging()
                                End If

                            End If

                        Catch ex As Exception
                        End Try

                        ' "0" means a member declined. The decliner is removed from CallRequsers,
                        ' and the request ends only when no session is running and nobody is left.
                        ' For example, if three members are called and two decline, the count is 1
                        ' and ringing goes on; the third decline makes it 0 and everything resets.
                        If msg.GetAttribute("A").Equals("0") Then
                            Dim fromjid As String = msg.GetAttribute("gkey")
                            pmform = ICHAT_TABS.GetGroupChatForm(fromjid)
                            pmarg = ICHAT_TABS.GetExtendsArg(fromjid)
                            pmform.SendVoiceVideocallMessage(False, UserCollection.GetUser(CInt(Modcommon.UserID(CType(msg, XElement).To))).Name, False, CType(msg, XElement).From.Bare)
                            Dim decliner As LUser = UserCollection.GetUser(CInt(Modcommon.UserID(CType(msg, XElement).From)))
                            If decliner IsNot Nothing Then pmarg.CallRequsers.Remove(decliner.Name)


                            If pmarg.RDV Is Nothing Then
                                If pmarg.CallRequsers.Count = 0 Then
                                    CALLREQUEST = False

                                    pmform.Togglevideobuttons(pmarg, pmarg.VideoChatTag, "E", False)

                                    pmform.StopRinging()

                                    pmform.StopVoiceRequestTimer()

                                    pmform.GreyIconCmd(pmarg, CInt(Modcommon.UserID(CType(msg, XElement).From)), "video")
                                End If
                            End If
                        ElseIf msg.GetAttribute("A").Equals("1") Then
                            ' "1" means a member accepted. The pending flag is cleared, the start
                            ' time is stored, and VIDEOCALL plus VOICECALL_KEY (the group key)
                            ' mark this call as the active one for the whole client.
                            CALLREQUEST = False
                            Dim fromjid As String = msg.GetAttribute("gkey")
                            pmform = ICHAT_TABS.GetGroupChatForm(fromjid)
                            pmarg = ICHAT_TABS.GetExtendsArg(fromjid)

                            pmarg.CallStartTime = Now.ToLocalTime()

                            pmform.ChangeVideochatImage(pmarg, "G", False, False)
                            pmform.AddMuteMicIcon(pmarg, True)

                            pmform.StopRinging()
                            pmform.StopVoiceRequestTimer()
                            VIDEOCALL = True
                            VOICECALL_KEY = fromjid


                            ' The session is created and connected only once. A second member's
                            ' accept finds RDV already set and reuses the same connection.
                            If pmarg.RDV Is Nothing Then

                                pmarg.RDV = New OM.RD.RemoteDesktop

                                pmform.ADDRDVhandler(pmarg)
                                Dim roomusercount As Int16 = CShort(ICHAT_TABS.GetGroupUserCount(pmform, pmarg))


                                ' The group call differs from the one-to-one connect below only in
                                ' passing True and the room's member count, instead of False and
                                ' 0. The "K" attribute is passed through as the call key.
                                pmarg.RDV.ConnectToServer(Modcommon.IS_SSL_VOIP_SERVER, ExClient.Client.ServerIP, True, ExClient.Client.Displayname, UserCollection.GetUser(CInt(Modcommon.UserID(CType(msg, XElement).From.Bare))).Name, msg.GetAttribute("K"), False, True, False, IntPtr.Zero, True, CInt(roomusercount), False, Modcommon.Is_Above_1_9_22_Server())

                            End If

                        End If

                    Else
                        ' This is the one-to-one path. A missing chat window is opened for the
                        ' sender, and an existing one has its window state changed. The request is
                        ' then shown with an empty caller name.
                        If msg.HasAttribute("R") Then
                            If msg.GetAttribute("R").Equals("1") Then
                                Dim from As String = CType(msg, XElement).From.Bare
                                Dim pmform1 As ChatMaster
                                If Not ICHAT_TABS.IsChatFormExsits(from) Then
                                    pmform1 = ICHAT_TABS.OpenChatWindow(UserCollection.GetUser(CInt(Modcommon.UserID(CType(msg, XElement).From.Bare))), msg, True, False, False, False, False, False, False)
                                    pmarg = ICHAT_TABS.GetExtendsArg(from)
                                Else

                                    pmform1 = ICHAT_TABS.GetChatForm(from)
                                    pmarg = ICHAT_TABS.GetExtendsArg(from)
                                    pmform1.ChangeChatWindowState(pmarg, Nothing)

                                End If
                                pmform1.ShowVideoVoiceRequest(pmarg, "video", msg.GetAttribute("K"), msg, "")
                            End If
                        End If

                        If msg.HasAttribute("A") Then
                            ' A decline is acted on only when the chat form exists; otherwise the
                            ' handler leaves. The decline is sent through
                            ' SendVoiceVideocallMessage, and then the buttons, image, ringing and
                            ' timer are reset.
                            If msg.GetAttribute("A").Equals("0") Then
                                CALLREQUEST = False
                                Dim from As String = CType(msg, XElement).From.Bare
                                If ICHAT_TABS.IsChatFormExsits(from) Then
                                    pmform = ICHAT_TABS.GetChatForm(from)
                                Else
                                    Exit Sub
                                End If
                                pmarg = ICHAT_TABS.GetExtendsArg(from)
                                pmform.SendVoiceVideocallMessage(False, UserCollection.GetUser(CInt(Modcommon.UserID(CType(msg, XElement).To.Bare))).Name, False, from)

                                pmform.Togglevideobuttons(pmarg, pmarg.VideoChatTag, "E", False)

                                pmform.ChangeVideochatImage(pmarg, "", False, False)

                                pmform.StopRinging()

                                pmform.StopVoiceRequestTimer()
                            ElseIf msg.GetAttribute("A").Equals("1") Then
                                CALLREQUEST = False
                                Dim from As String = CType(msg, XElement).From.Bare
                                Dim pmform1 As ChatMaster = Nothing
                                If ICHAT_TABS.IsChatFormExsits(from) Then
                                    pmform1 = ICHAT_TABS.GetChatForm(from)
                                Else
                                    Exit Sub
                                End If
                                pmarg = ICHAT_TABS.GetExtendsArg(from)
                                ' This guard stops work if GetChatForm returned Nothing for a form
                                ' reported as existing.
                                If pmform1 Is Nothing Then Exit Sub
                                VIDEOCALL = True
                                VOICECALL_KEY = from
                                pmform1.ChangeVideochatImage(pmarg, "G", False, False)
                                pmarg.CallStartTime = Now.ToLocalTime()

                                pmform1.StopRinging()

                                pmform1.StopVoiceRequestTimer()
                                ' As in the group path, a RemoteDesktop is built and connected
                                ' only when none is attached to this tab.
                                If pmarg.RDV Is Nothing Then

                                    pmarg.RDV = New OM.RD.RemoteDesktop

                                    pmform1.ADDRDVhandler(pmarg)
                                    pmarg.RDV.ConnectToServer(Modcommon.IS_SSL_VOIP_SERVER, ExClient.Client.ServerIP, True, ExClient.Client.Displayname, UserCollection.GetUser(CInt(Modcommon.UserID(CType(msg, XElement).From.Bare))).Name, msg.GetAttribute("K"), False, True, False, IntPtr.Zero, False, 0, False, Modcommon.Is_Above_1_9_22_Server())

                                End If
                            End If

                        End If

                        ' "C" ends a one-to-one call. The call message is sent with True only when
                        ' the tag is "G", and the buttons are toggled only for "R" or "G" tags.
                        ' RDV is cleared last so that CloseRD still sees the session it closes.
                        If msg.HasAttribute("C") Then
                            Dim from As String = CType(msg, XElement).From.Bare
                            Dim pmform1 As ChatMaster = ICHAT_TABS.GetChatForm(from)
                            pmarg = ICHAT_TABS.GetExtendsArg(from)
                            If pmarg.VideoChatTag.Equals("G") Then
                                pmform1.SendVoiceVideocallMessage(True, UserCollection.GetUser(CInt(Modcommon.UserID(CType(msg, XElement).To.Bare))).Name, False, from)

                            End If

                            pmform1.CloseRD(pmarg, "E", "", False, False)
                            pmform1.StopRinging()
                            pmform1.StopVoiceRequestTimer()
                            pmform1.VideoCloseInChat(pmarg)
                            pmform1.CloseSystemTrayCallalert()
                            If pmarg.VideoChatTag.Equals("R") OrElse pmarg.VideoChatTag.Equals("G") Then
                                pmform1.Togglevideobuttons(pmarg, pmarg.VideoChatTag, "E", False)
                            End If
                            pmarg.RDV = Nothing

                        End If

                    End If

            End Select

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the text before the first space, so "Ann Lee" gives "Ann" and "Ann" gives "Ann". A
    ''' leading space gives an empty string. A Nothing argument throws at Contains, and the
    ''' exception reaches the caller. The declared return type is Object, since none is given.
    ''' </summary>
    Private Shared Function GetFirstNameofUser(ByVal dname As String)
        Dim u As String = String.Empty
        If dname.Contains(" ") Then
            Dim tmp As String() = dname.Split(" "c)
            u = tmp(0)
        Else
            u = dname
        End If
        Return u
    End Function
    ''' <summary>
    ''' Typing notices are shown only while the recent tab is selected and recent users are
    ''' displayed; in every other case the message is ignored.
    ''' </summary>
    Private Shared Sub DisplayTypingMessage(ByVal msg As Message)
        Try

            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then
                Dim mtd As MessageTypeDetails = GetMessageTypeDetails(msg)
                Dim tmp As String = String.Empty
                Select Case msg.Type
                    Case MessageType.USER_CHAT, MessageType.ROOM_CHAT

                        ' The user is looked up from the message key before the self-check. An
                        ' unknown user makes usr.Name throw, and that error is logged.
                        Dim usr As User = UserCollection.GetUser(CInt(Modcommon.UserID(mtd.Key)))
                        If Modcommon.UserID(CType(msg, XElement).From) = ExClient.Client.UserId Then
                            Exit Sub
                        End If
                        tmp = usr.Name
                    Case MessageType.GROUP_CHAT
                        ' In group chat the sender is identified only by the From resource (the
                        ' display name), so the local user's own notices are skipped by comparing
                        ' names.
                        tmp = CType(msg, XElement).From.Resource
                        If tmp = ExClient.Client.Displayname Then
                            Exit Sub
                        End If

                End Select

                ' For message types not listed above, tmp stays empty but the notice is still
                ' passed on. The "mobile" attribute is passed as a flag for a mobile sender.
                My.Forms.frmUsers.ShowTypingmsginRecentTabOnChatClose(mtd.Key, tmp, msg.Type, msg.HasAttribute("mobile"))
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
