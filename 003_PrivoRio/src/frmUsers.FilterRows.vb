' Fills the search grid dgvFilterUsers with rows for users, message-log hits, mail, announcements,
' chat rooms and group chats. Hideuserandgroups hides that search and reloads the regular user
' list from UserCollection. Each add routine follows the same pattern. It takes the current
' RowCount as the new row's index and builds the grid's columns on first use. It then adds a
' one-string row whose fields are joined by TEXT_SEPARATOR, casts cell 0 to TextAndImageCell and
' sets its tag, keys, image and flags. AlertOnStatusChange opens or updates a chat for a watched
' user, and every routine logs and swallows its own exceptions.
Imports OM.Common
Imports System.IO
Imports OM.User
Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds one user under an "Online Users" or "Offline Users" header, and UserHelper.IsOnlineUser
    ''' picks which one. The header and its "...UsersF" entry in GroupCollection are created the
    ''' first time. Online users are inserted directly below their header, while offline users are
    ''' appended at the end. SortFilterGrid runs afterwards in both cases.
    ''' </summary>
    Public Sub AddFilterUsersToGrid(ByVal guser As LUser)
        Try
            ' rows are zero-based, so cnt is the index the next appended row will take. It is read
            ' before the header may be added, and it is bumped by one when the header is added.
            Dim cnt As Integer = dgvFilterUsers.RowCount
            ' -1 means no header index is known yet; it becomes the header's row index when the
            ' header is added below.
            Dim groupCount As Short = -1
            If dgvFilterUsers.ColumnCount = 0 Then
                InitializeFilterUserGrid()
            End If
            ' The null check comes after initialisation, so a Nothing user still leaves the
            ' columns built but adds no row.
            If guser Is Nothing Then
                Return
            End If
            Dim st As OM.User.UserStatus = guser.UserStatus
            Dim img As Image = Modcommon.GetUserPhoto(guser.UserId, guser.UserStatus, True, False, True, True, 1, False, "", "")
            Dim col() As String

            If UserHelper.IsOnlineUser(guser.UserStatus) Then
                If Not IsFilterGroupExists("Online Users", groupCount) Then
                    ' The header text starts with a count of 1, matching the UsersListCount of 1
                    ' set below.
                    Dim groupName As String() = {" Online Users (1)"}
                    dgvFilterUsers.Rows.Add(groupName)
                    Dim font As System.Drawing.Font = Template.USER_GROUP_FONT
                    dgvFilterUsers.Rows(cnt).Height = 20
                    dgvFilterUsers.Item(0, cnt).ReadOnly = True
                    dgvFilterUsers.Item(0, cnt).Style.ForeColor = Color.FromArgb(64, 108, 191)
                    dgvFilterUsers.Item(0, cnt).Style.Font = font
                    groupCount = CShort(cnt)
                    If (GroupCollection.GetGroup("Online UsersF")) Is Nothing Then
                        AddUserGroup("Online UsersF")
                    End If
                    ' UsersListCount is reset to 1 whenever the header is created here, so the
                    ' first user goes right under it.
                    GroupCollection.GetGroup("Online UsersF").UsersListCount = 1
                    Dim groupCell As OM.Common.TextAndImageCell = CType(dgvFilterUsers.Item(0, cnt), OM.Common.TextAndImageCell)
                    groupCell.Image = My.Resources.arrow_down1
                    groupCell.Tag = "G"
                    groupCell.User = False
                    groupCell.IsDefaultGroup = True
                    groupCell.GroupName = "Online UsersF"
                    groupCell.ToolTipText = String.Empty
                    groupCell.DeviceImage = IPRangeHelper.GetDeviceImage(guser.NetworkID)
                    groupCell.IsTerminalClient = guser.IsTerminalClient
                    ' The user row that follows therefore lands one row after the new header.
                    cnt = cnt + 1
                End If

                Dim userlastmessage As String = String.Empty
                ' In Visual Basic, comparing a String with = Nothing is true for both Nothing and
                ' "", so either case yields an empty message field.
                If guser.PersonalMessage = Nothing Then
                    userlastmessage = String.Empty
                Else
                    userlastmessage = guser.PersonalMessage
                End If
                ' The single column value holds name, status, personal message and key, each
                ' followed by TEXT_SEPARATOR.
                col = New String() {guser.Name & TEXT_SEPARATOR & guser.UserStatus.ToString & TEXT_SEPARATOR & userlastmessage & TEXT_SEPARATOR & guser.Key & TEXT_SEPARATOR}
                If groupCount >= 0 Then
                    ' The insert position is the header index plus the group's UsersListCount. For
                    ' example, a header at row 3 with UsersListCount 1 puts the user at row 4. cnt
                    ' is overwritten so that the styling below targets the inserted row rather
                    ' than the last one.
                    cnt = groupCount + GroupCollection.GetGroup("Online UsersF").UsersListCount
                    dgvFilterUsers.Rows.Insert(cnt, col)
                Else
                    dgvFilterUsers.Rows.Add(col)
                End If
                dgvFilterUsers.Rows(cnt).Height = 54
                ' Setting RowTemplate as well makes rows added later default to 54 pixels; headers
                ' are then set to 20 by hand.
                dgvFilterUsers.RowTemplate.Height = 54
                dgvFilterUsers.Item(0, cnt).ReadOnly = True
                Dim userCell As OM.Common.TextAndImageCell = CType(dgvFilterUsers.Item(0, cnt), OM.Common.TextAndImageCell)
                userCell.Image = CropToCircle(img, 21)
                userCell.Tag = "U"
                userCell.User = True
                ' The header carries "Online UsersF" while the online user cell carries "Online
                ' Users"; offline header and user cells both use "Offline UsersF".
                userCell.GroupName = "Online Users"
                userCell.Key = guser.JKey
                userCell.ckey = guser.Key
                userCell.UserId = CInt(guser.UserId)
                userCell.Rank = guser.Rank
                userCell.IsUsersSearch = True
                userCell.status = guser.UserStatus
                userCell.DeviceImage = IPRangeHelper.GetDeviceImage(guser.NetworkID)
                userCell.ToolTipText = String.Empty
                userCell.IsTerminalClient = guser.IsTerminalClient
                dgvFilterUsers.Invalidate()
            Else
                ' Mirrors the online branch, with a grey header, tags "O" and "OU" and no device
                ' image. The user row is always appended rather than inserted, so with an existing
                ' header it need not sit directly beneath it.
                If Not IsFilterGroupExists("Offline Users", groupCount) Then
                    Dim groupName As String() = {" Offline Users (1)"}
                    dgvFilterUsers.Rows.Add(groupName)
                    Dim font As System.Drawing.Font = Template.USER_GROUP_FONT
                    dgvFilterUsers.Rows(cnt).Height = 20
                    dgvFilterUsers.Item(0, cnt).ReadOnly = True
                    dgvFilterUsers.Item(0, cnt).Style.ForeColor = Color.FromArgb(124, 119, 119)
                    dgvFilterUsers.Item(0, cnt).Style.Font = font
                    groupCount = CShort(cnt)
                    If (GroupCollection.GetGroup("Offline UsersF")) Is Nothing Then
                        AddUserGroup("Offline UsersF")
                    End If
                    GroupCollection.GetGroup("Offline UsersF").UsersListCount = 1
                    Dim groupCell As OM.Common.TextAndImageCell = CType(dgvFilterUsers.Item(0, cnt), OM.Common.TextAndImageCell)
                    groupCell.Image = My.Resources.arrow_down_g
                    groupCell.Tag = "O"
                    groupCell.User = False
                    groupCell.IsDefaultGroup = True
                    groupCell.ToolTipText = String.Empty
                    groupCell.GroupName = "Offline UsersF"
                    groupCell.DeviceImage = Nothing
                    cnt = cnt + 1
                End If
                Dim userlastmessage As String = String.Empty
                If guser.PersonalMessage = Nothing Then
                    userlastmessage = String.Empty
                Else
                    userlastmessage = guser.PersonalMessage
                End If
                col = New String() {guser.Name & TEXT_SEPARATOR & guser.UserStatus.ToString & TEXT_SEPARATOR & userlastmessage & TEXT_SEPARATOR & guser.Key & TEXT_SEPARATOR}
                ' cnt is either the old RowCount or one past a header just added, and in both
                ' cases that equals the index Rows.Add assigns.
                dgvFilterUsers.Rows.Add(col)
                dgvFilterUsers.Rows(cnt).Height = 54
                dgvFilterUsers.RowTemplate.Height = 54
                dgvFilterUsers.Item(0, cnt).ReadOnly = True
                Dim userCell As OM.Common.TextAndImageCell = CType(dgvFilterUsers.Item(0, cnt), OM.Common.TextAndImageCell)
                userCell.Image = CropToCircle(img, 21)
                userCell.Tag = "OU"
                userCell.User = True
                userCell.IsUsersSearch = True
                userCell.GroupName = "Offline UsersF"
                userCell.Key = guser.JKey
                userCell.ckey = guser.Key
                userCell.UserId = CInt(guser.UserId)
                userCell.Rank = guser.Rank
                userCell.status = guser.UserStatus
                userCell.DeviceImage = Nothing
                userCell.ToolTipText = String.Empty
            End If
            ' Runs for both branches, once the new row is fully configured.
            SortFilterGrid()
        Catch ex As Exception
            ' A failure part way leaves the row partly configured; it is only logged.
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a message-log hit for a known user as a 54-pixel row flagged IsMessage. The row always
    ''' gets tag "U" and group "Online Users", whatever the user's status. userLog itself is not
    ''' checked for Nothing.
    ''' </summary>
    Public Sub AddFilterLogToGrid(ByVal guser As OM.User.LUser, userLog As OM.OMDB.DTO.UserViewLog)
        Try
            Dim cnt As Integer = dgvFilterUsers.RowCount
            If dgvFilterUsers.ColumnCount = 0 Then
                InitializeFilterUserGrid()
            End If
            If guser Is Nothing Then
                Return
            End If
            Dim st As OM.User.UserStatus = guser.UserStatus
            Dim text As String = ""
            text = userLog.Message
            Dim img As Image = Modcommon.GetUserPhoto(guser.UserId, guser.UserStatus, True, False, True, True, 5, False, "", "")
            ' For a reply, the text is replaced by what HtmlHelper.GetChildReplyMessage returns
            ' for that reply id.
            If Not String.IsNullOrEmpty(userLog.ReplyMessageID) Then
                text = HtmlHelper.GetChildReplyMessage(text, userLog.ReplyMessageID, False, False, False)
            End If
            Dim col() As String
            Dim textToPaint As String = String.Empty
            textToPaint = text
            col = New String() {guser.Name & TEXT_SEPARATOR & guser.UserStatus.ToString & TEXT_SEPARATOR & textToPaint & TEXT_SEPARATOR & guser.Key & TEXT_SEPARATOR}
            dgvFilterUsers.Rows.Add(col)
            dgvFilterUsers.Rows(cnt).Height = 54
            dgvFilterUsers.RowTemplate.Height = 54
            dgvFilterUsers.Item(0, cnt).ReadOnly = True
            Dim userCell As OM.Common.TextAndImageCell = CType(dgvFilterUsers.Item(0, cnt), OM.Common.TextAndImageCell)
            userCell.Image = CropToCircle(img, 21)
            userCell.Tag = "U"
            userCell.User = True
            userCell.GroupName = "Online Users"
            userCell.Key = guser.JKey
            userCell.message = text
            ' An edited message shows its update time; otherwise CreatedTime is converted by
            ' ToDateTime.
            If userLog.UpdatedDate.HasValue Then
                userCell.MsgDate = userLog.UpdatedDate.Value
            Else
                userCell.MsgDate = ToDateTime(userLog.CreatedTime)
            End If
            userCell.MsgDateOnly = userLog.CreatedDateOnly
            userCell.messageId = userLog.MessageID
            userCell.UserId = guser.UserId
            userCell.IsMessage = True
            userCell.Rank = guser.Rank
            userCell.IsUsersSearch = True
            userCell.status = guser.UserStatus
            userCell.DeviceImage = IPRangeHelper.GetDeviceImage(guser.NetworkID)
            userCell.ToolTipText = String.Empty
            dgvFilterUsers.Invalidate()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Turns one search hit into a row, choosing the kind in this order: a person (positive UserID,
    ''' not an announcement), mail, announcement, chat room, then group chat. Each branch must add
    ''' the row at index cnt and set c. The shared tail then sizes the row and fills the message,
    ''' date and id fields from c.
    ''' </summary>
    Public Sub AddFilterLogSearchToGrid(ByVal userLog As OM.OMDB.DTO.UserViewLog)
        Dim c As OM.Common.TextAndImageCell = Nothing
        Dim img As Image = Nothing
        Dim photoKey As String = Nothing
        Try
            Dim text As String
            Dim cnt As Integer = dgvFilterUsers.RowCount
            If dgvFilterUsers.ColumnCount = 0 Then
                InitializeFilterUserGrid()
            End If
            text = ""
            text = userLog.Message
            If Not String.IsNullOrEmpty(userLog.ReplyMessageID) Then
                text = HtmlHelper.GetChildReplyMessage(text, userLog.ReplyMessageID, False, False, False)
            End If
            ' Empty text on a file log falls back to its file name, and a remaining Nothing
            ' becomes "". This keeps Contains and Replace below from running on Nothing.
            If String.IsNullOrEmpty(text) Then
                If userLog.IsFile = True Then
                    text = userLog.FileName
                End If
                If text Is Nothing Then
                    text = String.Empty
                End If
            End If
            If Not IS_WINDOWS_10 Then
                text = ReplaceEmojiToCode(text)
            End If

            ' Only text containing a CRLF pair is flattened and cut to 30 characters; a long
            ' single-line text, or one with only bare LFs, is kept whole. Removing vbLf first
            ' turns each CRLF into a lone CR, which the last Replace drops, so "ab" & vbCrLf &
            ' "cd" becomes "abcd".
            If text.Contains(vbCrLf) Then
                text = text.Replace(vbLf, "").Replace(vbCrLf, "").Replace(vbCr, "")
                If text.Length > 30 Then
                    text = Strings.Left(text, 30)
                End If
            End If
            Dim textToPaint As String = String.Empty
            textToPaint = text

            ' Announcements are excluded here even when they carry a UserID, so they reach their
            ' own branch.
            If userLog.UserID > 0 AndAlso userLog.IsAnnouncement <> True Then
                Dim col() As String
                ' If the id lookup fails, names are tried: the sender's for type "R", otherwise
                ' the recipient's and then the sender's. If nothing resolves, the hit is dropped
                ' with no row added.
                Dim usr As LUser = UserCollection.GetUser(CInt(userLog.UserID))
                If usr Is Nothing Then
                    If userLog.Type = "R" Then
                        usr = UserCollection.GetUserByName(userLog.FromName)
                    Else
                        usr = UserCollection.GetUserByName(userLog.ToName)
                        If usr Is Nothing Then
                            usr = UserCollection.GetUserByName(userLog.FromName)
                        End If
                    End If
                End If
                If usr Is Nothing Then
                    Return
                End If
                Dim st As OM.User.UserStatus = usr.UserStatus
                img = Modcommon.GetUserPhoto(usr.UserId, usr.UserStatus, True, False, True, True, 5, False, "", "")
                ' The row shows the log's FromName, not the resolved user's name, together with
                ' that user's status and key.
                col = New String() {userLog.FromName & TEXT_SEPARATOR & usr.UserStatus.ToString & TEXT_SEPARATOR & textToPaint & TEXT_SEPARATOR & usr.Key & TEXT_SEPARATOR}
                dgvFilterUsers.Rows.Add(col)
                c = CType(dgvFilterUsers.Item(0, cnt), OM.Common.TextAndImageCell)
                c.UserId = usr.UserId
                c.Tag = "U"
                c.Key = usr.JKey
                c.ckey = usr.Key
            ElseIf userLog.IsMail = True Then
                Dim col() As String
                ' Mail rows use MessageID as their key and keep Type in Mailsent. Their icon is
                ' set here and left uncropped by the check after the branches.
                col = New String() {userLog.FromName & TEXT_SEPARATOR & userLog.MessageID & TEXT_SEPARATOR}
                dgvFilterUsers.Rows.Add(col)
                img = My.Resources.c_mail_1
                c = CType(dgvFilterUsers.Item(0, cnt), OM.Common.TextAndImageCell)
                c.Tag = "M"
                c.User = True
                c.DeviceImage = Nothing
                c.ToolTipText = String.Empty
                c.ckey = userLog.MessageID
                c.UserId = 0
                c.GroupName = "Chat Rooms"
                c.Mailsent = userLog.Type
                c.Image = img
            ElseIf userLog.IsAnnouncement = True Then
                Dim col() As String
                ' Announcement keys append "/Announce" to MessageID, both in the row text and in
                ' ckey.
                col = New String() {userLog.FromName & TEXT_SEPARATOR & userLog.MessageID & "/Announce" & TEXT_SEPARATOR}
                dgvFilterUsers.Rows.Add(col)
                img = My.Resources.announcement_s
                c = CType(dgvFilterUsers.Item(0, cnt), OM.Common.TextAndImageCell)
                c.Tag = "A"
                c.User = True
                c.DeviceImage = Nothing
                c.ToolTipText = String.Empty
                c.ckey = userLog.MessageID & "/Announce"
                c.UserId = 0
                c.GroupName = "Chat Rooms"
                c.Image = img
            ElseIf userLog.IsChatRoom = True Then
                Dim col() As String
                img = My.Resources.c_hash
                ' Room name and photo come from the stored room. When the room is missing,
                ' photoKey stays Nothing and ckey falls back to GroupChatKey.
                Dim room As OM.OMDB.DTO.ChatRoom = Modcommon.OMDB.GetChatRoom(userLog.GroupChatKey)
                Dim name As String = ""
                If room IsNot Nothing Then
                    name = room.ChatRoomName
                End If
                If room IsNot Nothing Then
                    photoKey = room.PhotoKey
                End If

                ' The photo is read from CHATROOM_PHOTO_SMALL_PATH only when RoomProfileHelper
                ' reports it exists; otherwise the hash icon stays.
                If Not RoomProfileHelper.ProfileExists(photoKey) Then
                    img = My.Resources.c_hash
                Else
                    img = CropToCircle(ImageFromFile(IO.Path.Combine(Modcommon.CHATROOM_PHOTO_SMALL_PATH, photoKey), False, False), 21)
                End If
                col = New String() {userLog.FromName & TEXT_SEPARATOR & userLog.GroupChatKey & TEXT_SEPARATOR}
                dgvFilterUsers.Rows.Add(col)
                c = CType(dgvFilterUsers.Item(0, cnt), OM.Common.TextAndImageCell)
                c.Tag = "CU"
                c.UserId = 0
                c.GroupName = "Chat Rooms"
                If room IsNot Nothing Then
                    c.chatroomid = room.ChatRoomID
                    c.ckey = room.ChatRoomKey
                Else
                    c.ckey = userLog.GroupChatKey
                End If
            ElseIf userLog.IsGroupChat = True Then
                'group chat
                Dim col() As String
                col = New String() {userLog.FromName & TEXT_SEPARATOR & textToPaint & TEXT_SEPARATOR & userLog.GroupChatKey & TEXT_SEPARATOR}
                dgvFilterUsers.Rows.Add(col)
                c = CType(dgvFilterUsers.Item(0, cnt), OM.Common.TextAndImageCell)
                img = My.Resources.c_gc
                ' The group-chat icon has three sources, tried in order. When Subject is set and
                ' FileName is not empty, it is a 26×26 image from TEMP_PATH named by FileName. For
                ' plugin chats it is the plugin's "<name>.png" at 36×36. Otherwise, or when the
                ' file is missing, the default icon stays.
                If userLog.Subject IsNot Nothing AndAlso Not String.IsNullOrEmpty(userLog.FileName) Then
                    Dim pPath As String = IO.Path.Combine(Modcommon.TEMP_PATH, userLog.FileName)
                    If IO.File.Exists(pPath) Then
                        img = ImageHandler.GetProfileImage(pPath, 26, 26)
                    End If

                ElseIf PluginServices.IsPluginGroupChat(userLog.GroupChatKey) = True Then
                    Dim pName As String = PluginServices.GetPluginNameFromKey(userLog.GroupChatKey)
                    Dim pPath As String = IO.Path.Combine(Modcommon.TEMP_PATH, String.Format("{0}.png", pName))
                    If IO.File.Exists(pPath) Then
                        img = ImageHandler.GetProfileImage(pPath, 36, 36)
                    End If
                End If
                c.Tag = "GC"
                c.chatroomid = userLog.GroupChatKey
                c.ckey = userLog.GroupChatKey
                c.GroupName = "Group chat"
            End If
            dgvFilterUsers.Rows(cnt).Height = 54
            dgvFilterUsers.RowTemplate.Height = 54
            dgvFilterUsers.Item(0, cnt).ReadOnly = True
            ' Mail and announcement icons are kept as set; every other image is cropped to a
            ' circle with CropToCircle(img, 21).
            If img IsNot Nothing AndAlso userLog.IsMail <> True AndAlso userLog.IsAnnouncement <> True Then
                c.Image = CropToCircle(img, 21)
            End If
            c.User = True
            c.message = text
            ' Same date rule as in AddFilterLogToGrid.
            If userLog.UpdatedDate.HasValue Then
                c.MsgDate = userLog.UpdatedDate.Value
            Else
                c.MsgDate = ToDateTime(userLog.CreatedTime)
            End If
            c.MsgDateOnly = userLog.CreatedDateOnly
            c.messageId = userLog.MessageID
            c.IsMessage = True
            c.IsUsersSearch = True
            c.ToolTipText = String.Empty
            dgvFilterUsers.Invalidate()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a user row for group browsing, always appended at the end, under the user's own
    ''' Groupname and with no header row.
    ''' </summary>
    Public Sub AddFilterGroupUsersToGrid(ByVal guser As OM.User.LUser)
        Try
            Dim cnt As Integer = dgvFilterUsers.RowCount
            If dgvFilterUsers.ColumnCount = 0 Then
                InitializeFilterUserGrid()
            End If
            If guser Is Nothing Then
                Return
            End If
            Dim st As OM.User.UserStatus = guser.UserStatus
            Dim img As Image = Modcommon.GetUserPhoto(guser.UserId, guser.UserStatus, True, False, True, True, 5, False, "", "")
            Dim textToPaint As String
            Dim col() As String
            textToPaint = String.Empty
            If guser.PersonalMessage = Nothing Then
                textToPaint = String.Empty
            Else
                textToPaint = guser.PersonalMessage
            End If
            col = New String() {guser.Name & TEXT_SEPARATOR & guser.UserStatus.ToString & TEXT_SEPARATOR & textToPaint & TEXT_SEPARATOR & guser.Key & TEXT_SEPARATOR}
            dgvFilterUsers.Rows.Add(col)
            dgvFilterUsers.Rows(cnt).Height = 54
            dgvFilterUsers.RowTemplate.Height = 54
            dgvFilterUsers.Item(0, cnt).ReadOnly = True
            Dim userCell As OM.Common.TextAndImageCell = CType(dgvFilterUsers.Item(0, cnt), OM.Common.TextAndImageCell)
            userCell.Image = CropToCircle(img, 21)
            'need to show in their respective groups so had to change the status to online or offline
            If guser.UserStatus <> OM.User.UserStatus.Offline AndAlso (guser.UserStatus <> OM.User.UserStatus.OfflineMobile OrElse Modcommon.DISPLAY_MOBILE_STATUS_ONLINE) Then
                userCell.Tag = "U"
            Else
                userCell.Tag = "OU"
            End If
            userCell.User = True
            userCell.GroupName = guser.Groupname
            userCell.Key = guser.JKey
            userCell.UserId = CInt(guser.UserId)
            userCell.status = guser.UserStatus
            ' Only rows tagged "U" get a device image.
            If userCell.Tag = "U" Then
                userCell.DeviceImage = IPRangeHelper.GetDeviceImage(guser.NetworkID)
            End If
            userCell.ToolTipText = String.Empty
            dgvFilterUsers.Invalidate()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing while the recent tab is selected; otherwise it hides the search grid and
    ''' rebuilds the regular list.
    ''' </summary>
    Public Sub Hideuserandgroups()
        Try
            If RECENT_TAB_SELECTED Then
                Return
            End If
            If dgvFilterUsers.Visible Then
                frmMain.HideSearch(False, True, False, False)
            End If

            ' The users are fetched before ClearUsers, so the loop below has the full list to add
            ' back.
            Dim users As OM.User.UserInfo() = UserCollection.GetUsers
            ClearUsers()
            ' BeginBulkLoad is paired with an EndBulkLoad in each of the two branches at the end.
            BeginBulkLoad()
            ' ClearUsers leaves the grid built, so AddUsersToGrid no longer lists the own row first: listed here as at sign-in.
            If ExClient.Client().Authenticated AndAlso (ALL_USERS_TAB_SELECTED OrElse SHOW_FAVOURITE_USERS = False) Then LoadCurrentUser()
            For Each user As UserInfo In users
                ' The signed-in user's id is skipped in the loop, so its row comes only from
                ' LoadCurrentUser above.
                If user.UserId <> ExClient.Client().UserId Then
                    AddUsersToGrid(user, False, True)
                End If
            Next
            ' In favourites mode outside the All Users tab, only the user count is shown.
            ' Otherwise chat rooms and AI chats are appended after the users.
            If SHOW_FAVOURITE_USERS AndAlso Not ALL_USERS_TAB_SELECTED Then
                ShowAllUsersCount()
                EndBulkLoad()
            Else
                AddChatRooms()
                AddAIChats()
                EndBulkLoad()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("Hideuserandgroups", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Acts only for users registered in AlertUserStatusChange, and returns at once during
    ''' sign-out. If no chat form exists for the user's key, a chat window is opened. Otherwise the
    ''' tab's ExtendsChatArgs are passed to that form's AlertOnStatusMessage.
    ''' </summary>
    Private Sub AlertOnStatusChange(ruser As LUser)
        Try
            Dim chatf As frmChat
            If ExClient.Signout Then
                Return
            End If
            If AlertUserStatusChange.CheckUserExists(ruser.UserId) Then
                If ICHAT_TABS.IsChatFormExsits(ruser.Key) = False Then
                    ICHAT_TABS.OpenChatWindow(ruser, Nothing, True, False, False, True, False, True, False)
                Else
                    If ICHAT_TABS.IsChatFormExsits(ruser.Key) Then
                        chatf = CType(ICHAT_TABS.GetChatForm(ruser.Key), frmChat)
                    End If
                    Dim exArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(ruser.Key)
                    chatf.AlertOnStatusMessage(exArg)
                End If
                ' The user is removed after one alert, so it must be registered again before
                ' another alert is raised.
                AlertUserStatusChange.RemoveUser(ruser.UserId)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("AlertOnStatusChange", ex)
        End Try
    End Sub


End Class
