' Supplies the text, styling and cell properties for each row of the users grid when the grid asks
' for a cell value. Each row's first column in userstable holds a record joined by TXTSEPARATOR,
' and its second field is a type code. The handler branches on that code: group headers, chat room
' and AI headers, recent conversations, chat rooms, announcements, group chats, AI users and
' ordinary users. Each branch reads live data from GroupCollection, UserCollection or
' RecentCollection and writes it onto the TextAndImageCell. Several branches leave the value unset
' while Reload is on or presence data has not yet arrived; the helper functions below find header
' rows by their label and keep group counters up to date.
Imports OM.Common
Imports OM.User
Imports OM.Packet
Imports OM.Client

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "Variables"

#End Region

    ''' <summary>
    ''' Handles the CellValueNeeded event of the dgvusers control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="DataGridViewCellValueEventArgs"/> instance containing the event data.</param>
    ''' <remarks></remarks>
    Private Sub dgvusers_CellValueNeeded(sender As Object, e As System.Windows.Forms.DataGridViewCellValueEventArgs) Handles dgvUsers.CellValueNeeded
        Dim tempfont As Font
        Dim parts As String()
        Dim txtcell As TextAndImageCell
        Dim ci As Integer
        Dim user As LUser
        Try
            ' An empty table, or a row index past the end of userstable, returns at once with
            ' e.Value untouched.
            If userstable.Rows.Count = 0 Then Exit Sub
            If e.RowIndex >= userstable.Rows.Count Then Exit Sub
            tempfont = Template.USER_GROUP_FONT
            ci = e.RowIndex
            Dim dgvkey As String = String.Empty
            user = Nothing
            ' The current version of the row's first column is split into fields. parts(0) is used
            ' as the label, parts(1) as the type code and parts(3) as the lookup key. parts(4),
            ' parts(5), parts(6) and parts(7) serve some branches, parts(8) ("True"/"False") picks
            ' a variant and parts(9) is a numeric sort order. A record with too few fields throws
            ' IndexOutOfRangeException, which the outer Catch logs.
            parts = Split(CType(userstable.Rows(e.RowIndex)(0, DataRowVersion.Current), String), TXTSEPARATOR)
            If parts(1).Equals("G") OrElse parts(1).Equals("O") OrElse parts(1).Equals("CG") Then
                ' Header rows stay blank while Reload is set. When authenticated on a server whose
                ' lblServer.Tag is not "D", they also stay blank while presence or the roster end
                ' is still pending. The Online/Offline Users headers and the client's own group
                ' are exempt from that second rule.
                If Reload OrElse (Client.Authenticated AndAlso
                                   Not frmMain.lblServer.Tag.Equals("D") AndAlso
                                   Not parts(0).ToLower.Equals("offline users") AndAlso
                                   Not parts(0).ToLower.Equals("online users") AndAlso
                                   Not parts(0).Equals(Client.Groupname) AndAlso
                                   ((Client.ReceivedPresense = False OrElse Client.IsRosterEnd = False))) Then Exit Sub
                Dim group = GroupCollection.GetGroup(parts(0))
                If group IsNot Nothing Then
                    ' If offline users are not split into their own group, the count adds online
                    ' and offline members. For example, UsersListCount 3 and OfflineUsersListCount
                    ' 2 give "Team (5)".
                    If Not OFFLINEUSER_SEPARATEGROUP Then
                        e.Value = parts(0) & " (" & (group.UsersListCount + group.OfflineUsersListCount) & ")"
                    Else
                        ' This comparison is case sensitive, unlike the ToLower checks elsewhere.
                        ' Only the exact "Online Users" label uses GetOnlineUsersCount; every
                        ' other group shows its online count only.
                        If parts(0).Equals("Online Users") Then
                            e.Value = parts(0) & " (" & GetOnlineUsersCount() & ")"
                        Else
                            e.Value = parts(0) & " (" & group.UsersListCount & ")"
                        End If
                    End If
                Else
                    ' With no group object, the label comes from the record itself. parts(7) =
                    ' "True" shows the bare name; otherwise parts(6) is shown in parentheses.
                    If parts(7) = "True" Then
                        e.Value = parts(0)
                    Else
                        e.Value = parts(0) & " (" & parts(6) & ")"
                    End If
                End If
                ' Header styling: a 20-pixel row, read-only, blue text (64,108,191) and the
                ' template group font.
                dgvUsers.Rows(ci).Height = 20
                dgvUsers(0, ci).ReadOnly = True
                dgvUsers(0, ci).Style.ForeColor = Color.FromArgb(64, 108, 191)
                dgvUsers(0, ci).Style.Font = tempfont
                ' This cast expects column 0 to hold a TextAndImageCell. Any other cell type
                ' throws InvalidCastException, which the outer Catch logs.
                txtcell = CType(dgvUsers(0, ci), TextAndImageCell)

                ' Arrow choice, in this order of precedence. A group registered with
                ' HideGroupHelper (name trimmed) gets a right arrow unless it is an "O" row.
                ' Otherwise, Expand is set False with a right arrow while Reload is set, for the
                ' Online/Offline headers before presence arrives (non-"D" server), or for "O" rows
                ' when offline users are hidden. All remaining headers get a down arrow. The
                ' Offline Users header uses the "_g" image variants.
                If HideGroupHelper.CheckGroupExists(parts(0).Trim()) AndAlso Not parts(1).Equals("O") Then
                    txtcell.Image = My.Resources.arrow_right1
                ElseIf Reload OrElse ((Not Client.ReceivedPresense AndAlso (parts(0).ToLower.Equals("offline users") OrElse
                        parts(0).ToLower.Equals("online users")) AndAlso Not frmMain.lblServer.Tag.Equals("D")) OrElse (_hideofflineusers AndAlso parts(1).Equals("O"))) Then
                    txtcell.Expand = False
                    If parts(0).ToLower.Equals("offline users") Then
                        txtcell.Image = My.Resources.arrow_right_g
                    Else
                        txtcell.Image = My.Resources.arrow_right1
                    End If
                Else
                    If parts(0).ToLower.Equals("offline users") Then
                        txtcell.Image = My.Resources.arrow_down_g
                    Else
                        txtcell.Image = My.Resources.arrow_down1
                    End If
                End If
                ' Tag keeps the header's type code, and the fields below mark the cell as a
                ' non-user. ckey and GroupName are both the label, UserId is 0 and Key is cleared.
                txtcell.Tag = parts(1)

                txtcell.User = False
                txtcell.UserId = 0
                txtcell.ckey = parts(0)
                txtcell.Key = Nothing
                txtcell.GroupName = parts(0)
                ' Custom groups also carry their sort order from parts(9) and their id from
                ' parts(5). A non-numeric parts(9) makes CInt throw, which is logged.
                If parts(1).Equals("CG") Then
                    txtcell.sortorder = CInt(parts(9))
                    txtcell.CustomGroupId = parts(5)
                End If
            ElseIf parts(1).Equals("C") Then
                ' The chat room header is gated only on Reload or on presence not yet received.
                ' The roster-end and group-name checks used for group headers do not apply here.
                If Reload OrElse (Client.Authenticated AndAlso
                                   (Not Client.ReceivedPresense AndAlso Not frmMain.lblServer.Tag.Equals("D"))) Then Exit Sub
                ' A count is appended only when the group exists and has members. With zero rooms,
                ' the label is just parts(0).
                If GroupCollection.GetGroup(parts(0)) IsNot Nothing AndAlso
                    GroupCollection.GetGroup(parts(0)).UsersListCount > 0 Then
                    e.Value = parts(0) & " (" & GroupCollection.GetGroup(parts(0)).UsersListCount & ")"
                Else
                    e.Value = parts(0)
                End If

                Dim tempfont_cha As Font
                tempfont_cha = Template.USER_GROUP_FONT
                dgvUsers.Rows(ci).Height = 20
                dgvUsers(0, ci).ReadOnly = True
                ' Grey text (124,119,119) sets the chat room and AI headers apart from the blue
                ' group headers.
                dgvUsers(0, ci).Style.ForeColor = Color.FromArgb(124, 119, 119)
                dgvUsers(0, ci).Style.Font = tempfont_cha
                txtcell = CType(dgvUsers(0, ci), TextAndImageCell)
                If HideGroupHelper.CheckGroupExists(parts(0)) Then
                    txtcell.Image = My.Resources.arrow_right1
                Else
                    txtcell.Image = My.Resources.arrow_down1
                End If
                ' ckey and GroupName are fixed to "Chat Rooms" whatever text parts(0) holds.
                txtcell.Tag = "C"
                txtcell.User = False
                txtcell.ckey = "Chat Rooms"
                txtcell.GroupName = "Chat Rooms"
                txtcell.UserId = 0

            ElseIf parts(1).Equals("AI") Then
                ' The AI header uses the same gate as the chat room header.
                If Reload OrElse (Client.Authenticated AndAlso
                                   (Not Client.ReceivedPresense AndAlso Not frmMain.lblServer.Tag.Equals("D"))) Then Exit Sub
                If GroupCollection.GetGroup(parts(0)) IsNot Nothing AndAlso
                    GroupCollection.GetGroup(parts(0)).UsersListCount > 0 Then
                    ' The label is always the literal "Assistants", not parts(0), and the group's
                    ' member count is added when above zero.
                    e.Value = "Assistants" & " (" & GroupCollection.GetGroup(parts(0)).UsersListCount & ")"
                Else
                    e.Value = "Assistants"
                End If

                Dim t_tempfont_cha As Font
                t_tempfont_cha = Template.USER_GROUP_FONT
                dgvUsers.Rows(ci).Height = 20
                dgvUsers(0, ci).ReadOnly = True
                dgvUsers(0, ci).Style.ForeColor = Color.FromArgb(124, 119, 119)
                dgvUsers(0, ci).Style.Font = t_tempfont_cha
                txtcell = CType(dgvUsers(0, ci), TextAndImageCell)
                If HideGroupHelper.CheckGroupExists(parts(0)) Then
                    txtcell.Image = My.Resources.arrow_right1
                Else
                    txtcell.Image = My.Resources.arrow_down1
                End If
                txtcell.Tag = "AI"
                txtcell.User = False
                txtcell.ckey = "AI Assistants"
                txtcell.GroupName = "AI Assistants"
                txtcell.UserId = 0
            ElseIf (parts(1).Equals("U") OrElse parts(1).Equals("OU")) AndAlso parts(8) = "True" Then
                user = UserCollection.GetUser(UserID(parts(3)))
                Dim recent = RecentCollection.GetRecent(parts(3))
                If recent Is Nothing OrElse user Is Nothing Then Exit Sub

                ' The value joins name, status text, personal message and key, each followed by
                ' TEXT_SEPARATOR, so the string ends with a separator.
                dgvkey = user.Name & TEXT_SEPARATOR & user.UserStatus.ToString & TEXT_SEPARATOR &
                                  user.PersonalMessage & TEXT_SEPARATOR & user.Key & TEXT_SEPARATOR
                e.Value = dgvkey

                ' Rows are 54 pixels tall when photos are shown and 20 when HIDE_PHOTO is set. The
                ' same rule applies in each row branch below.
                If Not HIDE_PHOTO Then
                    dgvUsers.Rows(ci).Height = 54
                Else
                    dgvUsers.Rows(ci).Height = 20
                End If
                dgvUsers(0, ci).ReadOnly = True
                txtcell = CType(dgvUsers(0, ci), TextAndImageCell)
                ' The cached recent.cellImg is used first. Only if that assignment throws is a
                ' circular photo built with GetUserPhoto and CropToCircle(…, 21), stored back in
                ' recent and assigned.
                Try
                    txtcell.Image = recent.cellImg
                Catch ex As Exception
                    recent.cellImg = CropToCircle(GetUserPhoto(CType(user.UserId, Integer), user.UserStatus, True, False, True, True, 2, True, "", ""), 21)
                    txtcell.Image = recent.cellImg
                End Try

                ' A user counts as online ("U") when not Offline and, if MobileOnline, only when
                ' DISPLAY_MOBILE_STATUS_ONLINE is set. For example, MobileOnline with that flag
                ' off gives "OU".
                If user.UserStatus <> UserStatus.Offline AndAlso (DISPLAY_MOBILE_STATUS_ONLINE OrElse user.UserStatus <> UserStatus.MobileOnline) Then
                    txtcell.Tag = "U"
                Else
                    txtcell.Tag = "OU"
                End If

                txtcell.User = True
                txtcell.GroupName = user.Groupname
                txtcell.Key = user.JKey
                txtcell.UserId = CType(user.UserId, Integer)
                txtcell.ckey = user.Key
                txtcell.status = user.UserStatus
                txtcell.ToolTipText = String.Empty
                txtcell.DeviceImage = IPRangeHelper.GetDeviceImage(user.NetworkID)
                txtcell.IsTerminalClient = user.IsTerminalClient
                ' Message state (unread, delivery, edit, typing, draft, last message and counts)
                ' is copied from the recent entry so the cell can draw the conversation preview.
                If recent IsNot Nothing Then
                    txtcell.FromName = recent.FromName
                    txtcell.IsUnread = recent.IsUnread
                    txtcell.IsDelivered = recent.IsDelivered
                    txtcell.IsServerDelivered = recent.IsServerDelivered
                    txtcell.IsEdit = recent.IsEdit
                    txtcell.MessageUpdatedDate = recent.MessageUpdatedDate
                    txtcell.NewMessage = recent.NewMessage
                    txtcell.Recentcount = recent.Recentcount
                    txtcell.LastMessage = recent.lastmsg
                    txtcell.DraftMessage = recent.draftmsg
                    txtcell.TypingMessage = recent.typingmsg
                    txtcell.incoming = recent.incoming
                    txtcell.IsTyping = recent.istyping
                    txtcell.IsAcknowledgement = recent.IsAcknowledgement
                    ' A draft is flagged only when draft text exists and there is no new message,
                    ' so a new message takes precedence over a pending draft.
                    If Not String.IsNullOrEmpty(recent.draftmsg) AndAlso txtcell.NewMessage = False Then
                        txtcell.IsDraft = True
                    Else
                        txtcell.IsDraft = False
                    End If
                End If

                ' parts(9) is parsed as Double first, so "0" or a negative value leaves sortorder
                ' as it was. A positive value goes through CInt, which rounds half to even: "2.5"
                ' gives 2 and "3.5" gives 4.
                If CType(parts(9), Double) > 0 Then
                    txtcell.sortorder = CInt(parts(9))
                End If
            ElseIf parts(1).Equals("CU") AndAlso parts(8) = "False" Then
                If Reload OrElse (Client.Authenticated AndAlso
                                  (Not Client.ReceivedPresense AndAlso Not frmMain.lblServer.Tag.Equals("D"))) Then Exit Sub

                Dim recent = RecentCollection.GetRecent(parts(3))
                If recent Is Nothing Then Exit Sub
                e.Value = parts(0) & TEXT_SEPARATOR & parts(3) & TEXT_SEPARATOR & ""

                If recent.cellImg Is Nothing Then
                    recent.cellImg = My.Resources.c_hash
                End If
                Dim img As Image = recent.cellImg

                If Not HIDE_PHOTO Then
                    dgvUsers.Rows(ci).Height = 54
                Else
                    dgvUsers.Rows(ci).Height = 20
                End If

                dgvUsers(0, ci).ReadOnly = True
                txtcell = CType(dgvUsers(0, ci), TextAndImageCell)
                txtcell.Image = img
                txtcell.Tag = "CU"
                txtcell.User = True
                txtcell.UserId = 0
                txtcell.GroupName = "Chat Rooms"
                txtcell.chatroomid = recent.ChatRoomID
                txtcell.chatroomUserscount = recent.chatroomUserscount
                txtcell.role = recent.role
                txtcell.ckey = parts(3)
                txtcell.LeaveChatroom = recent.LeaveChatroom
                txtcell.status = UserStatus.Chatroom
                txtcell.ToolTipText = String.Empty
            ElseIf parts(1).Equals("CU") AndAlso parts(8) = "True" Then

                Dim recent = RecentCollection.GetRecent(parts(3))
                If recent Is Nothing Then Exit Sub
                e.Value = parts(0) & TEXT_SEPARATOR & parts(3) & TEXT_SEPARATOR

                If Not HIDE_PHOTO Then
                    dgvUsers.Rows(ci).Height = 54
                Else
                    dgvUsers.Rows(ci).Height = 20
                End If

                dgvUsers(0, ci).ReadOnly = True
                txtcell = CType(dgvUsers(0, ci), TextAndImageCell)
                If recent.cellImg Is Nothing Then
                    recent.cellImg = My.Resources.c_hash
                End If
                txtcell.Image = recent.cellImg
                txtcell.Tag = "CU"
                txtcell.User = True
                txtcell.UserId = 0
                txtcell.GroupName = "Chat Rooms"
                txtcell.chatroomid = recent.ChatRoomID
                txtcell.chatroomUserscount = recent.chatroomUserscount
                txtcell.role = recent.role
                txtcell.Key = Nothing
                txtcell.ckey = parts(3)
                txtcell.LeaveChatroom = recent.LeaveChatroom
                txtcell.MessageUpdatedDate = recent.MessageUpdatedDate
                txtcell.Recentcount = recent.Recentcount
                txtcell.NewMessage = recent.NewMessage
                txtcell.incoming = recent.incoming
                txtcell.LastMessage = recent.lastmsg
                txtcell.DraftMessage = recent.draftmsg
                txtcell.TypingMessage = recent.typingmsg
                txtcell.IsAcknowledgement = recent.IsAcknowledgement
                txtcell.IsTyping = recent.istyping
                txtcell.status = UserStatus.Chatroom
                txtcell.ToolTipText = String.Empty
                If Not String.IsNullOrEmpty(recent.draftmsg) AndAlso txtcell.NewMessage = False Then
                    txtcell.IsDraft = True
                Else
                    txtcell.IsDraft = False
                End If
            ElseIf parts(1).Equals("A") AndAlso parts(8) = "True" Then

                Dim recent = RecentCollection.GetRecent(parts(3))
                If recent Is Nothing Then Exit Sub

                e.Value = parts(0) & TEXT_SEPARATOR & parts(3) & TEXT_SEPARATOR

                If Not HIDE_PHOTO Then
                    dgvUsers.Rows(ci).Height = 54
                Else
                    dgvUsers.Rows(ci).Height = 20
                End If

                dgvUsers(0, ci).ReadOnly = True
                txtcell = CType(dgvUsers(0, ci), TextAndImageCell)
                Try
                    txtcell.Image = recent.cellImg
                Catch ex As Exception
                    LogData("announcement", ex)
                End Try

                txtcell.Tag = "A"
                txtcell.User = True
                txtcell.DeviceImage = Nothing
                txtcell.ToolTipText = String.Empty
                txtcell.Key = Nothing
                txtcell.ckey = parts(3)
                txtcell.MsgDate = recent.MessageUpdatedDate
                txtcell.NewMessage = recent.NewMessage
                txtcell.LastMessage = ChangeLanguageForText("Announcement")
                txtcell.UserId = 0
                txtcell.status = -1
                txtcell.IsTyping = False
                txtcell.TypingMessage = String.Empty

            ElseIf parts(1).Equals("GC") AndAlso parts(8) = "True" Then
                Dim recent = RecentCollection.GetRecent(parts(3))
                If recent Is Nothing Then Exit Sub
                e.Value = parts(0) & TEXT_SEPARATOR & parts(3) & TEXT_SEPARATOR

                If Not HIDE_PHOTO Then
                    dgvUsers.Rows(ci).Height = 54
                Else
                    dgvUsers.Rows(ci).Height = 20
                End If

                dgvUsers(0, ci).ReadOnly = True
                txtcell = CType(dgvUsers(0, ci), TextAndImageCell)
                Try
                    txtcell.Image = recent.cellImg
                Catch ex As Exception
                    LogData("groupchat", ex)
                End Try
                txtcell.User = True
                txtcell.UserId = 0
                txtcell.Tag = "GC"
                txtcell.chatroomid = parts(3)
                txtcell.GroupName = "Group chat"
                txtcell.Key = Nothing
                txtcell.ckey = parts(3)
                txtcell.DeviceImage = Nothing
                txtcell.MessageUpdatedDate = recent.MessageUpdatedDate
                txtcell.Recentcount = recent.Recentcount
                txtcell.NewMessage = recent.NewMessage
                txtcell.LastMessage = recent.lastmsg
                txtcell.DraftMessage = recent.draftmsg
                txtcell.TypingMessage = recent.typingmsg
                txtcell.incoming = recent.incoming
                txtcell.IsAcknowledgement = recent.IsAcknowledgement
                txtcell.status = UserStatus.Chatroom
                txtcell.IsTyping = recent.istyping
                txtcell.ToolTipText = String.Empty
                If Not String.IsNullOrEmpty(recent.draftmsg) AndAlso txtcell.NewMessage = False Then
                    txtcell.IsDraft = True
                Else
                    txtcell.IsDraft = False
                End If
            ElseIf parts(1).Equals("AIU") Then

                Dim recent = RecentCollection.GetRecent(parts(3))
                If recent Is Nothing Then Exit Sub

                e.Value = parts(0) & TEXT_SEPARATOR & parts(3) & TEXT_SEPARATOR

                If Not HIDE_PHOTO Then
                    dgvUsers.Rows(ci).Height = 54
                Else
                    dgvUsers.Rows(ci).Height = 20
                End If

                dgvUsers(0, ci).ReadOnly = True
                txtcell = CType(dgvUsers(0, ci), TextAndImageCell)
                txtcell.Image = recent.cellImg
                txtcell.Tag = "AIU"
                txtcell.User = True
                txtcell.UserId = 0
                txtcell.GroupName = "AI Assistants"
                txtcell.chatroomid = recent.ChatRoomID
                txtcell.ckey = parts(3)
                txtcell.Key = Nothing
                txtcell.DeviceImage = Nothing
                txtcell.ModelName = recent.ModelName
                txtcell.MessageUpdatedDate = recent.MessageUpdatedDate
                txtcell.Recentcount = recent.Recentcount
                txtcell.NewMessage = recent.NewMessage
                txtcell.LastMessage = recent.lastmsg
                txtcell.DraftMessage = recent.draftmsg
                txtcell.TypingMessage = recent.typingmsg
                txtcell.incoming = recent.incoming
                txtcell.IsAcknowledgement = recent.IsAcknowledgement
                txtcell.IsTyping = recent.istyping
                txtcell.IsEdit = recent.IsEdit
                txtcell.status = UserStatus.Chatroom
                txtcell.ToolTipText = String.Empty
                If Not String.IsNullOrEmpty(recent.draftmsg) AndAlso txtcell.NewMessage = False Then
                    txtcell.IsDraft = True
                Else
                    txtcell.IsDraft = False
                End If
            Else
                If Reload OrElse (Client.Authenticated AndAlso
                                  (Not Client.ReceivedPresense AndAlso
                                      Not parts(0).Equals(Client.Displayname) AndAlso
                                     Not frmMain.lblServer.Tag.Equals("D"))) Then Exit Sub
                user = UserCollection.GetUser(UserID(parts(3)))
                If user Is Nothing Then Exit Sub

                dgvkey = user.Name & TEXT_SEPARATOR & user.UserStatus.ToString & TEXT_SEPARATOR &
                                      user.PersonalMessage & TEXT_SEPARATOR & user.Key & TEXT_SEPARATOR
                e.Value = dgvkey

                If Not HIDE_PHOTO Then
                    dgvUsers.Rows(ci).Height = 54
                Else
                    dgvUsers.Rows(ci).Height = 20
                End If

                dgvUsers(0, ci).ReadOnly = True
                txtcell = CType(dgvUsers(0, ci), TextAndImageCell)

                ' Unlike the recent-user branch, the photo is rebuilt on every request and no
                ' image is set at all under HIDE_PHOTO. GroupName comes from parts(4), not from
                ' the user object.
                If Not HIDE_PHOTO Then
                    txtcell.Image = CropToCircle(GetUserPhoto(CType(user.UserId, Integer), user.UserStatus, True, False, True, True, 2, True, "", ""), 21)
                End If
                If user.UserStatus <> UserStatus.Offline AndAlso (DISPLAY_MOBILE_STATUS_ONLINE OrElse user.UserStatus <> UserStatus.MobileOnline) Then
                    txtcell.Tag = "U"
                Else
                    txtcell.Tag = "OU"
                End If
                txtcell.User = True
                txtcell.GroupName = parts(4)
                txtcell.Key = user.JKey
                txtcell.ckey = user.Key
                txtcell.UserId = CType(user.UserId, Integer)
                txtcell.status = user.UserStatus
                txtcell.ToolTipText = String.Empty
                txtcell.DeviceImage = IPRangeHelper.GetDeviceImage(user.NetworkID)
                txtcell.IsTerminalClient = user.IsTerminalClient
                If CType(parts(9), Double) > 0 Then
                    txtcell.sortorder = CInt(parts(9))
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counts userstable rows whose first column starts with the group name plus TXTSEPARATOR. The
    ''' separator keeps "Dev" from matching "Devices". On an exception, the error is logged and the
    ''' Boolean default False is returned.
    ''' </summary>
    Private Function IsGroupExists(group As String, ByRef insertRow As Int16) As Boolean
        Try
            Dim query = (From row In userstable Where CType(row(0, DataRowVersion.Current), String).StartsWith(group & TXTSEPARATOR)).Count
            If query = 0 Then Return False Else Return True
        Catch ex As Exception
            LogData(NameOf(IsGroupExists), ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds one to the named group's online or offline counter, chosen by the online flag. An
    ''' unknown group is left alone.
    ''' </summary>
    Private Function IncreaseGroupCount(group As String, online As Boolean) As Boolean

        Try
            If GroupCollection.GetGroup(group) IsNot Nothing Then
                If online Then
                    GroupCollection.GetGroup(group).UsersListCount = GroupCollection.GetGroup(group).UsersListCount + 1
                Else
                    GroupCollection.GetGroup(group).OfflineUsersListCount = GroupCollection.GetGroup(group).OfflineUsersListCount + 1
                End If
            End If
        Catch ex As Exception
            LogData(NameOf(IncreaseGroupCount), ex)
        End Try
    End Function

    ''' <summary>
    ''' Finds the first filter-grid row whose text starts with the group name and a space, matching
    ''' labels like "Name (n)". Online/Offline Users use a separate group keyed with an "F" suffix.
    ''' The counter is raised and the label rewritten: a count of 4 becomes "Online Users (5)". The
    ''' row index comes back through insertRow with True; no match returns False.
    ''' </summary>
    Private Function IsFilterGroupExists(group As String, ByRef insertRow As Int16) As Boolean
        Dim i As Integer = 0
        Try
            Dim row = (From r As DataGridViewRow In dgvFilterUsers.Rows Where r.Cells(0).Value IsNot Nothing AndAlso
                               r.Cells(0).Value.ToString.StartsWith(group & " ")).FirstOrDefault

            If row IsNot Nothing Then
                i = row.Index
                Dim query = group
                If group.Equals("Offline Users") OrElse group.Equals("Online Users") Then
                    query += "F"
                End If
                Dim _userGroup As UserGroup = GroupCollection.GetGroup(query)
                If _userGroup IsNot Nothing Then
                    _userGroup.UsersListCount += 1
                    row.Cells(0).Value = group & " (" & _userGroup.UsersListCount & ")"
                End If
                insertRow = CType(i, Int16)
                Return True
            End If

        Catch ex As Exception
            LogData(NameOf(IsFilterGroupExists), ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the index of the first filter row whose text contains "Chat Rooms" anywhere, so
    ''' "Chat Rooms (3)" also matches; otherwise -1.
    ''' </summary>
    Private Function GetFilterChatRoomsIndex() As Integer
        Try
            Dim row = (From r As DataGridViewRow In dgvFilterUsers.Rows Where r.Cells(0).Value IsNot Nothing AndAlso
                       r.Cells(0).Value.ToString.Contains("Chat Rooms")).FirstOrDefault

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
    ''' Needs the whole cell text to equal gname, so a label with a count suffix does not match;
    ''' otherwise -1. On an exception, the error is logged and the Integer default 0 is returned.
    ''' </summary>
    Private Function GetFilterDepartmentsIndex(gname As String) As Integer
        Try
            Dim row = (From r As DataGridViewRow In dgvFilterUsers.Rows Where r.Cells(0).Value IsNot Nothing AndAlso
                     r.Cells(0).Value.ToString.Equals(gname)).FirstOrDefault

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
