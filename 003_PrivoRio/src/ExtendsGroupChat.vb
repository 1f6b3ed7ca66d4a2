' Drives the client side of group chats and chat rooms on shared static state: joining, inviting,
' leaving, listing members and storing notification settings. GroupChatInit registers the chat
' form and starts EnterRoom on a worker thread, which sends or queues a multi-user-chat presence.
' Invites go out as messages to the room's bare JID, and the group menus mark an entry checked
' once all of its users are already in the chat's member grid. A custom group is stored in its
' menu item's Name as a pipe-separated list of user IDs and group names, which the click, check,
' invite and remove methods all parse the same way. Notification flags are kept on ExtendsChatArgs
' and saved either to OMDB with a server command (chat rooms) or to OMLOGDB (other group chats).
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Threading
Imports OM.Common
Imports OM.Packet
Imports OM.User
Imports OM.OMDB.DTO

Public Class ExtendsGroupChat
#Region "Common Groupchat Functions"
    ''' <summary>
    ''' Prepares a group chat form and joins its room in the background. The form is added to
    ''' OM.File.Util.ChatForms under its key only when IsWebChatFormExsits returns false for that
    ''' key, so an existing entry is not added again. The join is skipped when there is no key, when
    ''' NeedAddPresence is false, or when the tab is a recent tab for a chat the user has exited.
    ''' </summary>
    Public Shared Sub GroupChatInit(ByVal cForm As ChatMaster, xArg As ExtendsChatArgs)
        Try
            cForm.Init()
            If (Not ICHAT_TABS.IsWebChatFormExsits(xArg.Key)) Then
                OM.File.Util.ChatForms.Add(xArg.Key, cForm)
            End If
            If xArg.Key IsNot Nothing AndAlso xArg.NeedAddPresence Then
                If xArg.IsRecentTab AndAlso xArg.IsExitGroupChat Then
                    Return
                End If
                ' EnterRoom runs on the thread pool, so the form setup above does not wait for the
                ' presence to be built and sent.
                ThreadPool.QueueUserWorkItem(Sub(a) EnterRoom(a), xArg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a multi-user-chat join presence addressed to the room key, with the user's display
    ''' name as the resource and an x child in the muc namespace. The flag attributes owner, recent
    ''' and rssinglechat are added only when their ExtendsChatArgs flags are set, and minify is
    ''' always added.
    ''' </summary>
    Public Shared Sub EnterRoom(xArg As ExtendsChatArgs)
        Try
            Dim pres As New OM.Packet.protocol.client.Presence()
            Dim j As New OM.Packet.Jid(xArg.Key)
            j.Resource = ExClient.Client().Displayname
            pres.To = j
            pres.AddChild(New OM.Packet.protocol.Element("x") With {.Namespace = "http://jabber.org/protocol/muc"})
            If (xArg.AmOwnerGroupChat) Then
                pres.SetAttribute("owner", "1")
            End If
            If xArg.IsRecentTab Then
                pres.SetAttribute("recent", "1")
            End If
            If xArg.IsRSSingleChat Then
                pres.SetAttribute("rssinglechat", "1")
            End If
            pres.SetAttribute("minify", "1")
            If END_SEARCH_LOG OrElse ExClient.Client().IsPeerClient Then
                ExClient.Client().Send(pres)
            Else
                pres.SetAttribute("send", "1")
                ToDoTask.Add(ExClient.Client, "SENDELEMENTS", pres, False, False, 0)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Overload that takes a form but ignores it, so callers holding a form and args can join the
    ''' same way.
    ''' </summary>
    Public Shared Sub EnterRoom(cForm As ChatMaster, xArg As ExtendsChatArgs)
        EnterRoom(xArg)
    End Sub
    ''' <summary>
    ''' Loads the saved notification flag from OMDB into the args; group chats that are not chat
    ''' rooms are left unchanged.
    ''' </summary>
    Public Shared Sub SetChatRoomNotification(xArg As ExtendsChatArgs)
        Try
            If Not xArg.IsChatRoom Then Return
            xArg.IsNotification = OMDB.GetChatRoomNotification(xArg.ChatRoomID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' For each user stored for this chat room in OMDB who is missing from UserCollection, queues a
    ''' background details request. Users already known locally are skipped.
    ''' </summary>
    Public Shared Sub AddChatRoomUsers(xArg As ExtendsChatArgs)
        Try
            Dim cusers = OMDB.GetChatRoomUsers(CInt(xArg.ChatRoomID))
            For Each cuser In cusers
                Dim user As LUser = UserCollection.GetUser(CInt(cuser.ServerUserID))
                If (user Is Nothing) Then
                    ThreadPool.QueueUserWorkItem(Sub(a) RequestUserDetails(a), New RequestUserDetailsArg() With {.XArg = xArg, .UserID = cuser.ServerUserID})
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Interval-task entry point. args(0) is the chat key, args(1) the user ID and, optionally,
    ''' args(2) the vCard flag. For example, {key, "42"} requests user 42 with NeedVcardInfo True.
    ''' It returns early when no open chat matches the key or when the ID does not parse or is zero.
    ''' </summary>
    Public Shared Sub IntervalRequestUserDetails(ByVal args() As String)
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(args(0))
            If xArg Is Nothing Then Return
            Dim i As Long
            Dim needVCardInfo As Boolean = True
            Long.TryParse(args(1), i)
            If i = 0 Then Return
            If args.Length > 2 Then
                needVCardInfo = CBoolean(args(2))
            End If
            ExtendsGroupChat.RequestUserDetails(New RequestUserDetailsArg() With {.XArg = xArg, .UserID = i, .NeedVcardInfo = needVCardInfo})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Shared Sub RequestUserDetails(arg As RequestUserDetailsArg)
        Try
            Dim fullJID As Jid = CreateJID(CStr(arg.UserID), ExClient.Client().MyJid.Server, ExClient.Client().MyJid.Resource)
            Dim smsg As New protocol.client.Message()
            smsg.Type = protocol.client.MessageType.normal
            smsg.From = arg.XArg.sendKey
            smsg.To = fullJID
            smsg.SetAttribute("mt", MESSAGE_TYPE.Command)
            smsg.SetAttribute("cmd", Command.GetUserDetails)
            ToDoTask.Add(ExClient.Client(), fullJID.Bare, smsg, arg.NeedVCardInfo, False, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With a remote server ID, the raw comma-separated list goes to the server in one call.
    ''' Otherwise each ID is looked up locally and invited one by one. IDs not found in
    ''' UserCollection are skipped silently, and a non-numeric entry makes CLng throw, which is
    ''' logged and ends the loop.
    ''' </summary>
    Public Shared Sub InviteUsers(cForm As ChatMaster, xArg As ExtendsChatArgs, inviteUsers As String, Optional remoteServerID As Long = 0)
        Try
            If remoteServerID > 0 Then
                Actions.SendGroupChatUsersToServer(xArg.sendKey, inviteUsers, 0, "", False, "", False, remoteServerID)
                Return
            End If
            Dim uids = Split(inviteUsers, ",").Select(Function(uid) CLng(uid)).ToArray
            Dim user As LUser
            For i As Integer = 0 To uids.Length - 1
                user = UserCollection.GetUser(CInt(uids(i)))
                If (user IsNot Nothing) Then
                    InviteUser(cForm, xArg, user.JKey)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a multi-user-chat invite for one user to the room, then calls InviteVideoforGC for the
    ''' same user.
    ''' </summary>
    Public Shared Sub InviteUser(cForm As ChatMaster, xArg As ExtendsChatArgs, toUserKey As Jid, Optional checkOfflineUserCondition As Boolean = False)
        Try
            Dim user As LUser = UserCollection.GetUser(CInt(UserID(toUserKey)))
            ' The offline filter applies only when the caller asks for it, the chat is not a
            ' plugin group chat and ADD_OFFLINEUSER_GROUP_CHAT is off. In that case Offline users
            ' are not invited, and neither are Online_Mobile users unless
            ' DISPLAY_MOBILE_STATUS_ONLINE is set.
            If checkOfflineUserCondition AndAlso Not xArg.IsPluginGroupChat AndAlso Not ADD_OFFLINEUSER_GROUP_CHAT Then
                If (user.UserStatus = UserStatus.Offline OrElse (Not DISPLAY_MOBILE_STATUS_ONLINE AndAlso user.UserStatus = UserStatus.Online_Mobile)) Then
                    Return
                End If
            End If
            Dim msg As New protocol.client.Message()
            Dim j As New OM.Packet.Jid(xArg.Key)
            ' The resource is cleared so the invite goes to the room's bare JID rather than to a
            ' nickname inside it.
            j.Resource = Nothing
            msg.To = j
            Dim x As New protocol.Element("x") With {.Namespace = "http://jabber.org/protocol/muc#user"}
            Dim invite As New protocol.iq.Invite() With {.To = toUserKey}
            invite.From = ExClient.Client.MyJid
            invite.Reason = String.Empty
            x.AddChild(invite)
            msg.AddChild(x)
            If user IsNot Nothing Then
                ' The dname attribute carrying the invitee's name is added only for Offline or
                ' Online_Mobile users.
                If (user.UserStatus = UserStatus.Offline OrElse user.UserStatus = UserStatus.Online_Mobile) Then
                    msg.SetAttribute("dname", user.Name)
                End If
            End If
            ExClient.Client().Send(msg)
            ICHAT_TABS.InviteVideoforGC(cForm, xArg, toUserKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the room by sending an unavailable presence to the chat's sendKey, then clears the
    ''' message acknowledgements held for this form and chat.
    ''' </summary>
    Public Shared Sub ExitGroupChat(cForm As ChatMaster, xArg As ExtendsChatArgs)
        Try
            Dim p As New OM.Packet.protocol.client.Presence()
            p.To = xArg.sendKey
            p.Type = protocol.client.PresenceType.unavailable
            ExClient.Client().Send(p)
            MessageAcknowledgement.ClearAcknowledgement(cForm, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a "left the room" notice with the current time to the chat view. The user name is
    ''' HTML-encoded before it is put into the markup, so characters such as &lt; in a name show as
    ''' text. The date header is added before the notice, and the view then scrolls to the bottom
    ''' and the window is activated.
    ''' </summary>
    Public Shared Sub DisplayUserRemovedMessage(cForm As ChatMaster, xArg As ExtendsChatArgs, fromUsername As String)
        Try
            Dim str As String = "<br /><div class=""msg_alertstatus_main""><div class='radius_box'><span class=""msg_alertstatus"">" + System.Net.WebUtility.HtmlEncode(fromUsername) + " " + ChangeLanguageForText("left the room") + "</span></div><div id=""newmsg""  class=""msg_time"">" & ToFullDateTimeFormat(Now) + "</div></div><br /><br />"
            cForm.DisplayDateHeader(xArg.Key, Now, False, False)
            ICHAT_TABS.AppendHtml(cForm, xArg.Key, str)
            cForm.ScrollToBottom(xArg, False, False)
            cForm.ActivateMyWindow(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the group dialog in chat-room edit mode for this room's title and ID.
    ''' </summary>
    Public Shared Sub EditChatroom(xArg As ExtendsChatArgs)
        Try
            OpenCustomGroups(False, True, , xArg.ChatRoomTitle, CInt(xArg.ChatRoomID), True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the custom groups dialog. The large-organisation form frmCustomGroupsNew is used when
    ''' frmMain.IsMaxUsers() is true, and frmCustomGroups otherwise.
    ''' </summary>
    Public Shared Sub OpenCustomGroups(isCustomGroup As Boolean, isChatRoom As Boolean, Optional chatKey As String = "", Optional chatRoomName As String = "", Optional chatRoomID As Integer = 0, Optional isMnuChatRoom As Boolean = False, Optional addOfflineUserGC As Boolean = True)
        Try
            Dim offlineUserConditionInTransferFile As Boolean = False
            ' The transfer-file offline condition is worked out only for an existing group chat,
            ' that is when neither a chat room nor a custom group is being edited. It comes from
            ' that chat's form and is false in all other cases.
            If Not isChatRoom AndAlso Not isCustomGroup Then
                Dim cForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(chatKey)
                offlineUserConditionInTransferFile = ICHAT_TABS.CheckBodyChat(cForm, chatKey)
            End If
            If frmMain.IsMaxUsers() Then
                Dim fm As New frmCustomGroupsNew(isCustomGroup, isChatRoom, chatKey, chatRoomName, chatRoomID, isMnuChatRoom, addOfflineUserGC, offlineUserConditionInTransferFile, "") With {.StartPosition = FormStartPosition.CenterScreen}
                fm.Show()
            Else
                Dim fm As New frmCustomGroups(isCustomGroup, isChatRoom, chatKey, chatRoomName, chatRoomID, isMnuChatRoom, addOfflineUserGC, offlineUserConditionInTransferFile, "") With {.StartPosition = FormStartPosition.CenterScreen}
                fm.Show()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the groups menu of the chat form, then the custom groups menu through
    ''' LoadCustomGroupsMenu.
    ''' </summary>
    Public Shared Sub ShowAllUsersInMenu(cForm As ChatMaster, xArg As ExtendsChatArgs)
        Try
            cForm.mnuGroups.DropDownItems.Clear()
            Dim groups = GroupCollection.GetUserGroupsOnly()
            Dim groupNames As GroupToolStripMenuItem()
            ' The count shown in each label and used to hide empty groups is UsersCount when
            ' offline users may be added, and UsersListCount otherwise. Items are sorted by group
            ' name and labelled like "Sales (4)".
            If (ADD_OFFLINEUSER_GROUP_CHAT) Then
                groupNames = groups.Where(Function(g) g.UsersCount > 0).OrderBy(Function(g) g.Groupname).Select(Function(g) New GroupToolStripMenuItem(g.Groupname, $"{g.Groupname} ({g.UsersCount})", False, AddressOf GroupName_click, "", xArg.Key)).ToArray()
            Else
                groupNames = groups.Where(Function(g) g.UsersListCount > 0).OrderBy(Function(g) g.Groupname).Select(Function(g) New GroupToolStripMenuItem(g.Groupname, $"{g.Groupname} ({g.UsersListCount})", False, AddressOf GroupName_click, "", xArg.Key)).ToArray()
            End If
            For Each grItem In groupNames
                ' A group is shown checked when FindGroupRow reports that every eligible member is
                ' already in the chat.
                If FindGroupRow(cForm, xArg, grItem.Name) > 0 Then
                    grItem.Checked = True
                End If
            Next
            cForm.mnuGroups.DropDownItems.AddRange(groupNames)
            LoadCustomGroupsMenu(cForm, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 as soon as an eligible member of the group is missing from the chat's member grid,
    ''' and 1 otherwise. A group with no eligible members therefore yields 1. Users count as
    ''' eligible under the same offline and mobile rules that InviteGroup uses.
    ''' </summary>
    Public Shared Function FindGroupRow(cForm As ChatMaster, xArg As ExtendsChatArgs, group As String) As Integer
        Dim rowid As Integer
        Try
            Dim arr = UserServices.GetUserList().Where(Function(u) u.Groupname = group).ToList()
            For Each uItem In arr
                If ADD_OFFLINEUSER_GROUP_CHAT OrElse (uItem.UserStatus <> UserStatus.Offline AndAlso (DISPLAY_MOBILE_STATUS_ONLINE OrElse uItem.UserStatus <> UserStatus.Online_Mobile)) Then
                    If uItem.Groupname.Equals(group) AndAlso ICHAT_TABS.FindGroupUserIndex(cForm, xArg, uItem.Name) < 0 Then
                        Return 0
                    End If
                End If
            Next
            Return 1
        Catch ex As Exception
            LogData(ex)
        End Try
        Return rowid
    End Function

    ''' <summary>
    ''' Menu handler: reads the chat key from the item's Tag, resolves the form and args from it and
    ''' invites the whole group.
    ''' </summary>
    Private Shared Sub GroupName_click(sender As Object, e As EventArgs)
        Try
            Dim mnuItem As GroupToolStripMenuItem = DirectCast(sender, GroupToolStripMenuItem)
            Dim key As String = CStr(mnuItem.Tag)
            Dim cForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(key)
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(cForm, key)
            InviteGroup(cForm, xArg, mnuItem.Name)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Fills the custom groups menu from OMDB. A single "None" item is added when no custom groups
    ''' exist; its Tag is set to the chat key so the click handler can still resolve the chat before
    ''' ignoring the click.
    ''' </summary>
    Private Shared Sub LoadCustomGroupsMenu(cForm As ChatMaster, xArg As ExtendsChatArgs)
        Try
            cForm.mnuChatGroups.DropDownItems.Clear()
            Dim customGroups As List(Of CustomGroup) = OMDB.GetCustomGroups()
            Dim customGroupUsers As List(Of CustomGroupUser) = OMDB.GetCustomGroupUsers()

            If customGroups.Count = 0 Then
                Dim item = New GroupToolStripMenuItem("None", "None", False, AddressOf CustomGroupName_click, "", "")
                item.Tag = xArg.Key
                cForm.mnuChatGroups.DropDownItems.Add(item)
            End If
            For Each cgItem In customGroups
                Dim cguList = customGroupUsers.Where(Function(u) u.CustomGroupID = cgItem.CustomGroupID).ToList()
                ' Builds the item key as the IDs of users added directly, then "|", then the names
                ' of member groups. For example, users 5 and 7 with group Sales give "5|7|Sales",
                ' and only group Sales gives "|Sales". Readers split with RemoveEmptyEntries, so
                ' the leading or trailing separator is harmless.
                Dim sb As New System.Text.StringBuilder()
                sb.Append(String.Join("|", cguList.Where(Function(cgu) String.IsNullOrEmpty(cgu.GroupName)).Select(Function(cgu) cgu.ServerUserID).ToArray()))
                sb.Append("|")
                sb.Append(String.Join("|", cguList.Where(Function(cgu) Not String.IsNullOrEmpty(cgu.GroupName)).Select(Function(cgu) cgu.GroupName).ToArray()))
                Dim gname As String = sb.ToString
                Dim rowid As Integer = FindChatGroupRow(cForm, xArg, sb.ToString)
                ' The label shows the custom group's name and its member-row count, while Name
                ' holds the key built above for the click, check and remove methods.
                Dim item = New GroupToolStripMenuItem(gname, $"{cgItem.CustomGroupName} ({cguList.Count})", False, AddressOf CustomGroupName_click, "", xArg.Key)
                If rowid > 0 Then item.Checked = True
                cForm.mnuChatGroups.DropDownItems.Add(item)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parses the item's key and invites every known user whose ID or group name appears in it and
    ''' who is not yet in the chat, applying the offline filter. Clicking "None" does nothing.
    ''' </summary>
    Private Shared Sub CustomGroupName_click(sender As Object, e As EventArgs)
        Try
            Dim mnuItem = DirectCast(sender, System.Windows.Forms.ToolStripMenuItem)
            Dim key As String = CStr(mnuItem.Tag)
            Dim cForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(key)
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(cForm, key)
            If mnuItem.Text = "None" Then Return
            Dim users As List(Of UserInfo) = UserCollection.GetUsers().ToList()
            Dim usersArr As String() = mnuItem.Name.ToString.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            For Each uItem In users
                If (usersArr.Contains(CStr(uItem.UserId)) OrElse usersArr.Contains(uItem.Groupname)) Then
                    If ICHAT_TABS.FindGroupUserIndex(cForm, xArg, uItem.Name) < 0 Then
                        InviteUser(cForm, xArg, uItem.JKey, True)
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works like FindGroupRow for a custom group key: returns 0 when any user matched by ID or
    ''' group name is missing from the chat, and 1 otherwise. Unlike FindGroupRow, it does not apply
    ''' the offline or mobile filter.
    ''' </summary>
    Public Shared Function FindChatGroupRow(cForm As ChatMaster, xArg As ExtendsChatArgs, group As String) As Integer
        Dim rowid As Integer
        Try
            Dim usersArr As String() = group.ToString.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim arr As List(Of UserInfo) = UserServices.GetUserList()
            For Each uItem In arr
                If Array.IndexOf(usersArr, uItem.UserId.ToString) > -1 OrElse Array.IndexOf(usersArr, uItem.Groupname) > -1 Then
                    If ICHAT_TABS.FindGroupUserIndex(cForm, xArg, uItem.Name) < 0 Then
                        Return 0
                    End If
                End If
            Next
            Return 1
        Catch ex As Exception
            LogData(ex)
        End Try
        Return rowid
    End Function
    ''' <summary>
    ''' Maps a user's status to an icon; any status other than Online, Online_Mobile or Offline gets
    ''' the idle image.
    ''' </summary>
    Public Shared Function GetStatusImage(guser As LUser) As Image
        If guser.UserStatus = UserStatus.Online Then
            Return My.Resources.user_online_new
        ElseIf guser.UserStatus = UserStatus.Online_Mobile Then
            Return GetMobileStatusImage()
        ElseIf guser.UserStatus = UserStatus.Offline Then
            Return My.Resources.useroffline1
        Else
            Return My.Resources.useridle3
        End If
    End Function

    ''' <summary>
    ''' Sends a GroupChatChangeNotification command to the chat's sendKey, with the current
    ''' IsNotification flag passed through CBit as the body.
    ''' </summary>
    Public Shared Sub UpdateNotificaitonToServer(cForm As ChatMaster, xArg As ExtendsChatArgs)
        Try
            Dim p As New OM.Packet.protocol.client.Message()
            p.Type = protocol.client.MessageType.normal
            p.To = xArg.sendKey
            p.From = ExClient.Client().MyJid
            p.SetAttribute("mt", MESSAGE_TYPE.Command)
            p.SetAttribute("cmd", Command.GroupChatChangeNotification)
            p.Body = CStr(CBit(xArg.IsNotification))
            ExClient.Client().Send(p)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Saves the group chat's notification flag to the local log database; nothing is sent to the
    ''' server.
    ''' </summary>
    Public Shared Sub UpdateNotification(cForm As ChatMaster, xArg As ExtendsChatArgs)
        Try
            OMLOGDB.UpdateGroupChatNotification(xArg.Key, xArg.IsNotification)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' For chat rooms with sendToServer, val is ignored. The stored flag is read again, inverted,
    ''' saved to OMDB and then sent to the server, so each call toggles it. With sendToServer false,
    ''' only the in-memory flag is set. For other group chats the flag is set to val and saved
    ''' locally.
    ''' </summary>
    Public Shared Sub ChangeGroupChatNotification(cForm As ChatMaster, xArg As ExtendsChatArgs, val As Boolean, Optional sendToServer As Boolean = True)
        Try
            If xArg.IsChatRoom Then
                If sendToServer Then
                    xArg.IsNotification = OMDB.GetChatRoomNotification(xArg.ChatRoomID)
                    xArg.IsNotification = Not xArg.IsNotification
                    OMDB.UpdateChatRoomNotification(CInt(xArg.ChatRoomID), xArg.IsNotification)
                    UpdateNotificaitonToServer(cForm, xArg)
                Else
                    xArg.IsNotification = val
                End If
                Return
            End If
            xArg.IsNotification = val
            UpdateNotification(cForm, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Schedules LoadGroupChatSettings as an interval task for this chat key; other chat types do
    ''' nothing.
    ''' </summary>
    Public Shared Sub SetGroupChatSettingsInInterval(cForm As ChatMaster, xArg As ExtendsChatArgs)
        If Not xArg.IsGroupChat Then Return
        ToDoIntervalTask.Add("LoadGroupChatSettings",
                         New IntervalTaskArgDelegate(AddressOf LoadGroupChatSettings), 1, _
                         New String() {xArg.Key})
    End Sub

    ''' <summary>
    ''' Resolves the form and args from the key in args(0) and returns if the form is gone.
    ''' GetGroupChatSettings runs through BeginInvoke because it may change the notification image
    ''' on the form. LEAVE_GROUP_CHAT decides whether a missing stored group chat is created.
    ''' </summary>
    Public Shared Sub LoadGroupChatSettings(ByVal args() As String)
        Try
            Dim cForm As ChatMaster
            Dim xArg As ExtendsChatArgs
            Dim key As String = args(0)
            cForm = ICHAT_TABS.GetGroupChatForm(key)
            xArg = ICHAT_TABS.GetExtendsArg(cForm, key)
            If cForm Is Nothing Then
                Return
            End If
            cForm.BeginInvoke(New MethodInvoker(Sub()
                                                    ExtendsGroupChat.GetGroupChatSettings(cForm, xArg, LEAVE_GROUP_CHAT)
                                                End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Copies the stored notification flag into the args and refreshes the notification image only
    ''' when notifications are off. Nothing changes when no stored entry is returned.
    ''' </summary>
    Public Shared Sub GetGroupChatSettings(cForm As ChatMaster, xArg As ExtendsChatArgs, Optional addGChatIfNotExists As Boolean = False)
        Try
            If xArg Is Nothing OrElse Not xArg.IsGroupChat Then Return
            Dim gchat = OMLOGDB.GetGroupChat(xArg.Key, addGChatIfNotExists)
            If gchat IsNot Nothing Then
                xArg.IsNotification = gchat.IsNotification.Value
                If Not xArg.IsNotification Then
                    ICHAT_TABS.ChangeNotificationImage(cForm, xArg)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Invites the eligible members of a directory group, excluding the current user. The
    ''' eligibility rule: ADD_OFFLINEUSER_GROUP_CHAT admits everyone; otherwise Offline users are
    ''' excluded, and Online_Mobile users are excluded unless DISPLAY_MOBILE_STATUS_ONLINE is set.
    ''' </summary>
    Public Shared Sub InviteGroup(cForm As ChatMaster, xArg As ExtendsChatArgs, groupName As String)
        Try
            Dim isAbove_1_9_25 As Boolean = Is_Above_1_9_25_Server()
            Dim sbGroupUsers As New System.Text.StringBuilder
            Dim users As List(Of UserInfo) = UserServices.GetUserList().Where(Function(u) u.Groupname = groupName).ToList()
            For Each uItem In users
                If (ADD_OFFLINEUSER_GROUP_CHAT OrElse (uItem.UserStatus <> UserStatus.Offline AndAlso (DISPLAY_MOBILE_STATUS_ONLINE OrElse uItem.UserStatus <> UserStatus.Online_Mobile))) Then
                    If (uItem.UserId <> ExClient.Client.UserId) Then
                        ' When Is_Above_1_9_25_Server is true, users are gathered into one
                        ' "name||key;" list instead of being invited one by one. For example,
                        ' users A and B with keys a and b become "A||a;B||b" after the trailing
                        ' separator is removed.
                        If isAbove_1_9_25 Then
                            sbGroupUsers.AppendFormat("{0}||{1};", uItem.Name, uItem.Key)
                        Else
                            InviteUser(cForm, xArg, uItem.JKey, True)
                        End If
                    End If
                End If
            Next
            If isAbove_1_9_25 AndAlso sbGroupUsers.Length > 0 Then
                sbGroupUsers.Remove(sbGroupUsers.Length - 1, 1)
                Actions.SendInviteGroupChatUsersToServer(CreateJID(xArg.Key, ExClient.Client.UserKey), sbGroupUsers.ToString())
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless this chat is the active tab. It drops the name from the shortcut-command
    ''' cache, then removes the first grid row whose first cell matches the name.
    ''' </summary>
    Public Shared Sub RemoveShortCutCommandUser(cForm As ChatMaster, xArg As ExtendsChatArgs, displayName As String)
        Try
            If Not cForm.IsActiveChatTab(xArg.Key) Then
                Return
            End If
            cForm.RemoveShortCutCommandUserFromCache(xArg, displayName)
            Dim nickname As String = String.Empty
            For i As Short = 0 To cForm.lstUserArg.RowCount - 1
                If CStr(DirectCast(cForm.lstUserArg.Item(0, i), PlainTextAndImageCell).Value) = displayName Then
                    cForm.lstUserArg.Rows.RemoveAt(i)
                    ' The loop exits right after RemoveAt because later rows have shifted up and
                    ' the loop bound was fixed when the loop started.
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Sub RemoveUser(cForm As ChatMaster, xArg As ExtendsChatArgs, uname As String)
        Try
            cForm.RemoveUserChat(xArg.Key, uname)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Removes the eligible members of a directory group, excluding the current user and using the
    ''' same rules as InviteGroup, so it undoes that method's invites. Users with no row in the grid
    ''' are skipped.
    ''' </summary>
    Public Shared Sub RemoveGroup(cForm As ChatMaster, xArg As ExtendsChatArgs, gname As String)
        Try
            Dim users = UserServices.GetUserList().Where(Function(u) u.Groupname = gname).ToList()
            For Each uItem In users
                If (ADD_OFFLINEUSER_GROUP_CHAT OrElse (uItem.UserStatus <> UserStatus.Offline AndAlso (DISPLAY_MOBILE_STATUS_ONLINE OrElse uItem.UserStatus <> UserStatus.Online_Mobile))) Then
                    If (uItem.UserId <> ExClient.Client.UserId) Then
                        Dim rowindex As Integer = ICHAT_TABS.FindGroupUserIndex(cForm, xArg, uItem.Name)
                        If rowindex > -1 Then
                            ICHAT_TABS.RemoveUser(cForm, xArg, rowindex)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes from the grid the eligible users whose ID or group name appears in the custom group
    ''' key, the same matching that InviteCustomGroupName uses.
    ''' </summary>
    Public Shared Sub RemoveCustomGroup(cForm As ChatMaster, xArg As ExtendsChatArgs, gname As String)
        Try
            Try
                Dim rowIndex As Integer = -1
                Dim users As List(Of UserInfo) = UserCollection.GetUsers().ToList()
                Dim usersArr As String() = gname.ToString.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                For Each uItem In users
                    If Array.IndexOf(usersArr, uItem.UserId.ToString) > -1 OrElse Array.IndexOf(usersArr, uItem.Groupname) > -1 Then
                        If ADD_OFFLINEUSER_GROUP_CHAT OrElse (uItem.UserStatus <> UserStatus.Offline AndAlso (DISPLAY_MOBILE_STATUS_ONLINE OrElse uItem.UserStatus <> UserStatus.Online_Mobile)) Then
                            rowIndex = ICHAT_TABS.FindGroupUserIndex(cForm, xArg, uItem.Name)
                            If rowIndex > -1 Then
                                ICHAT_TABS.RemoveUser(cForm, xArg, rowIndex)
                            End If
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
    ''' Invites the eligible users matched by the custom group key who are not yet in the chat,
    ''' passing true so that InviteUser also applies its offline check.
    ''' </summary>
    Public Shared Sub InviteCustomGroupName(cForm As ChatMaster, xArg As ExtendsChatArgs, gkey As String)
        Try
            Dim users As List(Of UserInfo) = UserCollection.GetUsers().ToList()
            Dim usersArr As String() = gkey.ToString.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            For Each uItem In users
                If Array.IndexOf(usersArr, uItem.UserId.ToString) > -1 OrElse Array.IndexOf(usersArr, uItem.Groupname) > -1 Then
                    If (ADD_OFFLINEUSER_GROUP_CHAT OrElse (uItem.UserStatus <> UserStatus.Offline AndAlso (DISPLAY_MOBILE_STATUS_ONLINE OrElse uItem.UserStatus <> UserStatus.Online_Mobile))) Then
                        If ICHAT_TABS.FindGroupUserIndex(cForm, xArg, uItem.Name) < 0 Then
                            InviteUser(cForm, xArg, uItem.JKey, True)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether a member row with this name is already in the chat's grid.
    ''' </summary>
    Public Shared Function IsNameExists(cForm As ChatMaster, xArg As ExtendsChatArgs, name As String) As Boolean
        Try
            If ICHAT_TABS.FindGroupUserIndex(cForm, xArg, name) > -1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

End Class
