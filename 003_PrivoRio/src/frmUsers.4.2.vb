' Builds and maintains the contact list shown in two grids: the main grid dgvUsers and the search
' grid dgvFilterUsers. It restores saved sort, favourite and pause-notification settings, then
' adds the signed-in user's own row under a header that depends on SORT_VIEW. Chat room, custom
' group, AI chat and department rows are added, edited or removed through the same steps each
' time: a RecentInfo entry in RecentCollection, a row in the user table or filter grid, and a
' count in GroupCollection. Each visible group has a twin whose name ends in "F" that holds the
' filter grid's counts. InitializeUserGrid creates the default groups, key tables and column, so
' it must run before rows are added; AddFavoriteChatRoomsToGrid calls it itself when the grid has
' no columns.
Imports System.IO
Imports OM.Common
Imports OM.Common.Localization
Imports OM.Common.Modcommon
Imports OM.Packet
Imports OM.User

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Restores saved settings first, then marks the user Online and adds a group header plus the
    ''' user's own row to the data table. Under group sort the header is the user's own group. Under
    ''' name sort it is "Online Users", which is added only if missing.
    ''' </summary>
    Sub LoadCurrentUser()
        Dim lthreadid As String
        Dim i As Integer
        Dim index As Short

        lthreadid = String.Empty
        Try
            ' The inner Try keeps settings restore apart, so a failure there is logged under its
            ' own tag and the header and own row are still added.
            Try
                ' Until presence has arrived, photos are hidden by forcing HIDE_PHOTO on; nothing
                ' here turns it back off.
                If ExClient.Client().ReceivedPresense = False Then
                    If HIDE_PHOTO = False Then
                        HIDE_PHOTO = True
                    End If
                End If

                Dim favouritegroup As FavouriteGroups = UserSettings.GetFavouriteGroups
                If favouritegroup IsNot Nothing Then
                    FavouriteHelper.SetFavouriteGroups(favouritegroup.cbm)
                End If

                Dim sortOpts As SortOptions = UserSettings.GetSortOptions()
                If sortOpts IsNot Nothing Then
                    ' The sort type is stored as text and compared with each enum value converted
                    ' by CStr. Any other stored value leaves SORT_VIEW and both menu checks
                    ' unchanged.
                    Select Case sortOpts.sorttype
                        Case CStr(SortType.Groups)
                            SORT_VIEW = SortType.Groups
                            mnuSortGroups.Checked = True
                        Case CStr(SortType.Name)
                            SORT_VIEW = SortType.Name
                            mnuSortName.Checked = True
                    End Select
                End If
            Catch ex As Exception
                LogData("LoadCurrentUser1", ex)
            End Try

            frmMain.lblUsername.Text = ExClient.Client().Displayname
            ' Status is set before the own row is added at the end, so that row takes the Online
            ' status.
            ExClient.Client().UserStatus = OM.Packet.protocol.client.ShowType.Online
            i = dgvUsers.RowCount
            If SORT_VIEW = SortType.Groups Then
                ' Header rows use the marker "G" and status -1, the same as department headers in
                ' the filter grid.
                AddUserToDataTable(ExClient.Client().Groupname, "G", -1, "", "", "", "", False, False, False, 0)
                Dim ugroup As UserGroup = GroupCollection.GetGroup(ExClient.Client().Groupname)
                If ugroup IsNot Nothing Then
                    ' Both counts restart at zero because IncreaseGroupCount below counts the
                    ' user's own row into this group.
                    ugroup.UsersListCount = 0
                    ugroup.OfflineUsersListCount = 0
                End If
                i = i + 1
            ElseIf SORT_VIEW = SortType.Name Then
                ' add online group
                If IsGroupExists("Online Users", index) = False Then
                    AddUserToDataTable("Online Users", "G", -1, "", "", "", "", False, False, False, 0)

                    Dim ugroup As UserGroup = GroupCollection.GetGroup("Online Users")
                    If ugroup IsNot Nothing Then
                        ugroup.UsersListCount = 0
                    End If

                    ' The Online Users count is set to 1 here for the user's own row, because the
                    ' increase at the end targets the user's group name, not this header.
                    GroupCollection.GetGroup("Online Users").UsersListCount = 1
                End If

            End If
            Dim sGroupName As String = String.Empty
            Dim groupKey As String = ""
            ' In VB a String compared with = Nothing is also True when it is empty, so both null
            ' and "" give String.Empty.
            If ExClient.Client().PersonalMessage = Nothing Then
                sGroupName = String.Empty
            Else
                sGroupName = ExClient.Client().PersonalMessage
            End If

            ' The row's group key must match the header added above: "Online Users" under name
            ' sort, the user's own group otherwise.
            If SORT_VIEW = SortType.Name Then
                groupKey = "Online Users"
            Else
                groupKey = ExClient.Client().Groupname
            End If

            AddUserToDataTable(ExClient.Client().Displayname, "U", ExClient.Client().UserStatus, ExClient.Client().UserKey, groupKey, "", "", False, False, False, 0)
            IncreaseGroupCount(ExClient.Client().Groupname, True)

            i = i + 1
            dgvUsers.Invalidate()
            ' When an idle timeout is set and the settings database is open, idle is saved as
            ' enabled along with that minute value.
            If IDLE_MIN.Equals("") = False AndAlso OMDB IsNot Nothing Then
                OMDB.SaveSettingstoDB("chkIdle", "True")
                OMDB.SaveSettingstoDB("cboIdle", IDLE_MIN)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores a pause saved as "end time, TXTSEPARATOR, menu label" under "PauseNotify". It does
    ''' nothing if a pause is already running. An expired pause clears the setting. Otherwise it
    ''' checks the matching menu item, sets the tray icon and starts the pause timer.
    ''' </summary>
    Sub LoadPauseNotification()
        Try
            If IS_PAUSE_NOTIFY = True Then Exit Sub
            Dim result As String = OMDB.GetSettingsValue("PauseNotify", "", False)
            If result IsNot Nothing AndAlso String.IsNullOrEmpty(result) = False Then
                ' arr(0) is the end time and arr(1) the menu label. A value with no separator has
                ' no arr(1); the exception it raises is caught and logged below.
                Dim arr() As String = Split(result, TXTSEPARATOR)
                _PauseNotifyTime = ToDateTime(arr(0))
                ' Example: a saved end time ten minutes in the past counts as expired, so the
                ' setting is blanked and nothing is restored. An end time with a year below 1900
                ' skips this check and is restored.
                If _PauseNotifyTime.Year >= 1900 AndAlso _PauseNotifyTime <= DateTime.Now Then
                    OMDB.SaveSettingstoDB("PauseNotify", "")
                    Exit Sub
                End If
                ' Labels must match exactly. An unknown label checks no item and leaves
                ' _PauseNotifymenu as it was, but the icon and timer below are still set.
                Select Case arr(1)
                    Case "For 30 minutes"
                        mnuFor30minutes.Checked = True
                        _PauseNotifymenu = mnuFor30minutes
                    Case "For 1 hour"
                        mnuFor1hour.Checked = True
                        _PauseNotifymenu = mnuFor1hour
                    Case "For 2 hours"
                        mnuFor2hours.Checked = True
                        _PauseNotifymenu = mnuFor2hours
                    Case "Until Tomorrow"
                        mnuUntilTomorrow.Checked = True
                        _PauseNotifymenu = mnuUntilTomorrow
                End Select
                ' The mail icon is used while UNREAD_MAIL is positive; otherwise om_p1 is used.
                If UNREAD_MAIL > 0 Then
                    frmMain.SetSystemTrayIcon(My.Resources.om_mail)
                Else
                    frmMain.SetSystemTrayIcon(My.Resources.om_p1)
                End If
                StartPauseNotificationsTimer()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The filter grid gets one read-only text-and-image column at index 0 that fills the grid
    ''' width, and the grid is sorted ascending on it.
    ''' </summary>
    Private Sub InitializeFilterUserGrid()
        Try
            Dim ImageColumn As TextAndImageColumn = New OM.Common.TextAndImageColumn()
            ImageColumn.Image = My.Resources.arrow_down1
            ImageColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            ImageColumn.ReadOnly = True
            ImageColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgvFilterUsers.Columns.Insert(0, ImageColumn)
            dgvFilterUsers.Sort(dgvFilterUsers.Columns(0), System.ComponentModel.ListSortDirection.Ascending)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Both tables are keyed on their single "cellgrid" column. The column and key are created only
    ''' while a table has no columns, so repeated calls leave existing schemas untouched.
    ''' </summary>
    Sub InitializeUserTable()
        Try
            If userstable.Columns.Count = 0 Then
                userstable.Columns.Add("cellgrid")
                userstable.PrimaryKey = New DataColumn() {userstable.Columns("cellgrid")}
            End If
            If Hideuserstable.Columns.Count = 0 Then
                Hideuserstable.Columns.Add("cellgrid")
                Hideuserstable.PrimaryKey = New DataColumn() {Hideuserstable.Columns("cellgrid")}
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Sub ChangeHidePhoto()
        Try
            HIDE_PHOTO = UserSettings.GetDisplayOptions().HidePhoto
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up the main grid in a fixed order: default groups (unless addgroups is False), virtual
    ''' mode, key tables, then the row count, and finally the image column. The column is added only
    ''' when the grid has none, so a second call adds no duplicate.
    ''' </summary>
    Sub InitializeUserGrid(Optional addgroups As Boolean = True)
        Try
            Dim ImageColumn As TextAndImageColumn
            Dim bsuccess As Boolean
            If addgroups = True Then
                CreateDefaultGroups()
            End If
            dgvUsers.AllowUserToAddRows = False
            ' In virtual mode the DataGridView raises CellValueNeeded to fetch cell values instead
            ' of storing them, which is why the row count is set from the tables right after.
            dgvUsers.VirtualMode = True
            InitializeUserTable()
            SetGridRowCount()
            ImageColumn = New OM.Common.TextAndImageColumn()
            If dgvUsers.Columns.Count = 0 Then
                ImageColumn.Image = My.Resources.arrow_down1
                ImageColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                ImageColumn.ReadOnly = True
                ' The 20-pixel template height matches the height used for group header rows
                ' elsewhere.
                dgvUsers.RowTemplate.Height = 20
                ImageColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                dgvUsers.Columns.Insert(0, ImageColumn)
                bsuccess = RemoveColumninGrid(0)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An existing group is left as it is, so its counts are kept; only a new group is added, with
    ''' its count at 0.
    ''' </summary>
    Public Sub AddUserGroup(ByVal groupName As String)
        Try

            If GroupCollection.CheckGroupExists(groupName) = True Then
                Exit Sub
            End If
            Dim usergroup As UserGroup
            usergroup = New UserGroup
            usergroup.Groupname = groupName
            usergroup.UsersListCount = 0
            GroupCollection.Add(groupName, usergroup)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each visible group has a filter twin ending in "F". "AI Assistants" pairs with "AI ChatF",
    ''' and "GroupsF" holds the filter count for custom groups.
    ''' </summary>
    Private Sub CreateDefaultGroups()
        Try
            AddUserGroup("Offline Users")
            AddUserGroup("Offline UsersF")
            AddUserGroup("Online Users")
            AddUserGroup("Online UsersF")
            AddUserGroup("Chat Rooms")
            AddUserGroup("Chat RoomsF")
            AddUserGroup("AI Assistants")
            AddUserGroup("AI ChatF")
            AddUserGroup("GroupsF")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Removes the chat room from the grid
    ''' </summary>
    Sub DeleteChatRoomInGrid(ByVal oldchatroomkey As String)
        Try
            Dim lThreadId As String = String.Empty

            ' While the filter grid is showing, the search is closed through frmMain before the
            ' row is removed.
            If dgvFilterUsers.Visible = True Then
                frmMain.HideSearch(False, True, False, False)
            End If
            RemoveUserFromDataTable(oldchatroomkey, "CU")
            If GroupCollection.GetGroup("Chat Rooms") IsNot Nothing Then
                ' The count is lowered only while it is positive, so it never goes below zero, and
                ' the header count in the grid changes by -1 only in that case.
                If GroupCollection.GetGroup("Chat Rooms").UsersListCount > 0 Then
                    GroupCollection.GetGroup("Chat Rooms").UsersListCount = GroupCollection.GetGroup("Chat Rooms").UsersListCount - 1
                    ChangeChatRoomsCount(dgvUsers, -1)
                End If
            End If

        Catch ex As Exception
            LogData("DeleteChatRoomInGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the user's photo in the chat tab, then has the grid cell for the user's key
    ''' redrawn.
    ''' </summary>
    Sub ChangeUserDetailfromServer(ByVal ruser As LUser)
        Try
            ChangePhotoInChatTab(ruser)
            UpdateCellValue(ruser.Key)
        Catch ex As Exception
            LogData("ChangeUserDetailfromServer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the room's RecentInfo, if one exists, with the decoded name, role, member count,
    ''' leave flag and image. It then rewrites the table row, redraws the cell and re-sorts
    ''' whichever grid is active: the recent grid if that tab is selected, the main grid otherwise.
    ''' </summary>
    Sub EditChatRoomsInGrid(ByVal chatroomkey As String, ByVal oldchatroomname As String, ByVal newchatroomname As String, Optional ByVal role As String = "", Optional ByVal userscount As String = "", Optional ByVal isnotify As Boolean = True, Optional ByVal leavechatroom As Boolean = True, Optional ByVal AdminOnlyChat As Boolean = True, Optional ByVal photokey As String = "")
        Try
            Dim lThreadID As String = String.Empty
            Dim i As Integer

            i = dgvUsers.Rows.Count

            Dim recent As RecentInfo
            recent = RecentCollection.GetRecent(chatroomkey)
            If recent IsNot Nothing Then
                newchatroomname = Func.HttpHtmlDecode(newchatroomname)
                recent.ChatRoomName = newchatroomname
                recent.role = role
                recent.chatroomUserscount = userscount
                recent.LeaveChatroom = leavechatroom

                ' With no saved profile for photokey the default hash icon is used. Otherwise the
                ' small photo file named by photokey is loaded and cropped to a circle of size 21.
                If RoomProfileHelper.ProfileExists(photokey) = False Then
                    recent.cellImg = My.Resources.c_hash
                Else
                    recent.cellImg = CropToCircle(ImageFromFile(Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photokey), False, False), 21)
                End If
            End If

            ' The row is rewritten as a "CU" entry under "Chat Rooms" with the Inactive status
            ' text, keyed by the room key.
            ChangeUserTable(chatroomkey, JoinValuesOfDataTable(newchatroomname, "CU", UserStatus.Inactive.ToString, chatroomkey, "Chat Rooms", "", "", False, False, 0), "CU")
            UpdateCellValue(chatroomkey)
            If RECENT_TAB_SELECTED = True Then
                SortRecentGrid()
            Else
                SortGrid()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Appends one chat room to the filter grid. The row text is the name and key joined by
    ''' TEXT_SEPARATOR. The new cell is then filled with the room's image, ids and role, the "Chat
    ''' RoomsF" count is raised, and the filter grid is re-sorted.
    ''' </summary>
    Sub AddFilterChatRoomsToGrid(ByVal chatroomkey As String, ByVal chatroomname As String, ByVal cid As Long, ByVal role As String, ByVal userscount As String, ByVal isnotify As Boolean, ByVal leavechatroom As Boolean, ByVal AdminOnlyChat As Boolean, ByVal photokey As String)
        Try
            Dim lThreadID As String = String.Empty
            Dim i As Integer
            Dim photo As Image

            ' The row count taken before Add is the index of the row being appended, and it is
            ' used to reach the new cell.
            i = dgvFilterUsers.Rows.Count

            chatroomname = Func.HttpHtmlDecode(chatroomname)
            dgvFilterUsers.Rows.Add(New String() {chatroomname & TEXT_SEPARATOR & chatroomkey & TEXT_SEPARATOR & ""})

            If RoomProfileHelper.ProfileExists(photokey) = False Then
                photo = My.Resources.c_hash
            Else
                photo = CropToCircle(ImageFromFile(Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photokey), False, False), 21)
            End If
            dgvFilterUsers.Rows(i).Height = 54
            ' The template height is set as well, so rows added later also default to 54 pixels.
            dgvFilterUsers.RowTemplate.Height = 54
            dgvFilterUsers.Item(0, i).ReadOnly = True
            With DirectCast(dgvFilterUsers.Item(0, i), OM.Common.TextAndImageCell)
                .Image = photo
                .Tag = "CU"
                .User = True
                .GroupName = "Chat Rooms"
                ' cid is narrowed to Integer first, so an id above Integer.MaxValue throws
                ' OverflowException, which the Catch logs.
                .chatroomid = CStr(CInt(cid))
                .chatroomUserscount = userscount
                .role = role
                .ckey = chatroomkey
                .LeaveChatroom = leavechatroom
                .status = UserStatus.Online
                .ToolTipText = String.Empty
            End With
            GroupCollection.GetGroup("Chat RoomsF").UsersListCount = GroupCollection.GetGroup("Chat RoomsF").UsersListCount + 1
            ChangeFilterChatRoomsCount(i)

            Call SortFilterGrid()
        Catch ex As Exception
            LogData("AddChatRoomsToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a custom group row to the filter grid. The row shows only the group name, in the grey
    ''' group font, with the "CG" tag and the "Groups" group name. The "GroupsF" count is raised
    ''' only if that group exists, and the grid is re-sorted.
    ''' </summary>
    Sub AddFilterCustomGroupsToGrid(ByVal customgroupid As String, ByVal customgroupname As String, ByVal userscount As String)
        Try
            Dim i As Integer

            i = dgvFilterUsers.Rows.Count

            dgvFilterUsers.Rows.Add(New String() {customgroupname})
            Dim font As Font
            font = OM.Common.Template.USER_GROUP_FONT

            dgvFilterUsers.Rows(i).Height = 54
            dgvFilterUsers.Item(0, i).ReadOnly = True
            dgvFilterUsers.Item(0, i).Style.ForeColor = System.Drawing.Color.FromArgb(124, 119, 119)
            dgvFilterUsers.Item(0, i).Style.Font = font
            With DirectCast(dgvFilterUsers.Item(0, i), OM.Common.TextAndImageCell)
                .ToolTipText = String.Empty
                .Image = My.Resources.c_gc
                .chatroomUserscount = userscount
                .CustomGroupId = customgroupid
                .CustomChatGroupName = customgroupname
                .Tag = "CG"
                .User = True
                .GroupName = "Groups"
            End With
            Dim ugroup As OM.User.GroupInfo = GroupCollection.GetGroup("GroupsF")
            If ugroup IsNot Nothing Then
                ugroup.UsersListCount = ugroup.UsersListCount + 1
            End If

            ChangeFilterCustomGroupsCount(i)

            Call SortFilterGrid()
        Catch ex As Exception
            LogData("AddChatRoomsToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds an AI chat row to the filter grid. The row key comes from GetPluginGroupChatKey with
    ''' "Obo" and the chat id, and the text is the decoded name and key joined by TEXT_SEPARATOR.
    ''' The "AI ChatF" count is raised if that group exists.
    ''' </summary>
    Sub AddFilterAIChatsToGrid(ByVal aichatId As Long, ByVal aichatName As String, Optional ByVal serverUrl As String = "", Optional ByVal providerName As String = "", Optional ByVal modelName As String = "")
        Try
            Dim i As Integer
            Dim sKey As String

            i = dgvFilterUsers.Rows.Count
            sKey = OM.Plugin.Func.GetPluginGroupChatKey("Obo", CStr(aichatId))
            aichatName = Func.HttpHtmlDecode(aichatName)
            dgvFilterUsers.Rows.Add(New String() {aichatName & TEXT_SEPARATOR & sKey & TEXT_SEPARATOR & ""})

            Dim photo As Image = Nothing
            ' For a provider name P the image is P.png in TEMP_AI_CHAT_PATH. If the file is
            ' missing, the helper is asked to fetch it from serverUrl, and the file is loaded only
            ' if it then exists.
            If Not String.IsNullOrEmpty(providerName) Then
                Dim fileName As String = String.Format("{0}.png", providerName)
                Dim filePath As String = Path.Combine(TEMP_AI_CHAT_PATH, fileName)
                If File.Exists(filePath) = False Then
                    ProviderImageHelper.GetProviderImage(TEMP_AI_CHAT_PATH, serverUrl, providerName)
                End If
                If File.Exists(filePath) Then
                    photo = CropToCircle(ImageFromFile(Path.Combine(TEMP_AI_CHAT_PATH, fileName), False, False), 21)
                End If
            End If
            ' With no provider name, or no file after fetching, the helper's default image is
            ' used, so the cell always gets an image.
            If photo Is Nothing Then
                photo = ProviderImageHelper.GetDefaultImage(TEMP_AI_CHAT_PATH)
            End If
            dgvFilterUsers.Rows(i).Height = 54
            dgvFilterUsers.RowTemplate.Height = 54
            dgvFilterUsers.Item(0, i).ReadOnly = True
            With DirectCast(dgvFilterUsers.Item(0, i), OM.Common.TextAndImageCell)
                .Image = photo
                .Tag = "AIU"
                .User = True
                .GroupName = "AI Assistants"
                ' As with chat rooms, an id above Integer.MaxValue makes CInt throw, and the Catch
                ' logs it.
                .chatroomid = CStr(CInt(aichatId))
                .ckey = sKey
                .ModelName = modelName
                .status = UserStatus.Online
                .ToolTipText = String.Empty
            End With
            Dim ugroup As OM.User.GroupInfo = GroupCollection.GetGroup("AI ChatF")
            If ugroup IsNot Nothing Then
                ugroup.UsersListCount = ugroup.UsersListCount + 1
            End If
            ChangeFilterAIChatsCount(i)
        Catch ex As Exception
            LogData("AddFilterAIChatsToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one department to the filter grid: a "G" header with status -1, then a row for each
    ''' visible user of that group added through AddFilterGroupUsersToGrid, and a single sort at the
    ''' end.
    ''' </summary>
    Sub AddFilterDepartmentsToGrid(ByVal groupname As String)
        Try
            Dim i As Integer

            i = dgvFilterUsers.Rows.Count

            ' The users are filtered by exact Groupname. Example: six users in the group, two of
            ' them hidden, gives the header "groupname (4)" followed by four user rows.
            Dim uType As List(Of UserInfo) = UserCollection.GetUsers.ToList
            If uType IsNot Nothing Then
                uType = uType.Where(Function(c) CType(c, User).Groupname = groupname).ToList
            End If

            Dim group1 As UserGroup
            group1 = GroupCollection.GetGroup(groupname)
            ' The header count leaves out hidden users, so it matches the user rows that follow.
            dgvFilterUsers.Rows.Add(New String() {groupname & " (" & uType.Where(Function(c) Actions.CheckHideUser(CType(c, User).UserId, CType(c, User).Groupname) = False).Count & ")"})
            Dim font As Font
            font = OM.Common.Template.USER_GROUP_FONT

            ' Header rows are 20 pixels high, while entry rows are 54.
            dgvFilterUsers.Rows(i).Height = 20
            dgvFilterUsers.Item(0, i).ReadOnly = True
            dgvFilterUsers.Item(0, i).Style.ForeColor = System.Drawing.Color.FromArgb(124, 119, 119)
            dgvFilterUsers.Item(0, i).Style.Font = font
            With DirectCast(dgvFilterUsers.Item(0, i), OM.Common.TextAndImageCell)
                .ToolTipText = String.Empty
                .Image = My.Resources.arrow_down1
                .GroupName = groupname
                .status = -1
                .Tag = "G"
                .User = False
                .GroupName = groupname
            End With

            For Each guser As User In uType
                If Actions.CheckHideUser(guser.UserId, guser.Groupname) = False Then
                    AddFilterGroupUsersToGrid(guser)
                End If


            Next

            Call SortFilterGrid()
        Catch ex As Exception
            LogData("AddFilterDepartmentsToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a chat room to the main grid, unless the recent tab is selected or a favourites-only
    ''' view is active and the room is not a favourite. It stores a RecentInfo under the room key,
    ''' adds a "CU" row under "Chat Rooms" with status -1 and the room id, and raises the "Chat
    ''' Rooms" count.
    ''' </summary>
    Sub AddChatRoomsToGrid(ByVal chatroomkey As String, ByVal chatroomname As String, ByVal cid As Long, ByVal role As String, ByVal userscount As String, ByVal isnotify As Boolean, Optional ByVal doSort As Boolean = False, Optional ByVal leavechatroom As Boolean = True, Optional ByVal AdminOnlyChat As Boolean = False, Optional ByVal photokey As String = "")
        Try
            Dim lThreadID As String = String.Empty
            If ALL_USERS_TAB_SELECTED = False Then
                If SHOW_FAVOURITE_USERS = True Then
                    If IsFavouriteChatRoom(chatroomkey) = False AndAlso RECENT_TAB_SELECTED = False Then
                        Exit Sub
                    End If
                End If
            End If
            If RECENT_TAB_SELECTED = True Then
                Exit Sub
            End If
            ' An open filter grid is hidden before the row is added to the main list.
            If dgvFilterUsers.Visible = True Then
                HideFilterUsers()
            End If
            Dim recent1 As RecentInfo
            recent1 = New RecentInfo

            recent1.LeaveChatroom = leavechatroom
            recent1.chatroomUserscount = userscount
            If RoomProfileHelper.ProfileExists(photokey) = False Then
                recent1.cellImg = My.Resources.c_hash
            Else
                recent1.cellImg = CropToCircle(ImageFromFile(Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photokey), False, False), 21)
            End If
            chatroomname = Func.HttpHtmlDecode(chatroomname)
            recent1.ChatRoomID = cid
            recent1.role = role
            recent1.notification = isnotify
            recent1.ChatRoomName = chatroomname
            recent1.key = chatroomkey
            RecentCollection.Add(chatroomkey, recent1)

            AddUserToDataTable(chatroomname, "CU", -1, chatroomkey, "Chat Rooms", cid, "", False, False, False, 0)

            Dim ugroup As OM.User.GroupInfo = GroupCollection.GetGroup("Chat Rooms")
            If ugroup IsNot Nothing Then
                ugroup.UsersListCount = ugroup.UsersListCount + 1
            End If
            ' doSort defaults to False, so the grid stays in its current order until SortGrid
            ' runs.
            If doSort = True Then
                SortGrid()
            End If
        Catch ex As Exception
            LogData("AddChatRoomsToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a favourite chat room to the main grid. It first initializes the grid (default groups
    ''' included) if it has no columns, then stores a RecentInfo and adds a "CU" row. That row has
    ''' Online status, the custom group name, and True where AddChatRoomsToGrid passes False. No
    ''' group count is changed here.
    ''' </summary>
    Sub AddFavoriteChatRoomsToGrid(ByVal chatroomname As String, ByVal chatroomKey As String, ByVal cid As Long, ByVal role As String, ByVal userscount As String, ByVal isnotify As Boolean, Optional ByVal doSort As Boolean = False, Optional ByVal customgroupid As String = "", Optional ByVal customgroupname As String = "", Optional ByVal photokey As String = "")
        Try
            Dim lThreadID As String = String.Empty
            Dim i As Integer

            i = dgvUsers.Rows.Count
            If dgvUsers.ColumnCount = 0 Then
                InitializeUserGrid()
            End If

            Dim recent1 As RecentInfo
            recent1 = New RecentInfo

            recent1.ChatRoomID = cid
            If RoomProfileHelper.ProfileExists(photokey) = False Then
                recent1.cellImg = My.Resources.c_hash
            Else
                recent1.cellImg = CropToCircle(ImageFromFile(Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photokey), False, False), 21)
            End If
            chatroomname = Func.HttpHtmlDecode(chatroomname)
            recent1.role = role
            recent1.notification = isnotify
            recent1.ChatRoomName = chatroomname
            recent1.chatroomUserscount = userscount
            recent1.key = chatroomKey
            RecentCollection.Add(chatroomKey, recent1)

            AddUserToDataTable(chatroomname, "CU", CInt(UserStatus.Online), chatroomKey, "Chat Rooms", cid, customgroupname, True, False, False, 0)
            If doSort = True Then
                SortGrid()
            End If

        Catch ex As Exception
            LogData("AddFavoriteChatRoomsToGrid", ex)
        End Try
    End Sub

End Class
