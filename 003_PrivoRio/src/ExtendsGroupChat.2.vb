Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol
Imports OM.Packet
Imports System.Threading
Imports System.Text
Imports OM.User
Imports OM.Common
Imports OM.Common.Func
Imports OM.OMDB.DTO

Public Class ExtendsGroupChat

    ''' <summary>
    ''' Initialises the form and registers it in Util.ChatForms under the chat key unless ICHAT_TABS
    ''' already knows that key. It then queues a room join only when the key is set and
    ''' NeedAddPresence is true.
    ''' </summary>
    Public Shared Sub GroupChatInit(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
        Try
            cForm.Init()
            If Not ICHAT_TABS.IsWebChatFormExsits(xArg.Key) Then Util.ChatForms.Add(xArg.Key, cForm)
            If Not xArg.Key Is Nothing Then
                If xArg.NeedAddPresence Then
                    If xArg.IsRecentTab Then
                        ' A recent tab whose group chat was exited stays initialised and
                        ' registered but does not rejoin the room.
                        If xArg.IsExitGroupChat Then Return
                    End If

                    ' The join runs off the calling thread, with xArg passed as the work item
                    ' state, which AddressOf binds to the one-argument EnterRoom overload.
                    ThreadPool.QueueUserWorkItem(AddressOf EnterRoom, xArg)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub EnterRoom(ByVal xArg As ExtendsChatArgs)
        Try
            Dim pres As New OM.Packet.protocol.client.Presence
            Dim toJID As New Jid(xArg.Key)
            ' The resource is the nickname the user occupies in the room, so the presence goes to
            ' room/displayname.
            toJID.Resource = ExClient.Client.Displayname
            pres.To = toJID
            pres.AddChild(New Element("x") With {.Namespace = "http://jabber.org/protocol/muc"})
            ' The owner, recent and rssinglechat attributes are added only when their flags are
            ' true, while minify is set on every join.
            If xArg.AmOwnerGroupChat Then pres.SetAttribute("owner", "1")
            If xArg.IsRecentTab Then pres.SetAttribute("recent", "1")
            If xArg.IsRSSingleChat Then pres.SetAttribute("rssinglechat", "1")
            pres.SetAttribute("minify", "1")
            ' The presence is sent immediately when END_SEARCH_LOG is set or this is a peer
            ' client. Otherwise it is marked send=1 and queued as a SENDELEMENTS task.
            If END_SEARCH_LOG OrElse ExClient.Client.IsPeerClient Then
                ExClient.Client.Send(pres)
            Else
                pres.SetAttribute("send", "1")
                ToDoTask.Add(ExClient.Client, "SENDELEMENTS", pres, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Form-taking overload that ignores the form and delegates to the state-object version.
    ''' </summary>
    Public Shared Sub EnterRoom(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
        EnterRoom(xArg)
    End Sub

    ''' <summary>
    ''' Refreshes IsNotification from OMDB for chat rooms only; other chats keep their current
    ''' value.
    ''' </summary>
    Public Shared Sub SetChatRoomNotification(ByVal xArg As ExtendsChatArgs)
        Try
            If Not xArg.IsChatRoom Then Return

            xArg.IsNotification = OMDB.GetChatRoomNotification(xArg.ChatRoomID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues one RequestUserDetails work item per stored chat room member that UserCollection does
    ''' not yet hold, so members already loaded cause no request.
    ''' </summary>
    Public Shared Sub AddChatRoomUsers(ByVal xArg As ExtendsChatArgs)
        Try
            Dim chatroomUsers = OMDB.GetChatRoomUsers(xArg.ChatRoomID)

            For Each user In chatroomUsers
                If UserCollection.GetUser(user.ServerUserID) Is Nothing Then
                    ThreadPool.QueueUserWorkItem(AddressOf RequestUserDetails, New RequestUserDetailsArg With {.XArg = xArg, .UserID = user.ServerUserID})
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Interval-task entry point. args(0) is the tab key, args(1) the user ID and the optional
    ''' args(2) a flag converted with CBoolean; NeedVcardInfo stays True when args(2) is absent.
    ''' </summary>
    Public Shared Sub IntervalRequestUserDetails(ByVal args As String())
        Try
            Dim xArg = ICHAT_TABS.GetExtendsArg(args(0))
            If xArg Is Nothing Then Return

            Dim userID As Long
            Dim needVcardInfo = True
            ' TryParse leaves userID at 0 when the text is not a number, so the zero check rejects
            ' both bad text and a literal 0.
            Long.TryParse(args(1), userID)
            If userID = 0 Then Return
            ' Example: {"key", "42"} requests user 42 with NeedVcardInfo True, while a third
            ' element overrides that flag.
            If args.Length > 2 Then needVcardInfo = CBoolean(args(2))
            RequestUserDetails(New RequestUserDetailsArg With {.XArg = xArg, .UserID = userID, .NeedVcardInfo = needVcardInfo})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestUserDetails(ByVal arg As RequestUserDetailsArg)
        Try
            ' The target JID combines the requested user ID with this client's own server and
            ' resource.
            Dim toKey = CreateJID(arg.UserID, ExClient.Client.MyJid.Server, ExClient.Client.MyJid.Resource)
            Dim msg As New Message
            msg.Type = MessageType.normal
            msg.From = arg.XArg.SendKey
            msg.To = toKey
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 93)
            ToDoTask.Add(ExClient.Client, toKey.Bare, msg, arg.NeedVcardInfo, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With a positive remoteServerID, the raw comma list goes to the server in one call and
    ''' nothing is sent locally. Otherwise each ID is invited separately, and IDs unknown to
    ''' UserCollection are skipped.
    ''' </summary>
    Public Shared Sub InviteUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal inviteUsers As String, Optional ByVal remoteServerID As Long = 0)
        Try
            If remoteServerID > 0 Then
                Actions.SendGroupChatUsersToServer(xArg.SendKey, inviteUsers, 0, , , , , remoteServerID)
                Return
            End If
            Dim usrs = Split(inviteUsers, ",")
            ' Example: "12,34" becomes {12, 34}. An entry CLng cannot convert throws here, before
            ' the loop, so no one is invited and the error is logged.
            Dim aryInvite = usrs.Select(Function(uid) CLng(uid)).ToArray()

            Dim user As LUser
            For i = 0 To aryInvite.Length - 1
                user = UserCollection.GetUser(aryInvite(i))
                If Not user Is Nothing Then
                    InviteUser(cForm, xArg, user.JKey)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a MUC mediated invitation through the room, then starts the video invitation for the
    ''' same user. The status gate applies only when checkOfflineUserCondition is true, the chat is
    ''' not a plugin chat and ADD_OFFLINEUSER_GROUP_CHAT is off.
    ''' </summary>
    Public Shared Sub InviteUser(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal toUserKey As Jid, Optional ByVal checkOfflineUserCondition As Boolean = False)
        Try
            Dim luser As LUser = UserCollection.GetUser(Modcommon.UserID(toUserKey))
            If checkOfflineUserCondition AndAlso Not xArg.IsPluginGroupChat AndAlso Not (ADD_OFFLINEUSER_GROUP_CHAT) Then
                ' Under that gate, offline users are never invited, and users with status M are
                ' skipped unless DISPLAY_MOBILE_STATUS_ONLINE is set.
                If luser.UserStatus = UserStatus.Offline OrElse (Not DISPLAY_MOBILE_STATUS_ONLINE AndAlso luser.UserStatus = UserStatus.M) Then Return
            End If
            Dim msg As New Message
            Dim key As New Jid(xArg.Key)
            ' The resource is cleared so the message goes to the room itself rather than to one
            ' occupant, which is how a mediated invite is relayed.
            key.Resource = Nothing
            msg.To = key

            Dim x As Element = New Element("x") With {.Namespace = "http://jabber.org/protocol/muc#user"}
            Dim invite As New Invite
            invite.To = toUserKey
            invite.From = ExClient.Client.MyJid
            invite.Reason = String.Empty
            x.AddChild(invite)
            msg.AddChild(x)

            If Not luser Is Nothing Then
                ' For an offline or M invitee, the message also carries the invitee's name in a
                ' dname attribute.
                If luser.UserStatus = UserStatus.Offline OrElse luser.UserStatus = UserStatus.M Then
                    msg.SetAttribute("dname", luser.Name)
                End If
            End If
            ExClient.Client.Send(msg)

            ' Runs only after the invitation message was sent; an exception in Send skips it.
            ICHAT_TABS.InviteVideoforGC(cForm, xArg, toUserKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the room with an unavailable presence to the send key, then clears this chat's
    ''' message acknowledgements. If Send throws, the acknowledgements are left in place.
    ''' </summary>
    Public Shared Sub ExitGroupChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
        Try
            Dim pres As New OM.Packet.protocol.client.Presence
            pres.To = xArg.SendKey
            pres.Type = PresenceType.unavailable
            ExClient.Client.Send(pres)
            MessageAcknowledgement.ClearAcknowledgement(cForm, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub DisplayUserRemovedMessage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal fromUsername As String)
        Try
            ' The username is HTML-encoded before it is put into the markup, and the "left the
            ' room" text goes through the language lookup.
            Dim html As String = "<br /><div class=""msg_alertstatus_main""><div class='radius_box'><span class=""msg_alertstatus"">" & System.Net.WebUtility.HtmlEncode(fromUsername) & " " & ChangeLanguageForText("left the room") & "</span></div><div id=""newmsg""  class=""msg_time"">" & ToFullDateTimeFormat(Now()) & "</div></div><br /><br />"
            ' The date header is drawn before the notice is appended so the notice appears under
            ' the current day's header.
            cForm.DisplayDateHeader(xArg.Key, Now, , )
            ICHAT_TABS.AppendHtml(cForm, xArg.Key, html)
            cForm.ScrollToBottom(xArg)
            cForm.ActivateMyWindow(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the group dialog in chat-room mode for the existing room, with its title and ID and
    ''' isMnuChatRoom True.
    ''' </summary>
    Public Shared Sub EditChatroom(ByVal xArg As ExtendsChatArgs)
        Try
            OpenCustomGroups(False, True, , xArg.ChatRoomTitle, xArg.ChatRoomID, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' isManage is computed only for a plain group chat, where both flags are false, by checking
    ''' the open form for chatKey. The form class depends on frmMain.IsMaxUsers, but both classes
    ''' get the same arguments and are shown modeless at screen centre.
    ''' </summary>
    Public Shared Sub OpenCustomGroups(ByVal isCustomGroup As Boolean, ByVal isChatRoom As Boolean, Optional ByVal chatKey As String = "", Optional ByVal chatRoomName As String = "", Optional ByVal chatRoomID As Integer = 0, Optional ByVal isMnuChatRoom As Boolean = False, Optional ByVal addOfflineUserGC As Boolean = True)
        Try
            Dim isManage = False
            If Not isChatRoom AndAlso Not isCustomGroup Then
                Dim chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
                isManage = ICHAT_TABS.CheckBodyChat(chatForm, chatKey)
            End If
            If frmMain.IsMaxUsers Then
                With New frmCustomGroupsNew(isCustomGroup, isChatRoom, chatKey, chatRoomName, chatRoomID, isMnuChatRoom, addOfflineUserGC, isManage)
                    .StartPosition = FormStartPosition.CenterScreen
                    .Show()
                End With
            Else
                With New frmCustomGroups(isCustomGroup, isChatRoom, chatKey, chatRoomName, chatRoomID, isMnuChatRoom, addOfflineUserGC, isManage)
                    .StartPosition = FormStartPosition.CenterScreen
                    .Show()
                End With
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the directory-group menu with groups that have members, sorted by name and labelled
    ''' like "Sales (3)". It then refreshes the custom-group menu. Each item's Tag holds the chat
    ''' key so the shared click handler can find the chat again.
    ''' </summary>
    Public Shared Sub ShowAllUsersInMenu(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
        Try
            cForm.mnuGroups.DropDownItems.Clear()
            Dim groups = GroupCollection.GetUserGroupsOnly()
            Dim itms() As GroupToolStripMenuItem
            If ADD_OFFLINEUSER_GROUP_CHAT Then
                ' The count is UsersCount when offline users may be added and UsersListCount
                ' otherwise, so both the filter and the label follow the same setting.
                itms = groups.Where(Function(g) g.UsersCount > 0).OrderBy(Function(g) g.Groupname).Select(Function(g) New GroupToolStripMenuItem(g.Groupname, String.Format("{0} ({1})", g.Groupname, g.UsersCount), False, New EventHandler(AddressOf GroupName_click), , xArg.Key)).ToArray
            Else
                itms = groups.Where(Function(g) g.UsersListCount > 0).OrderBy(Function(g) g.Groupname).Select(Function(g) New GroupToolStripMenuItem(g.Groupname, String.Format("{0} ({1})", g.Groupname, g.UsersListCount), False, New EventHandler(AddressOf GroupName_click), , xArg.Key)).ToArray
            End If
            For Each itm In itms
                ' FindGroupRow returns 1 only when no eligible member is missing from the chat, so
                ' a checked item means the whole group is already present.
                If FindGroupRow(cForm, xArg, itm.Name) > 0 Then
                    itm.Checked = True
                End If
            Next
            cForm.mnuGroups.DropDownItems.AddRange(itms)
            LoadCustomGroupsMenu(cForm, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 at the first eligible group member not found in the chat's user list, and 1
    ''' otherwise, so a group with no eligible members counts as present. Offline and M members are
    ''' ignored unless ADD_OFFLINEUSER_GROUP_CHAT is set.
    ''' </summary>
    Public Shared Function FindGroupRow(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal group As String) As Integer
        Try
            Dim ulst = UserServices.GetUserList().Where(Function(u) u.Groupname = group).ToList()
            For Each usr In ulst
                If Not ADD_OFFLINEUSER_GROUP_CHAT Then
                    If usr.UserStatus = UserStatus.Offline OrElse (Not DISPLAY_MOBILE_STATUS_ONLINE AndAlso usr.UserStatus = UserStatus.M) Then Continue For
                End If
                If usr.Groupname.Equals(group) Then
                    If ICHAT_TABS.FindGroupUserIndex(cForm, xArg, usr.Name) < 0 Then
                        Return 0
                    End If
                End If
            Next
            Return 1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The menu item's Tag supplies the chat key and its Name the directory group to invite.
    ''' </summary>
    Private Shared Sub GroupName_click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim mnu As GroupToolStripMenuItem = sender
            Dim key As String = mnu.Tag
            Dim cForm = ICHAT_TABS.GetGroupChatForm(key)
            Dim xArg = ICHAT_TABS.GetExtendsArg(cForm, key)
            InviteGroup(cForm, xArg, mnu.Name)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the custom-group menu. Each item's Name holds the encoded member list and its label
    ''' shows the custom group name with its entry count. When there are no custom groups, a single
    ''' "None" item is added.
    ''' </summary>
    Private Shared Sub LoadCustomGroupsMenu(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
        Try
            cForm.mnuChatGroups.DropDownItems.Clear()
            Dim cGroups = OMDB.GetCustomGroups()
            Dim users = OMDB.GetCustomGroupUsers()
            If cGroups.Count = 0 Then
                ' The placeholder still gets the chat key in Tag, and CustomGroupName_click
                ' returns on its "None" text.
                Dim itm = New GroupToolStripMenuItem("None", "None", False, New EventHandler(AddressOf CustomGroupName_click))
                itm.Tag = xArg.Key
                cForm.mnuChatGroups.DropDownItems.Add(itm)
            End If
            Dim lstUser As List(Of CustomGroupUser)
            For Each cg In cGroups
                Dim str As New StringBuilder
                lstUser = users.Where(Function(u) u.CustomGroupID = cg.CustomGroupID).ToList()
                ' Example: members with IDs 7 and 9 plus directory group "Dev" encode as
                ' "7|9|Dev". With no IDs the result is "|Dev", and later splits drop the empty
                ' entry.
                str.Append(String.Join("|", lstUser.Where(Function(cgu) String.IsNullOrEmpty(cgu.GroupName)).Select(Function(cgu) cgu.ServerUserID).ToArray))
                str.Append("|")
                str.Append(String.Join("|", lstUser.Where(Function(cgu) Not String.IsNullOrEmpty(cgu.GroupName)).Select(Function(cgu) cgu.GroupName).ToArray))
                Dim groupname As String = str.ToString
                Dim flag As Integer = FindChatGroupRow(cForm, xArg, str.ToString)
                Dim itm As New GroupToolStripMenuItem(groupname,
                                                      String.Format("{0} ({1})", cg.CustomGroupName, lstUser.Count),
                                                      False, New EventHandler(AddressOf CustomGroupName_click),, xArg.Key)
                ' Checked when FindChatGroupRow finds every matching user already in the chat.
                If flag > 0 Then itm.Checked = True
                cForm.mnuChatGroups.DropDownItems.Add(itm)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decodes the pipe list from the item's Name. It then invites, with the status gate on, each
    ''' known user whose ID or directory group is listed and who is not yet in the chat.
    ''' </summary>
    Private Shared Sub CustomGroupName_click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim mnu As ToolStripMenuItem = sender
            Dim key As String = mnu.Tag
            Dim cForm = ICHAT_TABS.GetGroupChatForm(key)
            Dim xArg = ICHAT_TABS.GetExtendsArg(cForm, key)
            ' The form and args are looked up before this check, so the "None" placeholder costs
            ' only those lookups.
            If mnu.Text = "None" Then Return
            Dim lstUsers = UserCollection.GetUsers.ToList()
            Dim users As String() = mnu.Name.ToString.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            For Each luser In lstUsers
                If users.Contains(luser.UserId) OrElse users.Contains(luser.Groupname) Then
                    If ICHAT_TABS.FindGroupUserIndex(cForm, xArg, luser.Name) < 0 Then
                        InviteUser(cForm, xArg, luser.JKey, True)
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same check as FindGroupRow but for the encoded custom-group string, matching by user ID or
    ''' directory group name. Unlike FindGroupRow it applies no status filter, so an absent offline
    ''' member makes the result 0.
    ''' </summary>
    Public Shared Function FindChatGroupRow(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal group As String) As Integer
        Try
            Dim users As String() = group.ToString.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim ulst = UserServices.GetUserList()
            For Each usr In ulst
                If Array.IndexOf(users, usr.UserId.ToString) > -1 OrElse Array.IndexOf(users, usr.Groupname) > -1 Then
                    If ICHAT_TABS.FindGroupUserIndex(cForm, xArg, usr.Name) < 0 Then
                        Return 0
                    End If
                End If
            Next
            Return 1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Online, M and Offline each have their own image, and any other status falls back to the idle
    ''' image.
    ''' </summary>
    Public Shared Function GetStatusImage(ByVal guser As LUser) As Image
        If guser.UserStatus = OM.User.UserStatus.Online Then
            Return My.Resources.user_online_new
        ElseIf guser.UserStatus = OM.User.UserStatus.M Then
            Return GetMobileStatusImage()
        ElseIf guser.UserStatus = OM.User.UserStatus.Offline Then
            Return My.Resources.useroffline1
        Else
            Return My.Resources.useridle3
        End If
    End Function

    ''' <summary>
    ''' Sends the chat's current IsNotification as the body via CBit, so callers must update the
    ''' flag before calling.
    ''' </summary>
    Public Shared Sub UpdateNotificaitonToServer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
        Try
            Dim iq As New Message
            iq.Type = MessageType.normal
            iq.To = xArg.SendKey
            iq.From = ExClient.Client.MyJid
            iq.SetAttribute("mt", 5)
            iq.SetAttribute("cmd", 86)
            iq.Body = CBit(xArg.IsNotification)
            ExClient.Client.Send(iq)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Persists the flag in OMLOGDB under the chat key; ChangeGroupChatNotification uses this for
    ''' chats that are not chat rooms.
    ''' </summary>
    Public Shared Sub UpdateNotification(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
        Try
            OMLOGDB.UpdateGroupChatNotification(xArg.Key, xArg.IsNotification)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For a chat room with sendToServer, val is ignored and the stored OMDB value is toggled,
    ''' saved and pushed to the server. Without sendToServer only the in-memory flag takes val.
    ''' Other chats take val and persist it to OMLOGDB.
    ''' </summary>
    Public Shared Sub ChangeGroupChatNotification(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal val As Boolean, Optional ByVal sendToServer As Boolean = True)
        Try
            If xArg.IsChatRoom Then
                If sendToServer Then
                    xArg.IsNotification = OMDB.GetChatRoomNotification(xArg.ChatRoomID)
                    ' Example: a stored True becomes False, which is written back to OMDB and sent
                    ' with a body of CBit(False).
                    xArg.IsNotification = Not (xArg.IsNotification)
                    OMDB.UpdateChatRoomNotification(xArg.ChatRoomID, xArg.IsNotification)

                    UpdateNotificaitonToServer(cForm, xArg)
                Else
                    xArg.IsNotification = val
                End If
            Else
                xArg.IsNotification = val
                UpdateNotification(cForm, xArg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only group chats schedule the deferred load, with the chat key as the task's single
    ''' argument.
    ''' </summary>
    Public Shared Sub SetGroupChatSettingsInInterval(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
        If xArg.IsGroupChat Then
            ToDoIntervalTask.Add("LoadGroupChatSettings", AddressOf LoadGroupChatSettings, 1, xArg.Key)
        End If
    End Sub

    ''' <summary>
    ''' args(0) is the chat key. If no form is open the load is dropped; otherwise
    ''' GetGroupChatSettings runs on the form's thread through BeginInvoke, with LEAVE_GROUP_CHAT
    ''' deciding whether a missing record is created.
    ''' </summary>
    Public Shared Sub LoadGroupChatSettings(ByVal args As String())
        Try
            Dim key As String = args(0)
            Dim cForm = ICHAT_TABS.GetGroupChatForm(key)
            Dim xArg = ICHAT_TABS.GetExtendsArg(cForm, key)
            If cForm Is Nothing Then Return
            cForm.BeginInvoke(New MethodInvoker(Sub()
                                                    ExtendsGroupChat.GetGroupChatSettings(cForm, xArg, LEAVE_GROUP_CHAT)
                                                End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the stored notification flag into xArg and changes the tab's notification image only
    ''' when notifications are off. A missing record with no request to create it leaves xArg
    ''' unchanged.
    ''' </summary>
    Public Shared Sub GetGroupChatSettings(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal addGChatIfNotExists As Boolean = False)
        Try
            If xArg Is Nothing OrElse Not xArg.IsGroupChat Then Return
            Dim gdb = OMLOGDB.GetGroupChat(xArg.Key, addGChatIfNotExists)
            If Not gdb Is Nothing Then
                xArg.IsNotification = gdb.IsNotification
                If Not xArg.IsNotification Then ICHAT_TABS.ChangeNotificationImage(cForm, xArg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Invites the eligible members of a directory group, leaving out the current user. When
    ''' Is_Above_1_9_25_Server returns True, all invitees go to the server in one call; otherwise
    ''' each is invited through InviteUser.
    ''' </summary>
    Public Shared Sub InviteGroup(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal groupName As String)
        Try
            Dim isServerAbove1925 = Is_Above_1_9_25_Server()
            Dim s As New StringBuilder
            Dim ulst = UserServices.GetUserList().Where(Function(u) u.Groupname = groupName).ToList()
            For Each usr In ulst
                If Not ADD_OFFLINEUSER_GROUP_CHAT Then
                    If usr.UserStatus = UserStatus.Offline OrElse (Not DISPLAY_MOBILE_STATUS_ONLINE AndAlso usr.UserStatus = UserStatus.M) Then Continue For
                End If
                If usr.UserId = ExClient.Client.UserId Then Continue For
                If isServerAbove1925 Then
                    ' Example: Ann with key a and Bob with key b build "Ann||a;Bob||b;" before the
                    ' trailing semicolon is removed.
                    s.AppendFormat("{0}||{1};", usr.Name, usr.Key)
                Else
                    InviteUser(cForm, xArg, usr.JKey, True)
                End If
            Next
            ' The length check means nothing is sent when no member passed the filters.
            If isServerAbove1925 AndAlso s.Length > 0 Then
                s.Remove(s.Length - 1, 1)
                Actions.SendInviteGroupChatUsersToServer(CreateJID(xArg.Key, ExClient.Client.UserKey), s.ToString)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only on the active tab. It drops the name from the shortcut cache, then removes the
    ''' first lstUserArg row whose first cell equals displayName.
    ''' </summary>
    Public Shared Sub RemoveShortCutCommandUser(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal displayName As String)
        Try
            If Not cForm.IsActiveChatTab(xArg.Key) Then Return
            cForm.RemoveShortCutCommandUserFromCache(xArg, displayName)
            Dim cNickname As String = String.Empty
            For r As Int16 = 0 To cForm.lstUserArg.RowCount - 1
                If CStr(DirectCast(cForm.lstUserArg(0, r), PlainTextAndImageCell).Value) = displayName Then
                    cForm.lstUserArg.Rows.RemoveAt(r)
                    ' Exit For stops right after RemoveAt, so the loop never continues over rows
                    ' whose indices have just shifted.
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RemoveUser(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal uname As String)
        Try
            cForm.RemoveUserChat(xArg.Key, uname)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the directory group's eligible members from the chat, using the same status filter
    ''' as InviteGroup and skipping the current user. Each member's row index is looked up just
    ''' before removal, and absent members are ignored.
    ''' </summary>
    Public Shared Sub RemoveGroup(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal gname As String)
        Try
            Dim ulst = UserServices.GetUserList().Where(Function(u) u.Groupname = gname).ToList()
            For Each usr In ulst
                If Not ADD_OFFLINEUSER_GROUP_CHAT Then
                    If usr.UserStatus = UserStatus.Offline OrElse (Not DISPLAY_MOBILE_STATUS_ONLINE AndAlso usr.UserStatus = UserStatus.M) Then Continue For
                End If
                If usr.UserId = ExClient.Client.UserId Then Continue For
                Dim flg As Integer = ICHAT_TABS.FindGroupUserIndex(cForm, xArg, usr.Name)
                If flg > -1 Then
                    ICHAT_TABS.RemoveUser(cForm, xArg, flg)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every user matched by the encoded custom-group string. The status filter is applied
    ''' only to users who match, and, unlike RemoveGroup, the current user is not skipped.
    ''' </summary>
    Public Shared Sub RemoveCustomGroup(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal gname As String)
        Try
            ' The inner handler logs any failure itself, so the outer handler only sees errors
            ' raised outside the loop.
            Try
                Dim flg As Integer = -1
                Dim ulst = UserCollection.GetUsers.ToList()
                Dim users As String() = gname.ToString.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                For Each usr In ulst
                    If Array.IndexOf(users, usr.UserId.ToString) > -1 OrElse Array.IndexOf(users, usr.Groupname) > -1 Then
                        If Not ADD_OFFLINEUSER_GROUP_CHAT Then
                            If usr.UserStatus = UserStatus.Offline OrElse (Not DISPLAY_MOBILE_STATUS_ONLINE AndAlso usr.UserStatus = UserStatus.M) Then Continue For
                        End If
                        flg = ICHAT_TABS.FindGroupUserIndex(cForm, xArg, usr.Name)
                        If flg > -1 Then
                            ICHAT_TABS.RemoveUser(cForm, xArg, flg)
                        End If
                    End If
                Next
            Catch ex As Exception
                LogData(ex)
            End Try
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Invites the users matched by an encoded custom-group string who are not yet in the chat. The
    ''' status filter is applied here as well as inside InviteUser, since the call passes True.
    ''' </summary>
    Public Shared Sub InviteCustomGroupName(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal gkey As String)
        Try
            Dim ulst = UserCollection.GetUsers.ToList()
            Dim users As String() = gkey.ToString.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            For Each usr In ulst
                If Array.IndexOf(users, usr.UserId.ToString) > -1 OrElse Array.IndexOf(users, usr.Groupname) > -1 Then
                    If Not ADD_OFFLINEUSER_GROUP_CHAT Then
                        If usr.UserStatus = UserStatus.Offline OrElse (Not DISPLAY_MOBILE_STATUS_ONLINE AndAlso usr.UserStatus = UserStatus.M) Then Continue For
                    End If
                    If ICHAT_TABS.FindGroupUserIndex(cForm, xArg, usr.Name) < 0 Then
                        InviteUser(cForm, xArg, usr.JKey, True)
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function IsNameExists(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String) As Boolean
        Try
            ' A name counts as present when FindGroupUserIndex returns a non-negative row index.
            If ICHAT_TABS.FindGroupUserIndex(cForm, xArg, name) > -1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

End Class
