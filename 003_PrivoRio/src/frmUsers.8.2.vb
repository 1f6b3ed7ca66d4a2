' Supplies display values for a virtual-mode user list grid and looks up or counts group header
' rows in it. Each userstable row keeps one string in column 0, which is split on TXTSEPARATOR.
' Position 1 is a kind code that picks the branch: group, chat room, assistant, user, chat room
' entry, announcement, group chat or assistant entry. Other positions hold the name, key, group,
' count, flags and sort order. Each branch builds e.Value by joining fields with TEXT_SEPARATOR
' and pushes style, arrow or photo images and state onto the TextAndImageCell in column 0. Group
' counts live on GroupCollection entries: the helpers increment them and the cell handler reads
' them.
Imports System.Data
Imports System.Linq
Imports PrivoRio.Common
Imports PrivoRio.Plugin
Imports OM.Common
Imports OM.File
Imports OM.User
Imports OM.Packet
Imports OM.Common.ClientManager
Imports OM.Common.Modcommon
Imports OM.Common.Images
Imports PrivoRio.OutputUser
Imports PrivoRio.Assistant
Imports System.Net.Http
Imports OM.Common.Func
Imports OM.Common.Classes
Imports NHunspell

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs each time the grid asks for a cell value. It also restyles the row, setting height,
    ''' read-only state, colour and font, and fills the cell's state on every request. Any Exit Sub
    ''' leaves e.Value unset, so the cell shows nothing until a later request finds the data ready.
    ''' </summary>
    Private Sub dgvusers_CellValueNeeded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValueEventArgs) Handles dgvUsers.CellValueNeeded
        Try
            ' Guards against requests made while the table is empty or shorter than the grid's row
            ' count, for example during a rebuild.
            If userstable.Rows.Count = 0 OrElse e.RowIndex >= userstable.Rows.Count Then Exit Sub
            Dim groupfont As Font = Template.USER_GROUP_FONT
            Dim rowind As Integer
            Dim strsp() As String
            Dim cellgroup As TextAndImageCell
            Dim u As LUser
            Dim rinfo As RecentInfo
            rowind = e.RowIndex
            Dim gname As String = String.Empty
            u = Nothing
            ' Position 1 must exist, and some kinds also read positions 3 through 9. A shorter
            ' record throws IndexOutOfRangeException, which the outer Catch logs.
            strsp = Split(userstable.Rows(e.RowIndex).Item(0, DataRowVersion.Current), TXTSEPARATOR)
            ' G, O and CG rows are group headers. Their display text is the group name followed by
            ' a member count in parentheses.
            If strsp(1).Equals("G") OrElse strsp(1).Equals("O") OrElse strsp(1).Equals("CG") Then
                ' Skips the header while reloading. It also skips it when the client is
                ' authenticated, the server tag is not "D", the group is neither a pseudo group
                ' nor the user's own group, and presence or the roster end has not arrived. This
                ' keeps partial counts off screen until the roster is complete.
                If Reload OrElse (ExClient.Client.Authenticated AndAlso Not frmMain.lblServer.Tag.Equals("D") AndAlso Not strsp(0).ToLower.Equals("offline users") AndAlso Not strsp(0).ToLower.Equals("online users") AndAlso Not strsp(0).Equals(ExClient.Client.Groupname) AndAlso (Not ExClient.Client.ReceivedPresense OrElse Not ExClient.Client.IsRosterEnd)) Then Exit Sub
                Dim _group As GroupInfo = GroupCollection.GetGroup(strsp(0))
                If _group IsNot Nothing Then
                    If Not Modcommon.OFFLINEUSER_SEPARATEGROUP Then
                        ' Without a separate offline group, the count is online plus offline
                        ' members. For example, UsersListCount 5 and OfflineUsersListCount 3 show
                        ' as "Sales (8)".
                        e.Value = String.Concat(strsp(0), " (", (_group.UsersListCount + _group.OfflineUsersListCount), ")")
                    Else
                        ' With offline users split out, the "Online Users" pseudo group takes its
                        ' count from GetOnlineUsersCount. Other groups show online members only.
                        ' This test is case-sensitive, unlike the ToLower checks elsewhere.
                        If strsp(0).Equals("Online Users") Then
                            e.Value = String.Concat(strsp(0), " (", Me.GetOnlineUsersCount(), ")")
                        Else
                            e.Value = String.Concat(strsp(0), " (", _group.UsersListCount, ")")
                        End If
                    End If
                Else
                    ' For a group missing from GroupCollection, the row itself supplies the text.
                    ' Position 7 equal to "True" shows the bare name; otherwise position 6 is
                    ' shown as the count.
                    If strsp(7) = "True" Then
                        e.Value = strsp(0)
                    Else
                        e.Value = String.Concat(strsp(0), " (", strsp(6), ")")
                    End If
                End If
                ' Header rows are 20 pixels high and drawn in the blue group colour with the
                ' template group font.
                dgvUsers.Rows(rowind).Height = 20
                dgvUsers(0, rowind).ReadOnly = True
                dgvUsers(0, rowind).Style.ForeColor = Color.FromArgb(64, 108, 191)
                dgvUsers(0, rowind).Style.Font = groupfont
                cellgroup = dgvUsers(0, rowind)
                ' A group that HideGroupHelper reports as hidden gets a right (collapsed) arrow. O
                ' rows skip this check and go through the collapse rules below.
                If HideGroupHelper.CheckGroupExists(strsp(0).Trim()) AndAlso Not strsp(1).Equals("O") Then
                    cellgroup.Image = My.Resources.arrow_right1
                Else
                    ' The header is drawn collapsed while reloading. It is also collapsed for the
                    ' online/offline pseudo groups before presence arrives, unless the server tag
                    ' is "D". O rows are collapsed while offline users are hidden. The offline
                    ' group uses the _g arrow images and every other group the plain ones.
                    If Reload OrElse (Not ExClient.Client.ReceivedPresense AndAlso (strsp(0).ToLower.Equals("offline users") OrElse strsp(0).ToLower.Equals("online users")) AndAlso Not frmMain.lblServer.Tag.Equals("D")) OrElse (_hideofflineusers AndAlso strsp(1).Equals("O")) Then
                        cellgroup.Expand = False
                        If strsp(0).ToLower.Equals("offline users") Then
                            cellgroup.Image = My.Resources.arrow_right_g
                        Else
                            cellgroup.Image = My.Resources.arrow_right1
                        End If
                    Else
                        If strsp(0).ToLower.Equals("offline users") Then
                            cellgroup.Image = My.Resources.arrow_down_g
                        Else
                            cellgroup.Image = My.Resources.arrow_down1
                        End If
                    End If
                End If
                ' Tag keeps the kind code, while User = False, UserId = 0 and Key = Nothing mark
                ' the cell as a header rather than a contact. Both ckey and GroupName carry the
                ' group name.
                cellgroup.Tag = strsp(1)
                cellgroup.User = False
                cellgroup.UserId = 0
                cellgroup.ckey = strsp(0)
                cellgroup.Key = Nothing
                cellgroup.GroupName = strsp(0)
                ' Only CG records carry a sort order at position 9 and a custom group id at
                ' position 5. Both are converted implicitly from string, and non-numeric text
                ' throws into the outer Catch.
                If strsp(1).Equals("CG") Then
                    cellgroup.sortorder = strsp(9)
                    cellgroup.CustomGroupId = strsp(5)
                End If
            Else
                ' The chat room header shows its member count only when its group entry exists and
                ' has more than zero users. Otherwise the bare name is shown.
                If strsp(1).Equals("C") Then
                    ' Uses the same reload and presence gate as the user rows below, without the
                    ' roster-end condition applied to groups.
                    If Reload OrElse (ExClient.Client.Authenticated AndAlso Not ExClient.Client.ReceivedPresense AndAlso Not frmMain.lblServer.Tag.Equals("D")) Then Exit Sub
                    If GroupCollection.GetGroup(strsp(0)) IsNot Nothing AndAlso GroupCollection.GetGroup(strsp(0)).UsersListCount > 0 Then
                        e.Value = String.Concat(strsp(0), " (", GroupCollection.GetGroup(strsp(0)).UsersListCount, ")")
                    Else
                        e.Value = strsp(0)
                    End If
                    Dim groupfont1 As Font = Template.USER_GROUP_FONT
                    dgvUsers.Rows(rowind).Height = 20
                    dgvUsers(0, rowind).ReadOnly = True
                    ' Chat room and assistant headers use a grey colour, distinct from the blue of
                    ' ordinary groups.
                    dgvUsers(0, rowind).Style.ForeColor = Color.FromArgb(124, 119, 119)
                    dgvUsers(0, rowind).Style.Font = groupfont1
                    cellgroup = dgvUsers(0, rowind)
                    If HideGroupHelper.CheckGroupExists(strsp(0)) Then
                        cellgroup.Image = My.Resources.arrow_right1
                    Else
                        cellgroup.Image = My.Resources.arrow_down1
                    End If
                    ' ckey and GroupName are fixed to "Chat Rooms" whatever text the record holds
                    ' at position 0.
                    cellgroup.Tag = "C"
                    cellgroup.User = False
                    cellgroup.ckey = "Chat Rooms"
                    cellgroup.GroupName = "Chat Rooms"
                    cellgroup.UserId = 0
                ElseIf strsp(1).Equals("AI") Then
                    If Reload OrElse (ExClient.Client.Authenticated AndAlso Not ExClient.Client.ReceivedPresense AndAlso Not frmMain.lblServer.Tag.Equals("D")) Then Exit Sub
                    If GroupCollection.GetGroup(strsp(0)) IsNot Nothing AndAlso GroupCollection.GetGroup(strsp(0)).UsersListCount > 0 Then
                        e.Value = String.Concat("Assistants (", GroupCollection.GetGroup(strsp(0)).UsersListCount, ")")
                    Else
                        e.Value = "Assistants"
                    End If
                    Dim groupfont1 As Font = Template.USER_GROUP_FONT
                    dgvUsers.Rows(rowind).Height = 20
                    dgvUsers(0, rowind).ReadOnly = True
                    dgvUsers(0, rowind).Style.ForeColor = Color.FromArgb(124, 119, 119)
                    dgvUsers(0, rowind).Style.Font = groupfont1
                    cellgroup = dgvUsers(0, rowind)
                    If HideGroupHelper.CheckGroupExists(strsp(0)) Then
                        cellgroup.Image = My.Resources.arrow_right1
                    Else
                        cellgroup.Image = My.Resources.arrow_down1
                    End If
                    cellgroup.Tag = "AI"
                    cellgroup.User = False
                    cellgroup.ckey = "AI Assistants"
                    cellgroup.GroupName = "AI Assistants"
                    cellgroup.UserId = 0
                Else
                    ' U and OU records with position 8 equal to "True" are drawn from recent
                    ' conversation data. Both the user and its RecentCollection entry must exist,
                    ' or the cell is left empty.
                    If strsp(1).Equals("U") OrElse strsp(1).Equals("OU") Then
                        If strsp(8) = "True" Then
                            ' The user is looked up by the id that Modcommon.UserID derives from
                            ' the key at position 3. The recent entry is looked up by the key
                            ' itself.
                            u = UserCollection.GetUser(Modcommon.UserID(strsp(3)))
                            rinfo = RecentCollection.GetRecent(strsp(3))
                            If rinfo Is Nothing OrElse u Is Nothing Then Exit Sub
                            ' The value packs name, status, personal message and key, each
                            ' followed by TEXT_SEPARATOR. For example:
                            ' "Ann{sep}Online{sep}Hi{sep}k1{sep}".
                            e.Value = String.Concat(u.Name, TEXT_SEPARATOR, u.UserStatus.ToString, TEXT_SEPARATOR, u.PersonalMessage, TEXT_SEPARATOR, u.Key, TEXT_SEPARATOR)
                            If Not Modcommon.HIDE_PHOTO Then
                                ' Rows with a photo are 54 pixels high. With HIDE_PHOTO set they
                                ' shrink to the 20 pixels of a header.
                                dgvUsers.Rows(rowind).Height = 54
                            Else
                                dgvUsers.Rows(rowind).Height = 20
                            End If
                            dgvUsers(0, rowind).ReadOnly = True
                            cellgroup = dgvUsers(0, rowind)
                            ' Uses the image cached on the recent entry. If assigning it throws, a
                            ' circular photo is built from GetUserPhoto with CropToCircle(…, 21),
                            ' stored back on the entry and assigned.
                            Try
                                cellgroup.Image = rinfo.cellImg
                            Catch ex As Exception
                                rinfo.cellImg = OM.Common.Modcommon.CropToCircle(Modcommon.GetUserPhoto(CInt(u.UserId), u.UserStatus, True, False, True, True, 2, True, "", ""), 21)
                                cellgroup.Image = rinfo.cellImg
                            End Try
                            ' Tag is "U" except for Mobile status, or for MobileOffline when
                            ' DISPLAY_MOBILE_STATUS_ONLINE is off. Traces: MobileOffline with the
                            ' flag on gives "U"; Mobile always gives "OU".
                            If u.UserStatus <> OM.User.UserStatus.Mobile AndAlso (u.UserStatus <> UserStatus.MobileOffline OrElse Modcommon.DISPLAY_MOBILE_STATUS_ONLINE) Then
                                cellgroup.Tag = "U"
                            Else
                                cellgroup.Tag = "OU"
                            End If
                            cellgroup.User = True
                            cellgroup.GroupName = u.Groupname
                            cellgroup.Key = u.JKey
                            cellgroup.UserId = u.UserId
                            cellgroup.ckey = u.Key
                            cellgroup.status = u.UserStatus
                            cellgroup.ToolTipText = String.Empty
                            cellgroup.DeviceImage = IPRangeHelper.GetDeviceImage(u.NetworkID)
                            cellgroup.IsTerminalClient = u.IsTerminalClient
                            ' Copies the conversation state from the recent entry: unread,
                            ' delivery, edit, last, draft and typing text, counts and direction.
                            If rinfo IsNot Nothing Then
                                cellgroup.FromName = rinfo.FromName
                                cellgroup.IsUnread = rinfo.IsUnread
                                cellgroup.IsDelivered = rinfo.IsDelivered
                                cellgroup.IsServerDelivered = rinfo.IsServerDelivered
                                cellgroup.IsEdit = rinfo.IsEdit
                                cellgroup.MessageUpdatedDate = rinfo.MessageUpdatedDate
                                cellgroup.NewMessage = rinfo.NewMessage
                                cellgroup.Recentcount = rinfo.Recentcount
                                cellgroup.LastMessage = rinfo.lastmsg
                                cellgroup.DraftMessage = rinfo.draftmsg
                                cellgroup.TypingMessage = rinfo.typingmsg
                                cellgroup.incoming = rinfo.incoming
                                cellgroup.IsTyping = rinfo.istyping
                                cellgroup.IsAcknowledgement = rinfo.IsAcknowledgement
                                ' A draft is flagged only when draft text exists and no new
                                ' message is pending, so a new message takes precedence over the
                                ' draft marker.
                                If Not String.IsNullOrEmpty(rinfo.draftmsg) AndAlso Not cellgroup.NewMessage Then
                                    cellgroup.IsDraft = True
                                Else
                                    cellgroup.IsDraft = False
                                End If
                            End If
                            ' The string at position 9 is compared to zero by late-bound
                            ' conversion. A non-positive value leaves the cell's existing
                            ' sortorder untouched.
                            If strsp(9) > 0 Then
                                cellgroup.sortorder = strsp(9)
                            End If
                            ' Leaving here matters: otherwise a U/OU record would fall through to
                            ' the final Else branch below. That branch would reload the photo and
                            ' overwrite GroupName from position 4.
                            Exit Sub
                        End If
                    End If
                    ' A CU record with position 8 equal to "False" is a chat room listed under the
                    ' Chat Rooms header. It is gated on reload and presence like the user rows.
                    If strsp(1).Equals("CU") AndAlso strsp(8) = "False" Then
                        If Reload OrElse (ExClient.Client.Authenticated AndAlso Not ExClient.Client.ReceivedPresense AndAlso Not frmMain.lblServer.Tag.Equals("D")) Then Exit Sub
                        rinfo = RecentCollection.GetRecent(strsp(3))
                        If rinfo Is Nothing Then Exit Sub
                        ' Chat room values are the name and the key, each followed by
                        ' TEXT_SEPARATOR, with no status or message part.
                        e.Value = String.Concat(strsp(0), TEXT_SEPARATOR, strsp(3), TEXT_SEPARATOR)
                        ' A missing image defaults to the hash resource, which is cached on the
                        ' recent entry so later requests reuse it.
                        If rinfo.cellImg Is Nothing Then rinfo.cellImg = My.Resources.c_hash
                        Dim img As Image = rinfo.cellImg
                        If Not Modcommon.HIDE_PHOTO Then
                            dgvUsers.Rows(rowind).Height = 54
                        Else
                            dgvUsers.Rows(rowind).Height = 20
                        End If
                        dgvUsers(0, rowind).ReadOnly = True
                        cellgroup = dgvUsers(0, rowind)
                        cellgroup.Image = img
                        cellgroup.Tag = "CU"
                        cellgroup.User = True
                        cellgroup.UserId = 0
                        cellgroup.GroupName = "Chat Rooms"
                        cellgroup.chatroomid = rinfo.ChatRoomID
                        cellgroup.chatroomUserscount = rinfo.chatroomUserscount
                        cellgroup.role = rinfo.role
                        cellgroup.ckey = strsp(3)
                        cellgroup.LeaveChatroom = rinfo.LeaveChatroom
                        cellgroup.status = UserStatus.Chatroom
                        cellgroup.ToolTipText = String.Empty
                    ElseIf strsp(1).Equals("CU") AndAlso strsp(8) = "True" Then
                        rinfo = RecentCollection.GetRecent(strsp(3))
                        If rinfo Is Nothing Then Exit Sub
                        e.Value = String.Concat(strsp(0), TEXT_SEPARATOR, strsp(3), TEXT_SEPARATOR)
                        If Not Modcommon.HIDE_PHOTO Then
                            dgvUsers.Rows(rowind).Height = 54
                        Else
                            dgvUsers.Rows(rowind).Height = 20
                        End If
                        dgvUsers(0, rowind).ReadOnly = True
                        cellgroup = dgvUsers(0, rowind)
                        If rinfo.cellImg Is Nothing Then rinfo.cellImg = My.Resources.c_hash
                        cellgroup.Image = rinfo.cellImg
                        cellgroup.Tag = "CU"
                        cellgroup.User = True
                        cellgroup.UserId = 0
                        cellgroup.GroupName = "Chat Rooms"
                        cellgroup.chatroomid = rinfo.ChatRoomID
                        cellgroup.chatroomUserscount = rinfo.chatroomUserscount
                        cellgroup.role = rinfo.role
                        cellgroup.Key = Nothing
                        cellgroup.ckey = strsp(3)
                        cellgroup.LeaveChatroom = rinfo.LeaveChatroom
                        cellgroup.MessageUpdatedDate = rinfo.MessageUpdatedDate
                        cellgroup.Recentcount = rinfo.Recentcount
                        cellgroup.NewMessage = rinfo.NewMessage
                        cellgroup.incoming = rinfo.incoming
                        cellgroup.LastMessage = rinfo.lastmsg
                        cellgroup.DraftMessage = rinfo.draftmsg
                        cellgroup.TypingMessage = rinfo.typingmsg
                        cellgroup.IsAcknowledgement = rinfo.IsAcknowledgement
                        cellgroup.IsTyping = rinfo.istyping
                        cellgroup.status = UserStatus.Chatroom
                        cellgroup.ToolTipText = String.Empty
                        If Not String.IsNullOrEmpty(rinfo.draftmsg) AndAlso Not cellgroup.NewMessage Then
                            cellgroup.IsDraft = True
                        Else
                            cellgroup.IsDraft = False
                        End If
                    ElseIf strsp(1).Equals("A") AndAlso strsp(8) = "True" Then
                        rinfo = RecentCollection.GetRecent(strsp(3))
                        If rinfo Is Nothing Then Exit Sub
                        e.Value = String.Concat(strsp(0), TEXT_SEPARATOR, strsp(3), TEXT_SEPARATOR)
                        If Not Modcommon.HIDE_PHOTO Then
                            dgvUsers.Rows(rowind).Height = 54
                        Else
                            dgvUsers.Rows(rowind).Height = 20
                        End If
                        dgvUsers(0, rowind).ReadOnly = True
                        cellgroup = dgvUsers(0, rowind)
                        Try
                            cellgroup.Image = rinfo.cellImg
                        Catch ex As Exception
                            LogData("announcement", ex)
                        End Try
                        cellgroup.Tag = "A"
                        cellgroup.User = True
                        cellgroup.DeviceImage = Nothing
                        cellgroup.ToolTipText = String.Empty
                        cellgroup.Key = Nothing
                        cellgroup.ckey = strsp(3)
                        cellgroup.MsgDate = rinfo.MessageUpdatedDate
                        cellgroup.NewMessage = rinfo.NewMessage
                        cellgroup.LastMessage = ChangeLanguageForText("Announcement")
                        cellgroup.UserId = 0
                        cellgroup.status = UserStatus.UnKnown
                        cellgroup.IsTyping = False
                        cellgroup.TypingMessage = String.Empty
                    ElseIf strsp(1).Equals("GC") AndAlso strsp(8) = "True" Then
                        rinfo = RecentCollection.GetRecent(strsp(3))
                        If rinfo Is Nothing Then Exit Sub
                        e.Value = String.Concat(strsp(0), TEXT_SEPARATOR, strsp(3), TEXT_SEPARATOR)
                        If Not Modcommon.HIDE_PHOTO Then
                            dgvUsers.Rows(rowind).Height = 54
                        Else
                            dgvUsers.Rows(rowind).Height = 20
                        End If
                        dgvUsers(0, rowind).ReadOnly = True
                        cellgroup = dgvUsers(0, rowind)
                        Try
                            cellgroup.Image = rinfo.cellImg
                        Catch ex As Exception
                            LogData("groupchat", ex)
                        End Try
                        cellgroup.User = True
                        cellgroup.UserId = 0
                        cellgroup.Tag = "GC"
                        cellgroup.chatroomid = strsp(3)
                        cellgroup.GroupName = "Group chat"
                        cellgroup.Key = Nothing
                        cellgroup.ckey = strsp(3)
                        cellgroup.DeviceImage = Nothing
                        cellgroup.MessageUpdatedDate = rinfo.MessageUpdatedDate
                        cellgroup.Recentcount = rinfo.Recentcount
                        cellgroup.NewMessage = rinfo.NewMessage
                        cellgroup.LastMessage = rinfo.lastmsg
                        cellgroup.DraftMessage = rinfo.draftmsg
                        cellgroup.TypingMessage = rinfo.typingmsg
                        cellgroup.incoming = rinfo.incoming
                        cellgroup.IsAcknowledgement = rinfo.IsAcknowledgement
                        cellgroup.status = UserStatus.Chatroom
                        cellgroup.IsTyping = rinfo.istyping
                        cellgroup.ToolTipText = String.Empty
                        If Not String.IsNullOrEmpty(rinfo.draftmsg) AndAlso Not cellgroup.NewMessage Then
                            cellgroup.IsDraft = True
                        Else
                            cellgroup.IsDraft = False
                        End If
                    ElseIf strsp(1).Equals("AIU") Then
                        rinfo = RecentCollection.GetRecent(strsp(3))
                        If rinfo Is Nothing Then Exit Sub
                        e.Value = String.Concat(strsp(0), TEXT_SEPARATOR, strsp(3), TEXT_SEPARATOR)
                        If Not Modcommon.HIDE_PHOTO Then
                            dgvUsers.Rows(rowind).Height = 54
                        Else
                            dgvUsers.Rows(rowind).Height = 20
                        End If
                        dgvUsers(0, rowind).ReadOnly = True
                        cellgroup = dgvUsers(0, rowind)
                        cellgroup.Image = rinfo.cellImg
                        cellgroup.Tag = "AIU"
                        cellgroup.User = True
                        cellgroup.UserId = 0
                        cellgroup.GroupName = "AI Assistants"
                        cellgroup.chatroomid = rinfo.ChatRoomID
                        cellgroup.ckey = strsp(3)
                        cellgroup.Key = Nothing
                        cellgroup.DeviceImage = Nothing
                        cellgroup.ModelName = rinfo.ModelName
                        cellgroup.MessageUpdatedDate = rinfo.MessageUpdatedDate
                        cellgroup.Recentcount = rinfo.Recentcount
                        cellgroup.NewMessage = rinfo.NewMessage
                        cellgroup.LastMessage = rinfo.lastmsg
                        cellgroup.DraftMessage = rinfo.draftmsg
                        cellgroup.TypingMessage = rinfo.typingmsg
                        cellgroup.incoming = rinfo.incoming
                        cellgroup.IsAcknowledgement = rinfo.IsAcknowledgement
                        cellgroup.IsTyping = rinfo.istyping
                        cellgroup.IsEdit = rinfo.IsEdit
                        cellgroup.status = UserStatus.Chatroom
                        cellgroup.ToolTipText = String.Empty
                        If Not String.IsNullOrEmpty(rinfo.draftmsg) AndAlso Not cellgroup.NewMessage Then
                            cellgroup.IsDraft = True
                        Else
                            cellgroup.IsDraft = False
                        End If
                    Else
                        ' Handles all remaining records, including U/OU without the recent flag.
                        ' The local user's own row, matched by display name, is let through before
                        ' presence arrives so it can show at once.
                        If Reload OrElse (ExClient.Client.Authenticated AndAlso Not ExClient.Client.ReceivedPresense AndAlso Not strsp(0).Equals(ExClient.Client.Displayname) AndAlso Not frmMain.lblServer.Tag.Equals("D")) Then Exit Sub
                        u = UserCollection.GetUser(Modcommon.UserID(strsp(3)))
                        If u Is Nothing Then Exit Sub
                        e.Value = String.Concat(u.Name, TEXT_SEPARATOR, u.UserStatus.ToString, TEXT_SEPARATOR, u.PersonalMessage, TEXT_SEPARATOR, u.Key, TEXT_SEPARATOR)
                        If Not Modcommon.HIDE_PHOTO Then
                            dgvUsers.Rows(rowind).Height = 54
                        Else
                            dgvUsers.Rows(rowind).Height = 20
                        End If
                        dgvUsers(0, rowind).ReadOnly = True
                        cellgroup = dgvUsers(0, rowind)
                        ' The photo is regenerated on each request here rather than cached. With
                        ' HIDE_PHOTO set, the cell's Image is left as it was.
                        If Not Modcommon.HIDE_PHOTO Then cellgroup.Image = OM.Common.Modcommon.CropToCircle(Modcommon.GetUserPhoto(CInt(u.UserId), u.UserStatus, True, False, True, True, 2, True, "", ""), 21)
                        If u.UserStatus <> UserStatus.Mobile AndAlso (u.UserStatus <> UserStatus.MobileOffline OrElse Modcommon.DISPLAY_MOBILE_STATUS_ONLINE) Then
                            cellgroup.Tag = "U"
                        Else
                            cellgroup.Tag = "OU"
                        End If
                        cellgroup.User = True
                        ' GroupName comes from position 4 of the record, whereas the recent branch
                        ' above uses the user's own Groupname.
                        cellgroup.GroupName = strsp(4)
                        cellgroup.Key = u.JKey
                        cellgroup.ckey = u.Key
                        cellgroup.UserId = u.UserId
                        cellgroup.status = u.UserStatus
                        cellgroup.ToolTipText = String.Empty
                        cellgroup.DeviceImage = IPRangeHelper.GetDeviceImage(u.NetworkID)
                        cellgroup.IsTerminalClient = u.IsTerminalClient
                        ' Applies the same late-bound positive check on position 9 as the recent
                        ' user branch.
                        If strsp(9) > 0 Then
                            cellgroup.sortorder = strsp(9)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure, including a short split or a failed conversion, is logged. The cell
            ' keeps whatever was set before the failure.
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counts the userstable rows whose column 0 text contains the group name and treats a nonzero
    ''' count as True. The match is a substring match, so "Sales" also matches a "Sales Team"
    ''' record. On an exception it logs and returns the default False.
    ''' </summary>
    Private Function IsGroupExists(ByVal [group] As String, ByRef insertRow As Short) As Boolean
        Try
            If userstable.AsEnumerable().Where(Function(r) r.Field(Of String)(0).Contains([group])).Count() Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogData("IsGroupExists", ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds one to the online or offline member count of the named GroupCollection entry. Names
    ''' with no entry are ignored.
    ''' </summary>
    Private Function IncreaseGroupCount([group] As String, online As Boolean) As Boolean
        Try
            If GroupCollection.GetGroup([group]) IsNot Nothing Then
                If online Then
                    GroupCollection.GetGroup([group]).UsersListCount = GroupCollection.GetGroup([group]).UsersListCount + 1
                Else
                    GroupCollection.GetGroup([group]).OfflineUsersListCount = GroupCollection.GetGroup([group]).OfflineUsersListCount + 1
                End If
            End If
        Catch ex As Exception
            LogData("IncreaseGroupCount", ex)
        End Try
    End Function

    'if filter is on insert row in filter table
    Private Function IsFilterGroupExists(ByVal [group] As String, ByRef insertRow As Short) As Boolean
        ' Finds the first filter grid row whose first cell text contains the group name. It then
        ' adds one to that group's count and rewrites the header text.
        Dim row As DataGridViewRow
        Dim index As Integer = 0

        Try
            row = dgvFilterUsers.Rows.Cast(Of DataGridViewRow)().Where(Function(r) r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString().Contains([group])).FirstOrDefault()
            If row IsNot Nothing Then
                index = row.Index
                Dim gp As UserGroup
                Dim groupname As String = [group]
                ' The online/offline pseudo groups keep separate filter counts under a name with
                ' an "F" suffix. For example, "Online Users" updates "Online UsersF", and 3
                ' becomes "Online Users (4)".
                If [group].Equals("Offline Users") OrElse [group].Equals("Online Users") Then groupname = [group] + "F"
                gp = GroupCollection.GetGroup(groupname)
                If gp IsNot Nothing Then
                    gp.UsersListCount += 1
                    row.Cells(0).Value = [group] & " (" & gp.UsersListCount & ")"
                End If
                ' Hands the header's row index back through insertRow before returning True. When
                ' no row matches, the function falls through and returns the default False.
                insertRow = index
                Dim b As Boolean = True
                Return b
            End If
        Catch ex As Exception
            LogData("IsFilterGroupExists", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the index of the first filter row whose text contains "Chat Rooms", or -1 when there
    ''' is none. Any row carrying that text matches, not only the header.
    ''' </summary>
    Private Function GetFilterChatRoomsIndex() As Integer
        Try
            Dim row As DataGridViewRow = dgvFilterUsers.Rows.Cast(Of DataGridViewRow)().Where(Function(r) r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString().Contains("Chat Rooms")).FirstOrDefault()
            If row IsNot Nothing Then
                Return row.Index
            Else
                Return -1
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Works the same way for an arbitrary name: a substring match on the first filter row gives
    ''' its index, and no match gives -1.
    ''' </summary>
    Private Function GetFilterDepartmentsIndex(ByVal gname As String) As Integer
        Try
            Dim row As DataGridViewRow = dgvFilterUsers.Rows.Cast(Of DataGridViewRow)().Where(Function(r) r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString().Contains(gname)).FirstOrDefault()
            If row IsNot Nothing Then
                Return row.Index
            Else
                Return -1
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

End Class
