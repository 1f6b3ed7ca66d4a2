Imports OM.Common
Imports OM.User

''' <summary>
''' Contact-list members the rest of the client calls: the row of a key, tabs, pause of
''' notifications, photos, favourites and the rows of chat rooms and AI chats.
''' </summary>
Partial Public Class frmUsers
    Inherits Form

    ''' <summary>Offsets of the status image inside a row, set by the cell painting.</summary>
    Private xaxis As Integer
    Private yaxis As Integer

#Region "Rows"

    ''' <summary>A row's text in userstable: the fields joined by TXTSEPARATOR, in the order the comparers read.</summary>
    Private Function JoinValuesOfDataTable(name As String, celltype As String, status As String, key As String, groupname As String,
                                           customgroupid As String, customgroupname As String, isdefaultgroup As String,
                                           isfromrecenttab As String, sortorder As Integer) As String
        Return String.Join(TXTSEPARATOR, {name, celltype, status, key, groupname, customgroupid, customgroupname, isdefaultgroup, isfromrecenttab, CStr(sortorder)})
    End Function

    ''' <summary>The index in userstable (and the grid) of the row whose key field is key, or -1.</summary>
    Private Function GetRowIndex(key As String) As Integer
        Try
            For i As Integer = 0 To userstable.Rows.Count - 1
                Dim parts = Split(CStr(userstable.Rows(i)(0)), TXTSEPARATOR)
                If parts.Length > 3 AndAlso parts(3).Equals(key) Then Return i
            Next
        Catch ex As Exception
            LogData("GetRowIndex", ex)
        End Try
        Return -1
    End Function

    Private Function GetDataGridViewRow(key As String) As DataGridViewRow
        Dim index = GetRowIndex(key)
        If index < 0 OrElse index >= dgvUsers.Rows.Count Then Return Nothing
        Return dgvUsers.Rows(index)
    End Function

    ''' <summary>Replaces the text of the row with the given key (and cell type) by newRow.</summary>
    Private Sub ChangeUserTable(key As String, newRow As String, celltype As String)
        Try
            For i As Integer = 0 To userstable.Rows.Count - 1
                Dim parts = Split(CStr(userstable.Rows(i)(0)), TXTSEPARATOR)
                If parts.Length > 3 AndAlso parts(3).Equals(key) AndAlso parts(1).Equals(celltype) Then
                    userstable.Rows(i)(0) = newRow
                    dgvUsers.InvalidateRow(i)
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogData("ChangeUserTable", ex)
        End Try
    End Sub

    ''' <summary>Repaints the row of a chat (unread mark, typing, status).</summary>
    Public Sub UpdateCellValue(key As String)
        Try
            Dim index = GetRowIndex(key)
            If index >= 0 AndAlso index < dgvUsers.Rows.Count Then dgvUsers.InvalidateRow(index)
        Catch ex As Exception
            LogData("UpdateCellValue", ex)
        End Try
    End Sub

    ''' <summary>Selects the row of key in the list; scroll brings it into view.</summary>
    Public Sub ChangeUserSelection(key As String, Optional scroll As Boolean = True)
        Try
            Dim index = GetRowIndex(key)
            If index < 0 OrElse index >= dgvUsers.Rows.Count Then Exit Sub
            dgvUsers.ClearSelection()
            dgvUsers.Rows(index).Selected = True
            If scroll AndAlso Not dgvUsers.Rows(index).Displayed Then dgvUsers.FirstDisplayedScrollingRowIndex = index
        Catch ex As Exception
            LogData("ChangeUserSelection", ex)
        End Try
    End Sub

    Private Function GetDataGridVisible() As DataGridView
        Return If(dgvFilterUsers.Visible, dgvFilterUsers, dgvUsers)
    End Function

    Public Sub FocusUserGrid(key As String)
        Try
            If Not String.IsNullOrEmpty(key) Then ChangeUserSelection(key)
            GetDataGridVisible().Focus()
        Catch ex As Exception
            LogData("FocusUserGrid", ex)
        End Try
    End Sub

    ''' <summary>Closes the search results and shows the contact list again.</summary>
    Public Sub HideFilterUsers()
        Try
            dgvFilterUsers.Visible = False
            dgvFilterUsers.Rows.Clear()
            SelIndex = -1
            dgvUsers.Visible = True
            SetNoUserText()
        Catch ex As Exception
            LogData("HideFilterUsers", ex)
        End Try
    End Sub

    ''' <summary>"No users" shows only when the visible list is empty.</summary>
    Private Sub SetNoUserText()
        Try
            lblNouser.Visible = GetDataGridVisible().RowCount = 0
            If lblNouser.Visible Then
                lblNouser.Text = If(RECENT_TAB_SELECTED, ChangeLanguageForText("No recent chats"), ChangeLanguageForText("No users"))
            End If
        Catch ex As Exception
            LogData("SetNoUserText", ex)
        End Try
    End Sub

    ''' <summary>Empties the list (sign-out); the rows come back with the next roster.</summary>
    Public Sub ClearUsers()
        Try
            userstable.Rows.Clear()
            Hideuserstable.Rows.Clear()
            ' the grid's column, the table and the default groups are made if not yet (row count 0 needs AllowUserToAddRows off)
            InitializeUserGrid(True)
            dgvFilterUsers.Rows.Clear()
            SetNoUserText()
        Catch ex As Exception
            LogData("ClearUsers", ex)
        End Try
    End Sub

#End Region

#Region "Favourites"

    Private Shared Function IsFavouriteUser(userId As String) As Boolean
        Return FavouriteHelper.CheckFavouriteUsersExists(CStr(userId))
    End Function

    Private Shared Function IsFavouriteGroup(groupName As String) As Boolean
        Return FavouriteHelper.CheckFavouriteGroupsExists(groupName)
    End Function

    Private Shared Function IsFavouriteChatRoom(roomKey As String) As Boolean
        Return FavouriteHelper.CheckFavouriteChatRoomsExists(roomKey)
    End Function

#End Region

#Region "Tabs"

    ''' <summary>Raised when the All / Favourite / Recent tab changes (StatusNotificationHelper listens).</summary>
    Public Sub RaiseTabChangedEvent()
        RaiseEvent TabChanged()
    End Sub

    Public Sub ShowAllUsers()
        Try
            ALL_USERS_TAB_SELECTED = True
            RECENT_TAB_SELECTED = False
            ReloadTab()
        Catch ex As Exception
            LogData("ShowAllUsers", ex)
        End Try
    End Sub

    Public Sub ShowAllUserTab()
        ShowAllUsers()
    End Sub

    ''' <summary>
    ''' The favourites tab (the custom groups); with selectTab False only refreshed while it is the
    ''' tab shown (SHOW_FAVOURITE_USERS is the setting that offers the tab).
    ''' </summary>
    Public Sub ShowFavouriteUsers(Optional selectTab As Boolean = True)
        Try
            If Not selectTab AndAlso (ALL_USERS_TAB_SELECTED OrElse RECENT_TAB_SELECTED) Then Exit Sub
            ALL_USERS_TAB_SELECTED = False
            RECENT_TAB_SELECTED = False
            ReloadTab()
        Catch ex As Exception
            LogData("ShowFavouriteUsers", ex)
        End Try
    End Sub

    ''' <summary>The server confirmed a change of a custom group (ToDoDelegateArgTask): the favourites are shown again.</summary>
    Private Sub ShowFavouriteUsers(m As OM.Packet.protocol.client.Message)
        Try
            BeginInvoke(New MethodInvoker(Sub() ShowFavouriteUsers(False)))
        Catch ex As Exception
            LogData("ShowFavouriteUsers", ex)
        End Try
    End Sub

    Public Sub ShowRecentUsers(Optional key As String = "")
        Try
            ALL_USERS_TAB_SELECTED = False
            RECENT_TAB_SELECTED = True
            ReloadTab()
            If Not String.IsNullOrEmpty(key) Then ChangeUserSelection(key)
        Catch ex As Exception
            LogData("ShowRecentUsers", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the grid for the selected tab: All (departments or names, then chat rooms and
    ''' assistants), Favourite (the custom groups, "Favorites" first) or Recent (the chats with a
    ''' last message, newest first).
    ''' </summary>
    Private Sub ReloadTab()
        Try
            If dgvFilterUsers.Visible Then HideFilterUsers()
            If ExClient.Client() IsNot Nothing AndAlso ExClient.Client().Authenticated Then
                If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then
                    ClearUsers()
                    BeginBulkLoad()
                    LoadRecentChats()
                    EndBulkLoad()
                    SortRecentGrid()
                    SetGridRowCount()
                ElseIf SHOW_FAVOURITE_USERS AndAlso Not ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED Then
                    ClearUsers()
                    BeginBulkLoad()
                    InitializeUserGrid(True)
                    ShowCustomGroupsInfavorites()
                    ShowAllUsersCount()
                    EndBulkLoad()
                Else
                    ' as at sign-in: the own row first, then the others, the chat rooms and assistants
                    ClearUsers()
                    BeginBulkLoad()
                    LoadCurrentUser()
                    For Each info In UserCollection.GetUsers()
                        Dim u = TryCast(info, LUser)
                        If u IsNot Nothing AndAlso u.UserId <> ExClient.Client().UserId Then AddUsersToGrid(u, False, True)
                    Next
                    AddChatRooms()
                    AddAIChats()
                    EndBulkLoad()
                End If
            End If
            dgvUsers.Invalidate()
            SetTabColors()
            SetNoUserText()
            ' the tab shown is kept for the next start (Actions.LoadDefaultMainOptions reads it)
            Dim opts = UserSettings.GetDisplayOptions()
            opts.AllUsersTab = ALL_USERS_TAB_SELECTED
            opts.RecentTab = RECENT_TAB_SELECTED
            UserSettings.SetDisplayOptions(opts)
            RaiseTabChangedEvent()
        Catch ex As Exception
            LogData("ReloadTab", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The recent tab's rows: each contact, chat room and assistant with a message in the log
    ''' (with "Show Only Opened Chats", only those whose chat is open).
    ''' </summary>
    Private Sub LoadRecentChats()
        InitializeUserGrid(False)
        For Each info In UserCollection.GetUsers()
            Dim u = TryCast(info, LUser)
            If u Is Nothing OrElse u.UserId = ExClient.Client().UserId Then Continue For
            If SHOWONLY_OPENEDCHATS AndAlso Not ICHAT_TABS.IsChatFormExsits(u.Key) Then Continue For
            Dim log = OMLOGDB.GetRecentSingleChat(u.UserId)
            If log Is Nothing Then Continue For
            Dim incoming = "R".Equals(log.Type)
            AddRecentUser(u, If(log.IsFile.GetValueOrDefault() AndAlso String.IsNullOrEmpty(log.Message), log.FileName, log.Message),
                          incoming, incoming AndAlso log.IsUnread.GetValueOrDefault(), log.FromName, CDate(log.CreatedTime))
        Next
        For Each room In OMDB.GetChatRooms()
            If SHOWONLY_OPENEDCHATS AndAlso Not ICHAT_TABS.IsGroupChatFormExsits(room.GetRoomKey) Then Continue For
            Dim log = OMLOGDB.GetRecentLog(room.GetRoomKey)
            If log IsNot Nothing Then AddRecentChatRoom(room, If(log.IsFile.GetValueOrDefault() AndAlso String.IsNullOrEmpty(log.Message), log.FileName, log.Message),
                                                        "R".Equals(log.Type), log.IsUnread.GetValueOrDefault(), log.FromName, CDate(log.CreatedTime))
        Next
        If ALLOW_AI_ASSISTANTS Then
            For Each c In OMDB.GetActiveAIChats()
                Dim key = OM.Plugin.Func.GetPluginGroupChatKey("Obo", CStr(c.AIChatID))
                If OMLOGDB.GetRecentLog(key) IsNot Nothing Then AddAIChatToRecentGrid(key)
            Next
        End If
    End Sub

    Private Sub lblAllUser_Click(sender As Object, e As EventArgs) Handles lblAllUser.Click
        ShowAllUsers()
    End Sub

    Private Sub lblFavouriteUser_Click(sender As Object, e As EventArgs) Handles lblFavouriteUser.Click
        ShowFavouriteUsers()
    End Sub

    Private Sub lblRecent_Click(sender As Object, e As EventArgs) Handles lblRecent.Click
        ShowRecentUsers()
    End Sub

    ''' <summary>Ctrl+A / Ctrl+F / Ctrl+R switch the tabs; True when the key was used.</summary>
    Private Function ChangeTab(e As KeyEventArgs) As Boolean
        Select Case e.KeyCode
            Case Keys.A : ShowAllUsers()
            Case Keys.F : ShowFavouriteUsers()
            Case Keys.R : ShowRecentUsers()
            Case Else : Return False
        End Select
        Return True
    End Function

#End Region

#Region "Notifications"

    ''' <summary>
    ''' Pauses message notifications for the time the menu item names; the end time and the
    ''' caption are saved so LoadPauseNotification restores the pause after a restart.
    ''' </summary>
    Private Sub PauseNotifications(menu As ToolStripMenuItem)
        Try
            If menu.Checked Then
                menu.Checked = False
                StopPauseNotificationTimer()
                Exit Sub
            End If
            For Each m In {mnuFor30minutes, mnuFor1hour, mnuFor2hours, mnuUntilTomorrow}
                m.Checked = m Is menu
            Next
            Select Case True
                Case menu Is mnuFor30minutes : _PauseNotifyTime = Now.AddMinutes(30)
                Case menu Is mnuFor1hour : _PauseNotifyTime = Now.AddHours(1)
                Case menu Is mnuFor2hours : _PauseNotifyTime = Now.AddHours(2)
                Case Else : _PauseNotifyTime = Today.AddDays(1)
            End Select
            _PauseNotifymenu = menu
            OMDB.SaveSettingstoDB("PauseNotify", _PauseNotifyTime.ToString("yyyy-MM-dd HH:mm:ss") & TXTSEPARATOR & menu.Text)
            frmMain.SetSystemTrayIcon(My.Resources.om_p1)
            StartPauseNotificationsTimer()
        Catch ex As Exception
            LogData("PauseNotifications", ex)
        End Try
    End Sub

#End Region

#Region "Photos and status"

    ''' <summary>A contact's photo changed: repaint the rows that show it.</summary>
    Public Sub SetUserPhoto(userId As Long, photo As Image)
        Try
            Dim u = UserCollection.GetUser(userId)
            If u Is Nothing Then Exit Sub
            UpdateCellValue(u.Key)
        Catch ex As Exception
            LogData("SetUserPhoto", ex)
        End Try
    End Sub

    ''' <summary>EventHandlers.SetUserPhoto is raised off the UI thread.</summary>
    Private Sub ThreadSetUserPhoto(userId As Integer, img As Image)
        Try
            BeginInvoke(New MethodInvoker(Sub() SetUserPhoto(userId, img)))
        Catch ex As Exception
            LogData("ThreadSetUserPhoto", ex)
        End Try
    End Sub

    Private Sub ThreadSetChatRoomPhoto(roomKey As String, img As Image, path As String)
        Try
            BeginInvoke(New MethodInvoker(Sub() UpdateCellValue(roomKey)))
        Catch ex As Exception
            LogData("ThreadSetChatRoomPhoto", ex)
        End Try
    End Sub

    ''' <summary>A contact's presence or personal message changed: its row is repainted and resorted.</summary>
    Public Sub ChangePersonalMessageAndStatus(u As LUser, Optional oldStatus As UserStatus = UserStatus.None)
        Try
            UpdateCellValue(u.Key)
            If SHOW_FAVOURITE_USERS Then ChangeStatusForFavoriteUser(u, oldStatus)
            If oldStatus <> u.UserStatus Then SortGrid()
        Catch ex As Exception
            LogData("ChangePersonalMessageAndStatus", ex)
        End Try
    End Sub

    Private Sub ChangeStatusForFavoriteUser(u As LUser, oldStatus As UserStatus)
        Try
            If IsFavouriteUser(CStr(u.UserId)) Then UpdateCellValue(u.Key)
        Catch ex As Exception
            LogData("ChangeStatusForFavoriteUser", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows or hides the photos in the list as HIDE_PHOTO says (the start and the settings set it
    ''' first).
    ''' </summary>
    Public Sub ShowProfilePicture()
        Try
            mnuShowProfilePicture.Checked = Not HIDE_PHOTO
            dgvUsers.Invalidate()
        Catch ex As Exception
            LogData("ShowProfilePicture", ex)
        End Try
    End Sub

    ''' <summary>Menu View ▸ Show Profile Picture: turns the photos on or off and keeps the choice.</summary>
    Private Sub mnuShowProfilePicture_Click(sender As Object, e As EventArgs) Handles mnuShowProfilePicture.Click
        Try
            HIDE_PHOTO = Not HIDE_PHOTO
            Dim opts = UserSettings.GetDisplayOptions()
            opts.HidePhoto = HIDE_PHOTO
            UserSettings.SetDisplayOptions(opts)
            ShowProfilePicture()
        Catch ex As Exception
            LogData("mnuShowProfilePicture_Click", ex)
        End Try
    End Sub

#End Region

#Region "Chat rooms and AI chats"

    ''' <summary>The "Chat Rooms" header row.</summary>
    Public Sub AddChatRoomGroup()
        Try
            AddUserGroup("Chat Rooms")
            ' the header stays when its last room goes, so a room added again finds it
            If GetRowIndex("Chat Rooms") < 0 Then AddUserToDataTable("Chat Rooms", "C")
        Catch ex As Exception
            LogData("AddChatRoomGroup", ex)
        End Try
    End Sub

    ''' <summary>The chat rooms the user is in (local database), under the "Chat Rooms" header.</summary>
    Public Sub AddChatRooms()
        Try
            Dim rooms As List(Of OM.OMDB.DTO.ChatRoom) = OMDB.GetChatRooms()
            If rooms Is Nothing OrElse rooms.Count = 0 Then Exit Sub
            If dgvUsers.ColumnCount = 0 Then InitializeUserGrid(True)
            AddChatRoomGroup()
            ' the header counts the rooms added below (AddChatRoomsToGrid adds one each)
            GroupCollection.GetGroup("Chat Rooms").UsersListCount = 0
            For Each r In rooms
                ' The own role in the room, and all its members as its count (as the room sync counts them).
                Dim members = OMDB.GetChatRoomUsers(r.ChatRoomID)
                Dim ownMember = members.FirstOrDefault(Function(m) m.ServerUserID = ExClient.Client().UserId)
                ' a row already listed (a sign-in lists the rooms twice; an edit rewrites the row) gives way to this one
                RemoveUserFromDataTable(r.ChatRoomKey, "CU")
                AddChatRoomsToGrid(r.ChatRoomKey, r.ChatRoomName, r.ChatRoomID, If(ownMember Is Nothing, "", ownMember.Role), CStr(members.Count), r.ChatRoomNotification.GetValueOrDefault(True), False,
                                   r.LeaveRoom.GetValueOrDefault(), r.AdminOnlyChat.GetValueOrDefault(), r.PhotoKey)
            Next
            SortGrid()
            dgvUsers.RowCount = userstable.Rows.Count
        Catch ex As Exception
            LogData("AddChatRooms", ex)
        End Try
    End Sub

    Public Sub InvodeDeleteChatRoomInGrid(roomName As String, roomKey As String)
        Try
            BeginInvoke(New MethodInvoker(Sub() DeleteChatRoomInGrid(roomKey)))
        Catch ex As Exception
            LogData("InvodeDeleteChatRoomInGrid", ex)
        End Try
    End Sub

    ''' <summary>The AI assistants set up by the user, under the "AI Assistants" header, keyed as the Obo plug-in keys their chats.</summary>
    Public Sub AddAIChats()
        Try
            If RECENT_TAB_SELECTED Then Exit Sub
            ' the user's assistants (when allowed) and, with the Obo plug-in on, the Obo bot (id -1)
            Dim chats As List(Of OM.OMDB.DTO.AIChat) = Actions.GetActiveAIChatsWithObo()
            If chats Is Nothing OrElse chats.Count = 0 Then Exit Sub
            If dgvUsers.ColumnCount = 0 Then InitializeUserGrid(True)
            AddUserGroup("AI Assistants")
            AddUserToDataTable("AI Assistants", "AI")
            For Each c In chats
                ' the bot's chat is the plug-in's own ("obo"), its icon the one the plug-in writes (obo.png)
                Dim key = If(c.AIChatID < 0, OM.Plugin.Func.GetPluginGroupChatKey("Obo"), OM.Plugin.Func.GetPluginGroupChatKey("Obo", CStr(c.AIChatID)))
                Dim name As String = String.Empty
                Dim imgPath = If(c.AIChatID < 0, IO.Path.Combine(TEMP_AI_CHAT_PATH, c.ProviderName & ".png"), Actions.GetAiChatImagePath(key, name))
                Dim rcitem As New RecentInfo With {.key = key, .ChatRoomID = c.AIChatID, .ChatRoomName = c.AIChatName, .ModelName = c.ModelName}
                If Not String.IsNullOrEmpty(imgPath) AndAlso IO.File.Exists(imgPath) Then
                    rcitem.cellImg = CropToCircle(ImageHandler.GetProfileImage(imgPath, 36, 36), 21)
                Else
                    rcitem.cellImg = ProviderImageHelper.GetDefaultImage(TEMP_AI_CHAT_PATH)
                End If
                RecentCollection.Add(key, rcitem)
                AddUserToDataTable(c.AIChatName, "AIU", UserStatus.Offline, key, "AI Assistants", CStr(c.AIChatID))
            Next
            SortGrid()
            dgvUsers.RowCount = userstable.Rows.Count
        Catch ex As Exception
            LogData("AddAIChats", ex)
        End Try
    End Sub

    ''' <summary>Reloads the AI assistants' rows after one was added, changed or removed.</summary>
    Public Sub RefreshAIChats()
        Try
            For i As Integer = userstable.Rows.Count - 1 To 0 Step -1
                Dim parts = Split(CStr(userstable.Rows(i)(0)), TXTSEPARATOR)
                If parts.Length > 1 AndAlso (parts(1) = "AIU" OrElse parts(1) = "AI") Then userstable.Rows.RemoveAt(i)
            Next
            AddAIChats()
            dgvUsers.RowCount = userstable.Rows.Count
            dgvUsers.Invalidate()
        Catch ex As Exception
            LogData("RefreshAIChats", ex)
        End Try
    End Sub

    Public Sub UpdateAiChatInGrid(key As String, name As String, serverUrl As String, providerName As String, modelName As String)
        Try
            Dim recent = RecentCollection.GetRecent(key)
            If recent IsNot Nothing Then
                recent.ChatRoomName = name
                recent.ModelName = modelName
            End If
            Dim index = GetRowIndex(key)
            If index < 0 Then Exit Sub
            Dim parts = Split(CStr(userstable.Rows(index)(0)), TXTSEPARATOR)
            parts(0) = name
            ChangeUserTable(key, String.Join(TXTSEPARATOR, parts), "AIU")
        Catch ex As Exception
            LogData("UpdateAiChatInGrid", ex)
        End Try
    End Sub

    Public Sub DeleteAIChatInGrid(key As String)
        Try
            Dim index = GetRowIndex(key)
            If index < 0 Then Exit Sub
            userstable.Rows.RemoveAt(index)
            dgvUsers.RowCount = userstable.Rows.Count
            dgvUsers.Invalidate()
        Catch ex As Exception
            LogData("DeleteAIChatInGrid", ex)
        End Try
    End Sub

#End Region

#Region "Recent tab"

    Public Function IsExistsInRecent(key As String) As Boolean
        Return RecentCollection.CheckRecentExists(key) OrElse NewRecentUsersHelper.CheckRecentUserExists(key)
    End Function

    ''' <summary>
    ''' A chat had activity (message, file, call...): it goes to the top of the recent list; an
    ''' incoming message in a chat that is not active marks it unread (orange).
    ''' </summary>
    Public Sub ChangeRecentTabUserGrid(key As String, Optional isActive As Boolean = False, Optional lastMessage As String = "",
                                       Optional isGroupChat As Boolean = False, Optional isChatRoom As Boolean = False,
                                       Optional isOutgoing As Boolean = False, Optional isVoiceCall As Boolean = False,
                                       Optional displayName As String = "", Optional isAnnouncement As Boolean = False,
                                       Optional replyMessageID As String = "", Optional arg11 As Boolean = False, Optional arg12 As String = "",
                                       Optional isAcknowledgement As Boolean = False, Optional isHtml As Boolean = False, Optional arg15 As Object = Nothing,
                                       Optional fromName As String = "", Optional isRSSingleChat As Boolean = False, Optional isFile As Boolean = False,
                                       Optional arg19 As Boolean = False, Optional isVotedMessage As Boolean = False, Optional isDraft As Boolean = False,
                                       Optional isTyping As Boolean = False, Optional isReactMessage As Boolean = False)
        Try
            If String.IsNullOrEmpty(key) Then Exit Sub
            Dim isUnread = Not isActive AndAlso Not isOutgoing AndAlso Not String.IsNullOrEmpty(lastMessage)
            If isUnread Then
                NewRecentUsersHelper.AddRecentUser(key, False, isGroupChat OrElse isChatRoom)
                SetRecentTabToOrangecolor(key)
            End If
            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then
                If isChatRoom Then
                    Dim room = OMDB.GetChatRoom(key)
                    If room IsNot Nothing Then AddRecentChatRoom(room, lastMessage, Not isOutgoing, isUnread, displayName, Now)
                ElseIf isGroupChat Then
                    AddGroupchatToRecentGrid(key, True, isActive, lastMessage, isGroupChat, False, isOutgoing, isVoiceCall)
                Else
                    Dim u = TryCast(UserCollection.GetUser(UserID(key)), LUser)
                    If u IsNot Nothing Then AddRecentUser(u, lastMessage, Not isOutgoing, isUnread, displayName, Now)
                End If
                SortRecentGrid()
                SetGridRowCount()
                dgvUsers.Invalidate()
                SetNoUserText()
            End If
            SetRecentTabCount()
        Catch ex As Exception
            LogData("ChangeRecentTabUserGrid", ex)
        End Try
    End Sub

    ''' <summary>A contact's row in the recent tab with its last message (the row text stays, RecentInfo carries the message).</summary>
    Private Sub AddRecentUser(u As LUser, lastMessage As String, incoming As Boolean, isUnread As Boolean, fromName As String, updated As Date)
        Dim recent = RecentCollection.GetRecent(u.Key)
        If recent Is Nothing Then
            recent = New RecentInfo With {.key = u.Key, .isrecenttab = True,
                                          .cellImg = CropToCircle(GetUserPhoto(CInt(u.UserId), u.UserStatus, True, False, True, True, 2, True, "", ""), 21)}
        End If
        If Not String.IsNullOrEmpty(lastMessage) Then recent.lastmsg = FormatLastMessage(Nothing, lastMessage)
        recent.incoming = incoming
        recent.FromName = fromName
        recent.IsUnread = isUnread
        recent.NewMessage = isUnread OrElse (recent.NewMessage AndAlso incoming)
        recent.MessageUpdatedDate = updated
        RecentCollection.Add(u.Key, recent)
        AddUserToDataTable(u.Name, If(UserHelper.IsOnlineUser(u.UserStatus), "U", "OU"), u.UserStatus, u.Key, u.Groupname, "", "", False, True, True)
    End Sub

    ''' <summary>A chat room's row in the recent tab (kind CU, as the chat rooms of the all tab).</summary>
    Private Sub AddRecentChatRoom(room As OM.OMDB.DTO.ChatRoom, lastMessage As String, incoming As Boolean, isUnread As Boolean, fromName As String, updated As Date)
        Dim key = room.GetRoomKey
        Dim recent = RecentCollection.GetRecent(key)
        If recent Is Nothing Then
            recent = New RecentInfo With {.key = key, .isrecenttab = True, .isChatRoom = True, .ChatRoomID = CStr(room.ChatRoomID), .ChatRoomName = room.GetRoomName}
            recent.cellImg = If(RoomProfileHelper.ProfileExists(room.PhotoKey),
                                CropToCircle(ImageFromFile(IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, room.PhotoKey), False, False), 21), My.Resources.c_hash)
        End If
        If Not String.IsNullOrEmpty(lastMessage) Then recent.lastmsg = FormatLastMessage(Nothing, lastMessage)
        recent.incoming = incoming
        recent.FromName = fromName
        recent.NewMessage = isUnread OrElse (recent.NewMessage AndAlso incoming)
        recent.MessageUpdatedDate = updated
        RecentCollection.Add(key, recent)
        AddUserToDataTable(room.GetRoomName, "CU", OM.User.UserStatus.Offline, key, "Chat Rooms", CStr(room.ChatRoomID), "", False, True, True)
    End Sub

    Public Sub AddOpenChatwindowToRecentGrid(key As String, isGroupChat As Boolean, isChatRoom As Boolean, isOutgoing As Boolean, isActive As Boolean)
        ChangeRecentTabUserGrid(key, isActive, String.Empty, isGroupChat, isChatRoom, isOutgoing)
    End Sub

    Public Sub AddAnnoucementToRecentGrid(msgid As String, isUnread As Boolean, recent As Object)
        ChangeRecentTabUserGrid(msgid, Not isUnread, String.Empty, False, False, False, False, String.Empty, True)
    End Sub

    ''' <summary>An unread chat is drawn orange in the recent list until it is opened.</summary>
    Public Sub SetRecentTabToOrangecolor(key As String)
        OrangeChatHelper.AddChat(key)
        SetMessageCountforRecentTab()
        UpdateCellValue(key)
    End Sub

    Public Sub ClearRecentTabOrangecolor(key As String, isGroupChat As Boolean, isChatRoom As Boolean)
        OrangeChatHelper.RemoveChat(key)
        SetMessageCountforRecentTab()
        UpdateCellValue(key)
    End Sub

    ''' <summary>The recent tab shows the number of unread chats (painted from its Tag).</summary>
    Public Sub SetMessageCountforRecentTab()
        Try
            lblRecent.Tag = OrangeChatHelper.ChatCount()
            lblRecent.Invalidate()
        Catch ex As Exception
            LogData("SetMessageCountforRecentTab", ex)
        End Try
    End Sub

    Public Sub SetRecentTabCount()
        SetMessageCountforRecentTab()
    End Sub

    Public Sub ShowRecentLabel()
        lblRecent.Visible = True
    End Sub

    Public Sub HideRecentLabel()
        lblRecent.Visible = False
    End Sub

    Public Sub ShowFavoriteLabel()
        lblFavouriteUser.Visible = True
    End Sub

    Public Sub HideFavoriteLabel()
        lblFavouriteUser.Visible = False
    End Sub

    ''' <summary>A group chat's title in the recent list (the name kept for it), else its key.</summary>
    Public Function CreateGroupChatTitleforRecentTab(key As String) As String
        Try
            Dim recent = RecentCollection.GetRecent(key)
            If recent IsNot Nothing AndAlso Not String.IsNullOrEmpty(recent.ChatRoomName) Then Return recent.ChatRoomName
        Catch ex As Exception
            LogData("CreateGroupChatTitleforRecentTab", ex)
        End Try
        Return key
    End Function

    Public Sub ChangeGroupChatTitleinRecentList(title As String, key As String)
        Try
            Dim recent = RecentCollection.GetRecent(key)
            If recent IsNot Nothing Then recent.ChatRoomName = title
            UpdateCellValue(key)
        Catch ex As Exception
            LogData("ChangeGroupChatTitleinRecentList", ex)
        End Try
    End Sub

    Public Sub ChangeImageInRecentTab(key As String, image As Image)
        Try
            Dim recent = RecentCollection.GetRecent(key)
            If recent IsNot Nothing Then recent.cellImg = image
            UpdateCellValue(key)
        Catch ex As Exception
            LogData("ChangeImageInRecentTab", ex)
        End Try
    End Sub

    Public Sub ChangePhotoInRecentGrid(u As LUser)
        UpdateCellValue(u.Key)
    End Sub

    ''' <summary>A contact signed in from another resource: its recent entry moves to the new key.</summary>
    Public Sub ChangeUserKey(u As LUser, newKey As String)
        Try
            If u.Key = newKey Then Exit Sub
            RecentCollection.ChangeKey(u.Key, newKey)
            UpdateCellValue(u.Key)
        Catch ex As Exception
            LogData("ChangeUserKey", ex)
        End Try
    End Sub

#End Region

#Region "Selection and view"

    Public Sub ClearSelectedUser()
        dgvUsers.ClearSelection()
    End Sub

    Public Sub ClearSelectedUsers()
        dgvUsers.ClearSelection()
        dgvFilterUsers.ClearSelection()
    End Sub

    Public Sub ClearSelectedUserPopupview()
        If Not DEFAULTVIEW Then ClearSelectedUsers()
    End Sub

    ''' <summary>Ticks the View menu item of the window view in use.</summary>
    Public Sub CheckedWindowview(view As String)
        mnuTabbed.Checked = view = WindowViewType.Tabbed.ToString()
        mnuPopup.Checked = view = WindowViewType.Popup.ToString()
        mnuSingle.Checked = view = WindowViewType.Single.ToString()
    End Sub

    ''' <summary>Stores the window view (Tabbed, Popup...) and the sort chosen for the list; empty values are kept.</summary>
    Public Sub SaveDisplayOptions(view As String, sortType As String)
        Try
            If Not String.IsNullOrEmpty(view) Then
                Dim opts = UserSettings.GetDisplayOptions()
                opts.WindowView = view
                UserSettings.SetDisplayOptions(opts)
                CheckedWindowview(view)
            End If
            If Not String.IsNullOrEmpty(sortType) Then
                Dim sortOpts = UserSettings.GetSortOptions()
                sortOpts.sorttype = sortType
                UserSettings.SetSortOptions(sortOpts)
            End If
        Catch ex As Exception
            LogData("SaveDisplayOptions", ex)
        End Try
    End Sub

#End Region

#Region "Keys, menus and groups"

    ''' <summary>Shows "press Enter to search the messages" under the results ("S" search, "B" more below).</summary>
    Private Sub PressEnterLabelSearchLog(kind As String)
        lblSearchBottom.Text = If(kind = "B", ChangeLanguageForText("Press Enter for more messages"), ChangeLanguageForText("Press Enter to search messages"))
        lblSearchBottom.Visible = True
    End Sub

    Private Sub HidePressEnterLabelSearchLog(scroll As Boolean)
        lblSearchBottom.Visible = False
    End Sub

    ''' <summary>Typing in the list starts a search with the typed character.</summary>
    Private Sub StartToSearchUser(dgv As DataGridView, ch As String)
        frmMain.ShowSearch(ch)
    End Sub

    ''' <summary>The key of the contact or chat in a row (-1: the current row).</summary>
    Private Function GetRowKey(dgv As DataGridView, rowIndex As Integer) As String
        If rowIndex < 0 AndAlso dgv.CurrentRow IsNot Nothing Then rowIndex = dgv.CurrentRow.Index
        If rowIndex < 0 OrElse rowIndex >= dgv.RowCount Then Return String.Empty
        Dim cell = TryCast(dgv.Item(0, rowIndex), TextAndImageCell)
        Return If(cell Is Nothing, String.Empty, cell.ckey)
    End Function

    ''' <summary>Opens the chat with the contact of the row (-1: the row the list points at).</summary>
    Private Sub ShowChat(dgv As DataGridView, rowIndex As Integer)
        Try
            ' -1: the highlighted row, else the first contact (row 1, under its group's heading)
            If rowIndex < 0 Then rowIndex = If(GetCell(dgv, SelIndex) IsNot Nothing AndAlso GetCell(dgv, SelIndex).mrow, SelIndex, 1)
            Dim cell = TryCast(If(rowIndex >= 0 AndAlso rowIndex < dgv.RowCount, dgv.Item(0, rowIndex), Nothing), TextAndImageCell)
            ' the search's rows carry their contact in Key
            If cell IsNot Nothing AndAlso String.IsNullOrEmpty(cell.ckey) AndAlso cell.Key IsNot Nothing Then cell.ckey = cell.Key.Bare
            If cell Is Nothing OrElse String.IsNullOrEmpty(cell.ckey) Then Exit Sub
            Select Case CStr(cell.Tag)
                Case "CU"
                    ChatRoom.CreateChatRoomForm(ExClient.Client(), CLng(cell.chatroomid))
                Case "AIU"
                    ' the assistant's chat opens in the Obo plug-in
                    Dim m As New OM.Packet.protocol.client.Message With {.Id = OM.Plugin.Func.GetKeyFromPluginGroupChatKey("Obo", cell.ckey)}
                    ' the Obo bot's own chat opens on openseparatewindow, an assistant's on openchat
                    m.SetAttribute(If(OM.Plugin.Func.IsOboChat(cell.ckey), "openseparatewindow", "openchat"), "1")
                    PluginServices.SendMessageToPlugin("Obo", m)
                Case "GC"
                    ICHAT_TABS.OpenGroupChat(New OM.Packet.Jid(cell.ckey), True, True, False, True, "", False, False, "", False)
                Case Else
                    Dim u = TryCast(UserCollection.GetUser(UserID(cell.ckey)), LUser)
                    If u Is Nothing OrElse u.UserId = ExClient.Client().UserId Then Exit Sub
                    Actions.OpenChatWindow(u)
            End Select
            If dgvFilterUsers.Visible Then HideFilterUsers()
        Catch ex As Exception
            LogData("ShowChat", ex)
        End Try
    End Sub

    Private Sub ShowChat(dgv As DataGridView, cell As DataGridViewCell)
        ShowChat(dgv, cell.RowIndex)
    End Sub

    ''' <summary>A group chat's last message as the recent list shows it: plain text, an incoming one after its sender's name.</summary>
    Private Function FormatLastMessage(log As OM.OMDB.DTO.RecentLog, msg As String) As String
        Dim text = RegexHelper.RemoveHTMLTag(msg, True)
        If log IsNot Nothing AndAlso "R".Equals(log.Type) AndAlso Not String.IsNullOrEmpty(log.FromName) Then text = log.FromName & ": " & text
        Return text
    End Function

    ''' <summary>Opens the chat with the selected contact and sends the picture on the clipboard there.</summary>
    Private Sub SendClipBoardImage(dgv As DataGridView)
        Try
            If Not Clipboard.ContainsImage() Then Exit Sub
            ShowChat(dgv, -1)
            Dim chat = GetChatForm(GetRowKey(dgv, -1))
            If chat IsNot Nothing Then chat.mnuSendClipboardImage.PerformClick()
        Catch ex As Exception
            LogData("SendClipBoardImage", ex)
        End Try
    End Sub

    ''' <summary>A file dropped on a chat room's row goes to that room (its chat opens): path, else the dropped files.</summary>
    Private Sub DropFileInChatRoom(chatRoomID As Long, e As DragEventArgs, path As String)
        Try
            Dim chat As ChatMaster = ChatRoom.CreateChatRoomForm(ExClient.Client(), chatRoomID)
            If chat Is Nothing Then Exit Sub
            If Not String.IsNullOrEmpty(path) Then
                chat.SendDropFile(path)
            ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
                For Each f As String In CType(e.Data.GetData(DataFormats.FileDrop), String())
                    If IO.File.Exists(f) Then chat.SendDropFile(f)
                Next
            End If
        Catch ex As Exception
            LogData("DropFileInChatRoom", ex)
        End Try
    End Sub

    ''' <summary>A file dropped on a contact's row is sent in the chat with them (opened if needed).</summary>
    Private Sub DragFiletoUserlist(u As LUser, path As String)
        Try
            Dim chat As ChatMaster
            If ICHAT_TABS.IsChatFormExsits(u.Key) Then
                chat = ICHAT_TABS.GetChatForm(u.Key)
            Else
                chat = ICHAT_TABS.OpenChatWindow(u, Nothing, True, False, False, True, False, False, False)
            End If
            If chat IsNot Nothing Then chat.SendDropFile(path)
        Catch ex As Exception
            LogData("DragFiletoUserlist", ex)
        End Try
    End Sub

    ''' <summary>Opens or closes every group of the list.</summary>
    Private Sub ExpandHideGroupsAll(dgv As DataGridView, expand As Boolean)
        Try
            If expand Then ExpandAllUserInDataTable() Else CollapseAllUserInDataTable()
            dgv.RowCount = userstable.Rows.Count
            dgv.Invalidate()
        Catch ex As Exception
            LogData("ExpandHideGroupsAll", ex)
        End Try
    End Sub

    ''' <summary>Opens or closes the group of a header row (HideUserRow / ShowUserRow keep the closed groups).</summary>
    Private Sub ExpandHideGroups(dgv As DataGridView, rowIndex As Integer, groupName As String, tag As Object)
        Try
            Dim isOpen = If(groupName = "Offline Users", Not _hideofflineusers, Not HideGroupHelper.CheckGroupExists(groupName.Trim()))
            If isOpen Then HideUserRow(dgv, groupName) Else ShowUserRow(dgv, groupName)
            SetGridRowCount()
            dgv.Invalidate()
        Catch ex As Exception
            LogData("ExpandHideGroups", ex)
        End Try
    End Sub

    ''' <summary>The context menu of a row, at the row (menu key) or at x, y.</summary>
    Private Sub ShowMenuInUserlist(dgv As DataGridView, rowIndex As Integer, x As Integer, y As Integer)
        Try
            If rowIndex < 0 OrElse rowIndex >= dgv.RowCount Then Exit Sub
            SetUserMenuItems(TryCast(dgv.Item(0, rowIndex), TextAndImageCell))
            Dim r = dgv.GetRowDisplayRectangle(rowIndex, False)
            mnuUser.Show(dgv, If(x = 0 AndAlso y = 0, New Point(r.Left + 20, r.Bottom), New Point(x, y)))
        Catch ex As Exception
            LogData("ShowMenuInUserlist", ex)
        End Try
    End Sub

    ''' <summary>The header counts of the search results are painted from the groups: repaint.</summary>
    Private Sub ChangeFilterCustomGroupsCount(count As Integer)
        dgvFilterUsers.Invalidate()
    End Sub

    Private Sub ChangeFilterChatRoomsCount(count As Integer)
        dgvFilterUsers.Invalidate()
    End Sub

    Private Sub ChangeFilterAIChatsCount(count As Integer)
        dgvFilterUsers.Invalidate()
    End Sub

    Private Sub ChangeChatRoomsCount(dgv As DataGridView, delta As Integer)
        UpdateCellValue("Chat Rooms")
    End Sub

    ''' <summary>A custom group in the favourites tab, with its member count.</summary>
    Private Sub AddCustomChatGrouptoFavorites(customGroupID As String, customGroupName As String, count As Integer, expand As Boolean, sortOrder As Integer)
        Try
            ' The header's count is painted from the group collection, where a department keeps its own.
            Dim group = GroupCollection.GetGroup(customGroupName)
            If group Is Nothing OrElse group.IsCustomGroup Then
                group = New UserGroup With {.Groupname = customGroupName, .UsersListCount = count, .IsCustomGroup = True}
                GroupCollection.Add(customGroupName, group)
            End If
            AddGroupToFavoriteGrid(group, customGroupID, customGroupName, expand, sortOrder)
        Catch ex As Exception
            LogData("AddCustomChatGrouptoFavorites", ex)
        End Try
    End Sub

    ''' <summary>The recent list is rebuilt while it is shown.</summary>
    Private Sub AutoRefreshRecentTab()
        If RECENT_TAB_SELECTED Then ShowRecentUsers()
    End Sub

    Private Sub ThreadShowRecentUsersCount()
        Try
            BeginInvoke(New MethodInvoker(AddressOf SetRecentTabCount))
        Catch ex As Exception
            LogData("ThreadShowRecentUsersCount", ex)
        End Try
    End Sub

    ''' <summary>A contact's new photo also goes to the tab of the chat with them.</summary>
    Private Sub ChangePhotoInChatTab(u As LUser)
        Try
            If ICHAT_TABS Is Nothing Then Exit Sub
            ICHAT_TABS.ChangeTabTitleAndImage(u.Key, u.Name, UserServices.GetUserPhotoPath(u, u.Name))
        Catch ex As Exception
            LogData("ChangePhotoInChatTab", ex)
        End Try
    End Sub

    ''' <summary>Who is on leave changed (EventHandlers.SetUserLeaves / SetUserLeave): their rows are repainted.</summary>
    Private Sub OnSetUserLeaves(userIDs As List(Of Long))
        For Each id In userIDs
            OnSetUserLeave(id)
        Next
    End Sub

    Private Sub OnSetUserLeave(userID As Long)
        Try
            Dim u = UserCollection.GetUser(userID)
            If u IsNot Nothing Then BeginInvoke(New MethodInvoker(Sub() UpdateCellValue(u.Key)))
        Catch ex As Exception
            LogData("OnSetUserLeave", ex)
        End Try
    End Sub

#End Region

End Class
