' Handles incoming remote desktop (screen sharing) signalling messages for both group chats and
' one-to-one chats. The message type picks the branch, and then the attributes pick the step: R
' opens a request in a tab, A carries an answer ("0" reject, "1" accept), D starts a sharing
' request, and C closes the session. Each chat's state lives in an ExtendsChatArgs looked up from
' ICHAT_TABS by key: the RD session, the pending CallRequsers, Dsender and Dchannel. Progress
' across chats is tracked in the shared flags REMOTEDESK, REMOTEDESK_KEY and CALLREQUEST. A chat
' form is opened or fetched before its arguments are read, and a new RD object is given to
' ADDRDhandler before ConnectToServer is called on it.
Imports OM.Common.Modcommon
Imports OM.Common.Func
Imports OM.Packet.protocol
Imports OM.Packet.protocol.iq.roster
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.chatstate
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports ICSharpCode.SharpZipLib.Tar
Imports ICSharpCode.SharpZipLib.Core

Partial Friend NotInheritable Class Actions

#Region "Receives"


    ''' <summary>
    ''' Processes one received message. Any exception thrown anywhere in the body is passed to
    ''' LogData, and the rest of that message is skipped.
    ''' </summary>
    Private Shared Sub RemoteDesktop(msg As client.Message)
        Dim P As ExtendsChatArgs
        Try
            ' The codec settings are copied into the shared setting before any branching, so they
            ' are stored even when the message is later ignored, such as our own group echo.
            If msg.HasAttribute("codecsettings") Then
                OM.Common.Modcommon.VOICE_CODEC_SETTINGS = msg.GetAttribute("codecsettings")
            End If
            Select Case msg.Type
                Case client.MessageType.GroupChat
                    ' A group message whose resource equals our own display name was sent by this
                    ' client, so it is dropped and the sender does not get its own request.
                    If msg.From.Resource.Equals(ExClient.Client.Displayname) Then
                        Exit Sub
                    End If

                    'Show in tabbed window
                    If msg.HasAttribute("R") AndAlso msg.GetAttribute("R").Equals("1") Then
                        Dim GroupName As String = msg.From.Bare


                        If Not Modcommon.ICHAT_TABS.IsGroupChatFormExsits(GroupName) Then
                            Dim GW As ChatMaster
                            ' With the chatroom attribute, the form is built as a chat room.
                            ' Otherwise a group chat is opened, using the Jid of the user whose
                            ' display name matches the sender's resource.
                            If msg.HasAttribute("chatroom") Then
                                ChatRoom.CreateChatRoomForm(ExClient.Client, msg, False)
                                GW = Modcommon.ICHAT_TABS.GetGroupChatForm(GroupName)
                                P = Modcommon.ICHAT_TABS.GetExtendsArg(msg.From.Bare)
                            Else
                                Dim BJ As OM.Packet.Jid = UserCollection.GetUserByName(msg.From.Resource).JKey
                                GW = Modcommon.ICHAT_TABS.OpenGroupChat(msg.From.BareJid, BJ, True, False, False, True, "", False, "", "", "", "", "", "", False, 0)
                                P = Modcommon.ICHAT_TABS.GetExtendsArg(msg.From.Bare)
                            End If
                            GW.ShowVideoVoiceRequest(P, "remotedesktop", msg.GetAttribute("K"), msg, msg.From.Resource)
                        Else
                            Dim GW As ChatMaster = Modcommon.ICHAT_TABS.GetGroupChatForm(GroupName)
                            P = Modcommon.ICHAT_TABS.GetExtendsArg(msg.From.Bare)
                            GW.ShowVideoVoiceRequest(P, "remotedesktop", msg.GetAttribute("K"), msg, msg.From.Resource)
                        End If
                        ' Records the requesting resource and the K value on the per-chat state
                        ' once the request is shown.
                        P.Dsender = msg.From.Resource
                        P.Dchannel = msg.GetAttribute("K")
                    End If

                    'Closing in tabbed window
                    If msg.HasAttribute("C") Then
                        Dim Gkey As String = msg.GetAttribute("gkey")
                        Dim FRM As ChatMaster = Modcommon.ICHAT_TABS.GetGroupChatForm(Gkey)
                        P = Modcommon.ICHAT_TABS.GetExtendsArg(msg.From.Bare)
                        If FRM IsNot Nothing Then
                            FRM.ChangeRemoteDesktopImage(P, "", False, False)
                            FRM.HideRequestcall(P)
                            FRM.CloseSystemTrayCallalert()
                            REMOTEDESK = False
                            FRM.CloseRD(P, "RD", "", False, False)
                            ' The buttons are reset only when the tag is "RE" and no session
                            ' object is left after CloseRD.
                            If P.remotedesktopTag.Equals("RE") Then
                                If P.RD Is Nothing Then
                                    FRM.Togglevideobuttons(P, "", "RD", False)
                                End If
                            End If
                        End If
                    End If

                Case client.MessageType.Chat
                    'Screen sharing request for group chats
                    If msg.GetAttribute("gkey") IsNot Nothing Then
                        If msg.GetAttribute("A") IsNot Nothing Then
                            ' Removes the responder from the pending list. The ringing and the
                            ' icon are reset only when no session exists and nobody is left
                            ' pending. For example, with two invitees, the first reject leaves a
                            ' count of 1 and ringing continues, and the second reject brings it to
                            ' 0 and stops it. While users are still pending, the method does not
                            ' exit and goes on to the later attribute checks.
                            If msg.GetAttribute("A").Equals("0") Then 'Reject Call 
                                Dim Gkey As String = msg.GetAttribute("gkey")
                                Dim GW As ChatMaster = Modcommon.ICHAT_TABS.GetGroupChatForm(Gkey)
                                P = Modcommon.ICHAT_TABS.GetExtendsArg(Gkey)
                                Dim RUSER As LUser = UserCollection.GetUser(CInt(UserID(msg.From)))
                                If RUSER IsNot Nothing Then
                                    P.CallRequsers.Remove(RUSER.Name)
                                End If
                                If P.RD Is Nothing Then
                                    If P.CallRequsers.Count = 0 Then
                                        CALLREQUEST = False
                                        GW.ChangeRemoteDesktopImage(P, "", False, False)
                                        GW.StopRinging()
                                        GW.StopVoiceRequestTimer()
                                        GW.GreyIconCmd(P, UserID(msg.From), "remotedesktop")
                                        Exit Sub
                                    End If
                                End If

                            ElseIf msg.GetAttribute("A").Equals("1") Then 'Accepted Call 
                                ' On acceptance, the pending flag is cleared, the start time is
                                ' stamped, and REMOTEDESK_KEY is set to the group key, which marks
                                ' this group as the active session.
                                CALLREQUEST = False
                                Dim Gkey As String = msg.GetAttribute("gkey")
                                Dim GW As ChatMaster = Modcommon.ICHAT_TABS.GetGroupChatForm(Gkey)
                                P = Modcommon.ICHAT_TABS.GetExtendsArg(Gkey)
                                P.CallStartTime = Now.ToLocalTime
                                GW.ChangeRemoteDesktopImage(P, "G", False, False)
                                GW.StopRinging()
                                GW.StopVoiceRequestTimer()
                                REMOTEDESK = True
                                REMOTEDESK_KEY = Gkey
                                ' An existing session object is not reconnected here, and the
                                ' message is not processed any further.
                                If P.RD Is Nothing Then
                                    ' The new session is stored in P before ADDRDhandler, so the
                                    ' form sees it. The third argument is True here, while the D
                                    ' branch below passes False.
                                    P.RD = New OM.RD.RemoteDesktop
                                    GW.ADDRDhandler(P)
                                    P.RD.ConnectToServer(IS_SSL_VOIP_SERVER, ExClient.Client.ServerIP, True, ExClient.Client.Displayname, "Group Chat", msg.GetAttribute("K"), True, False, False, IntPtr.Zero, True, 0, False, Is_Above_1_9_22_Server)
                                End If
                                Exit Sub
                            End If

                        End If

                    End If

                    'Send sharing request
                    If msg.HasAttribute("D") Then
                        Dim Gkey As String = msg.GetAttribute("gkey")
                        Dim UID As Integer = UserID(msg.From)
                        Dim GW As ChatMaster
                        ' Rewriting From to the gkey Jid makes the form lookup,
                        ' ChatRoom.CreateChatRoomForm and OpenGroupChat all work with the group
                        ' rather than the individual sender.
                        msg.From = New OM.Packet.Jid(msg.GetAttribute("gkey"))
                        Gkey = msg.From.Bare
                        If Not Modcommon.ICHAT_TABS.IsGroupChatFormExsits(Gkey) Then
                            If msg.HasAttribute("chatroom") Then
                                ChatRoom.CreateChatRoomForm(ExClient.Client, msg, False)
                                GW = Modcommon.ICHAT_TABS.GetGroupChatForm(Gkey)
                                P = Modcommon.ICHAT_TABS.GetExtendsArg(Gkey)
                            Else
                                Dim BJ As OM.Packet.Jid = UserCollection.GetUser(UID).JKey
                                GW =
                                    Modcommon.ICHAT_TABS.OpenGroupChat(msg.From.BareJid, BJ, True, False, False, True, "", False, "", "", "", "", "", "", False, 0)
                                P = Modcommon.ICHAT_TABS.GetExtendsArg(msg.From.Bare)
                            End If
                        Else
                            GW = Modcommon.ICHAT_TABS.GetGroupChatForm(Gkey)
                            P = Modcommon.ICHAT_TABS.GetExtendsArg(Gkey)
                        End If

                        ' A fresh session object is always assigned to P.RD here, whatever was
                        ' there before. It connects with the sender's name and the K value just
                        ' stored as Dsender and Dchannel.
                        GW.Togglevideobuttons(P, P.remotedesktopTag, "G", False)
                        P.Dsender = UserCollection.GetUser(UID).Name
                        P.Dchannel = msg.GetAttribute("K")
                        P.RD = New OM.RD.RemoteDesktop
                        GW.ADDRDhandler(P)


                        ' The flag is True for both group chats and chat rooms, and it is passed
                        ' as the eleventh ConnectToServer argument.
                        Dim ischatroom As Boolean = False
                        If P.IsGroupChat OrElse P.IsChatRoom Then
                            ischatroom = True
                        End If

                        P.RD.ConnectToServer(IS_SSL_VOIP_SERVER, ExClient.Client.ServerIP, False,
                                                   ExClient.Client.Displayname, P.Dsender, P.Dchannel, True, False, False, IntPtr.Zero, ischatroom, 0, False, Is_Above_1_9_22_Server)
                        Exit Sub
                    End If

                    'Show in tabbed window
                    If msg.HasAttribute("R") Then
                        If msg.GetAttribute("R").Equals("1") Then
                            Dim ChatName As String = msg.From.Bare
                            If Not Modcommon.ICHAT_TABS.IsChatFormExsits(ChatName) Then
                                ' The user is found from the numeric id taken from the sender's
                                ' bare address, and that user gets a new chat window.
                                Dim Chat As frmChat = Modcommon.ICHAT_TABS.OpenChatWindow(UserCollection.GetUser(CInt(UserID(msg.From.Bare))), msg, True, False, False, False, False, False, False)
                                P = Modcommon.ICHAT_TABS.GetExtendsArg(ChatName)
                                Chat.ShowVideoVoiceRequest(P, "remotedesktop", msg.GetAttribute("K"), msg, "")
                            Else
                                Dim Chat As frmChat = Modcommon.ICHAT_TABS.GetChatForm(ChatName)
                                P = Modcommon.ICHAT_TABS.GetExtendsArg(msg.From.Bare)
                                Chat.ShowVideoVoiceRequest(P, "remotedesktop", msg.GetAttribute("K"), msg, "")
                                Chat.ChangeChatWindowState(P, Nothing)
                            End If
                        End If
                    Else
                        'Screen sharing request reject
                        If msg.GetAttribute("A") IsNot Nothing AndAlso msg.GetAttribute("A").Equals("0") Then 'Reject 
                            Dim key As String = msg.From.Bare
                            Dim frm As ChatMaster = Nothing
                            If Modcommon.ICHAT_TABS.IsChatFormExsits(key) Then
                                frm = Modcommon.ICHAT_TABS.GetChatForm(key)
                            End If
                            P = Modcommon.ICHAT_TABS.GetExtendsArg(key)
                            If P Is Nothing Then
                                Exit Sub
                            End If

                            Dim USER As LUser = UserCollection.GetUser(CInt(UserID(msg.From)))
                            If USER IsNot Nothing Then
                                P.CallRequsers.Remove(USER.Name)
                            End If
                            ' The same rule as the group reject: the UI is reset and CALLREQUEST
                            ' cleared only when no session exists and the pending list is empty.
                            If P.RD Is Nothing Then
                                If P.CallRequsers.Count = 0 Then
                                    CALLREQUEST = False
                                    If frm IsNot Nothing Then
                                        frm.Togglevideobuttons(P, P.remotedesktopTag, "RD", False)
                                        frm.StopRinging()
                                        frm.StopVoiceRequestTimer()
                                        frm.GreyIconCmd(P, UserID(msg.From), "remotedesktop")
                                    End If
                                End If
                            End If

                        ElseIf msg.GetAttribute("A") IsNot Nothing AndAlso msg.GetAttribute("A").Equals("1") Then 'Accepted Call 
                            CALLREQUEST = False
                            Dim key As String = msg.From.Bare
                            Dim frm As ChatMaster = Nothing
                            If Modcommon.ICHAT_TABS.IsChatFormExsits(key) Then
                                frm = Modcommon.ICHAT_TABS.GetChatForm(key)
                            End If
                            P = Modcommon.ICHAT_TABS.GetExtendsArg(key)
                            If P Is Nothing Then
                                Exit Sub
                            End If
                            If frm Is Nothing Then
                                Exit Sub
                            End If
                            P.CallStartTime = Now.ToLocalTime
                            frm.ChangeRemoteDesktopImage(P, "G", False, False)
                            frm.StopRinging()
                            frm.StopVoiceRequestTimer()
                            REMOTEDESK = True
                            REMOTEDESK_KEY = key

                            ' These two checks exclude each other. An existing session connects
                            ' only when Senderr is False, with the thirteenth argument True. When
                            ' no session exists, a new one is created and connected with the
                            ' eleventh argument True. When Senderr is True, no connection is made.
                            If Not P.RD Is Nothing Then
                                If P.RD.Senderr = False Then
                                    P.RD.ConnectToServer(IS_SSL_VOIP_SERVER, ExClient.Client.ServerIP, True,
                                                           ExClient.Client.Displayname, UserCollection.GetUser(CInt(UserID(msg.From))).Name,
                                                           msg.GetAttribute("K"), True, False, False, IntPtr.Zero, False, 0, True, Is_Above_1_9_22_Server)
                                End If
                            End If


                            If P.RD Is Nothing Then
                                P.RD = New OM.RD.RemoteDesktop
                                frm.ADDRDhandler(P)
                                P.RD.ConnectToServer(IS_SSL_VOIP_SERVER, ExClient.Client.ServerIP, True,
                                                       ExClient.Client.Displayname, UserCollection.GetUser(CInt(UserID(msg.From))).Name,
                                                       msg.GetAttribute("K"), True, False, False, IntPtr.Zero, True, 0, False, Is_Above_1_9_22_Server)
                            End If
                            ' The image is set again after the connection attempt, with the same
                            ' arguments as before it.
                            frm.ChangeRemoteDesktopImage(P, "G", False, False)

                            'Closing Single chat
                        ElseIf msg.HasAttribute("C") Then
                            If msg.HasAttribute("gkey") Then
                                Dim Gkey As String = msg.GetAttribute("gkey")
                                Dim GW As ChatMaster = Nothing
                                If Modcommon.ICHAT_TABS.IsGroupChatFormExsits(Gkey) Then
                                    GW = Modcommon.ICHAT_TABS.GetGroupChatForm(Gkey)
                                End If
                                P = Modcommon.ICHAT_TABS.GetExtendsArg(Gkey)
                                If ExClient.Client.Displayname.Equals(UserCollection.GetUser(CInt(UserID(msg.From.Bare))).Name) Then
                                    GW.CloseRD(P, "RD", "", False, False)
                                    ' After closing, the group buttons are reset only when the tag
                                    ' is "G" and no session object remains.
                                    If P.remotedesktopTag.Equals("G") Then
                                        If P.RD Is Nothing Then
                                            GW.Togglevideobuttons(P, P.remotedesktopTag, "RD", False)
                                        End If
                                    End If
                                End If
                            Else

                                ' A one-to-one close. When B is "1", CloseRD gets True as its last
                                ' argument, and REMOTEDESK and the call alerts are left as they
                                ' are. Otherwise the image, the request and the tray alert are
                                ' cleared as well. REMOTEDESK is cleared even when no window is
                                ' open.
                                Dim ChatName As String = msg.From.Bare
                                Dim Chat As frmChat = Nothing
                                If Modcommon.ICHAT_TABS.IsChatFormExsits(ChatName) Then
                                    Chat = Modcommon.ICHAT_TABS.GetChatForm(ChatName)
                                End If
                                P = Modcommon.ICHAT_TABS.GetExtendsArg(ChatName)
                                If msg.HasAttribute("B") AndAlso msg.GetAttribute("B").Equals("1") Then
                                    If Chat IsNot Nothing Then
                                        Chat.CloseRD(P, "RD", "", False, True)
                                    End If
                                Else
                                    If Chat IsNot Nothing Then
                                        Chat.CloseRD(P, "RD", "", False, False)
                                        Chat.ChangeRemoteDesktopImage(P, "", False, False)
                                        Chat.HideRequestcall(P)
                                        Chat.CloseSystemTrayCallalert()
                                    End If
                                    REMOTEDESK = False
                                End If
                            End If
                        End If

                    End If

            End Select
        Catch ex As Exception
            ' Errors are only logged; the message is not retried and no state is rolled back.
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
