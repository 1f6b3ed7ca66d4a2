' Fills and maintains the contact-list grids of the users form. dgvUsers is a virtual-mode grid
' backed by the userstable DataTable; dgvFilterUsers is an ordinary grid whose search rows are
' added directly. InitializeUserGrid sets things up: it creates the named groups in
' GroupCollection, keys the tables on their single cellgrid column and adds the one image-and-text
' column. LoadCurrentUser then applies saved settings and places the signed-in user under a group
' header. Chat room adds record a RecentInfo entry, add a row and keep each group's UsersListCount
' in step, while search-grid adds update the matching group whose name ends in F.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports OM.Common
Imports OM.Common.Func
Imports OM.Common.Modcommon
Imports OM.OMDB
Imports OM.Packet.protocol

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region

    ''' <summary>
    ''' Shows the signed-in user in the list. Saved display settings are applied first, then a group
    ''' header row and the user's own row are added to the table behind dgvUsers. Errors in the
    ''' settings block are logged under their own tag and do not stop the rows from being added.
    ''' </summary>
    Public Sub LoadCurrentUser()
        Dim keyname As String = ""
        Dim rowcount As Integer
        Dim groupIndex As Short

        Try
            Dim groupname As String

            Try
                ' Photos are hidden until presence has arrived; this step only turns the flag on
                ' and never clears it.
                If Not ExClient.Client().ReceivedPresense AndAlso Not Modcommon.HIDE_PHOTO Then
                    Modcommon.HIDE_PHOTO = True
                End If

                Dim favGroups As FavouriteGroups = UserSettings.GetFavouriteGroups()
                If favGroups IsNot Nothing Then
                    FavouriteHelper.SetFavouriteGroups(favGroups.FavouriteGroups)
                End If

                Dim sortOpts As SortOptions = UserSettings.GetSortOptions()
                If sortOpts IsNot Nothing Then
                    ' sorttype is stored as text, so each enum value is compared through CStr; any
                    ' other text leaves SORT_VIEW and the menu checks as they were.
                    Select Case sortOpts.sorttype
                        Case CStr(Modcommon.SortType.Groups)
                            Modcommon.SORT_VIEW = Modcommon.SortType.Groups
                            mnuSortGroups.Checked = True
                        Case CStr(Modcommon.SortType.Name)
                            Modcommon.SORT_VIEW = Modcommon.SortType.Name
                            mnuSortName.Checked = True
                    End Select
                End If
            Catch ex As Exception
                OM.Common.Func.LogData("LoadCurrentUser1", ex)
            End Try

            frmMain.lblUsername.Text = ExClient.Client().Displayname
            ' The status is set to Available before the own row is built, so that row below is
            ' added with this status.
            ExClient.Client().UserStatus = OM.Packet.protocol.client.ShowType.Available

            rowcount = dgvUsers.RowCount

            ' In group view the own group's header is added and both its counters are reset to
            ' zero. In name view a single "Online Users" header is added only when the grid
            ' doesn't already hold one, and its count is then set to 1 for the own row.
            If Modcommon.SORT_VIEW = Modcommon.SortType.Groups Then
                AddUserToDataTable(ExClient.Client().Groupname, "G", OM.User.UserStatus.Offline, "", "", "", "", False, False, False, 0)
                ' The own group may not be in the collection yet (empty roster), so the own row is counted.
                AddUserGroup(ExClient.Client().Groupname)
                Dim ownGroup As UserGroup = GroupCollection.GetGroup(ExClient.Client().Groupname)
                If ownGroup IsNot Nothing Then
                    ownGroup.UsersListCount = 0
                    ownGroup.OfflineUsersListCount = 0
                End If
                rowcount += 1
            ElseIf Modcommon.SORT_VIEW = Modcommon.SortType.Name AndAlso Not IsGroupExists("Online Users", groupIndex) Then
                AddUserToDataTable("Online Users", "G", OM.User.UserStatus.Offline, "", "", "", "", False, False, False, 0)
                Dim onlineGroup As UserGroup = GroupCollection.GetGroup("Online Users")
                If onlineGroup IsNot Nothing Then
                    onlineGroup.UsersListCount = 0
                End If
                GroupCollection.GetGroup("Online Users").UsersListCount = 1
            End If

            Dim personalMessage As String = ""
            groupname = ""

            ' Comparing a String with Nothing through = is also true for an empty string, so both
            ' cases end with an empty message.
            If ExClient.Client().PersonalMessage = Nothing Then
                personalMessage = ""
            Else
                personalMessage = ExClient.Client().PersonalMessage
            End If

            ' The own row is filed under "Online Users" in name view and under the own group in
            ' group view, matching the header added above.
            If Modcommon.SORT_VIEW = Modcommon.SortType.Name Then
                groupname = "Online Users"
            Else
                groupname = ExClient.Client().Groupname
            End If

            AddUserToDataTable(ExClient.Client().Displayname, "U", ExClient.Client().UserStatus, ExClient.Client().UserKey, groupname, "", "", False, False, False, 0)
            ' The count is raised on the own group by name in both views, and Invalidate repaints
            ' the grid so the new rows appear.
            IncreaseGroupCount(ExClient.Client().Groupname, True)
            rowcount += 1
            dgvUsers.Invalidate()

            ' A non-empty idle interval is written back as enabled together with its value; with
            ' no database object nothing is saved.
            If Not Modcommon.IDLE_MIN.Equals("") AndAlso Modcommon.OMDB IsNot Nothing Then
                Modcommon.OMDB.SaveSettingstoDB("chkIdle", "True")
                Modcommon.OMDB.SaveSettingstoDB("cboIdle", Modcommon.IDLE_MIN)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores a pause of notifications saved in the PauseNotify setting, which holds a time and a
    ''' menu caption joined by TXTSEPARATOR. A pause that is already running is left alone.
    ''' </summary>
    Public Sub LoadPauseNotification()
        Try
            If Modcommon.IS_PAUSE_NOTIFY Then Exit Sub

            Dim pauseValue As String = Modcommon.OMDB.GetSettingsValue("PauseNotify", "", False)
            If pauseValue IsNot Nothing AndAlso Not String.IsNullOrEmpty(pauseValue) Then
                Dim values() As String = Split(pauseValue, TXTSEPARATOR)
                _PauseNotifyTime = OM.Common.Modcommon.ToDateTime(values(0))

                ' A date before 1900 is not treated as expired, so the pause is restored. Example:
                ' saved 10:30 and now 11:00 gives Compare <= 0, so the setting is cleared and
                ' nothing is restored; at 10:00 the pause stays active.
                If _PauseNotifyTime.Year >= 1900 AndAlso DateTime.Compare(_PauseNotifyTime, DateTime.Now) <= 0 Then
                    Modcommon.OMDB.SaveSettingstoDB("PauseNotify", "")
                    Exit Sub
                End If

                ' The caption picks the pause menu item to check and remembers it in
                ' _PauseNotifymenu; an unknown caption checks none, but the icon and timer steps
                ' still run.
                Select Case values(1)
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

                ' The tray icon shows the mail image while unread mail remains, otherwise om_p1.
                If Modcommon.UNREAD_MAIL > 0 Then
                    frmMain.SetSystemTrayIcon(My.Resources.om_mail)
                Else
                    frmMain.SetSystemTrayIcon(My.Resources.om_p1)
                End If

                StartPauseNotificationsTimer()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gives each table one column, cellgrid, which is also its primary key. Each row is therefore
    ''' identified by its whole cell text, and DataTable rejects a second row with the same text.
    ''' Tables that already have columns are left untouched, so repeated calls change nothing.
    ''' </summary>
    Public Sub InitializeUserTable()
        Try
            If userstable.Columns.Count = 0 Then
                userstable.Columns.Add("cellgrid")
                Dim columns(0) As DataColumn
                columns(0) = userstable.Columns("cellgrid")
                userstable.PrimaryKey = columns
            End If

            If Hideuserstable.Columns.Count = 0 Then
                Hideuserstable.Columns.Add("cellgrid")
                Dim columns(0) As DataColumn
                columns(0) = Hideuserstable.Columns("cellgrid")
                Hideuserstable.PrimaryKey = columns
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads HIDE_PHOTO from the saved display options, overwriting any value LoadCurrentUser
    ''' forced on.
    ''' </summary>
    Public Sub ChangeHidePhoto()
        Try
            HIDE_PHOTO = UserSettings.GetDisplayOptions.HidePhoto
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#Region "InitializeUserGrid"
    ''' <summary>
    ''' The search grid gets one read-only column that fills its width, and it is sorted ascending
    ''' on that column right away.
    ''' </summary>
    Private Sub InitializeFilterUserGrid()
        Try
            Dim tc As New TextAndImageColumn
            tc.Image = My.Resources.arrow_down1
            tc.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            tc.ReadOnly = True
            tc.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgvFilterUsers.Columns.Insert(0, tc)
            dgvFilterUsers.Sort(dgvFilterUsers.Columns(0), System.ComponentModel.ListSortDirection.Ascending)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' VirtualMode means the grid keeps no cell values of its own; they are requested through its
    ''' CellValueNeeded event. The column is created only when none exists, so a later call with
    ''' addgroups False just repeats the table setup and SetGridRowCount.
    ''' </summary>
    Public Sub InitializeUserGrid(Optional ByVal addgroups As Boolean = True)
        Try
            If addgroups Then
                CreateDefaultGroups()
            End If

            dgvUsers.AllowUserToAddRows = False
            dgvUsers.VirtualMode = True

            InitializeUserTable()
            SetGridRowCount()

            Dim tc As New TextAndImageColumn

            If dgvUsers.Columns.Count = 0 Then
                tc.Image = My.Resources.arrow_down1
                tc.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                tc.ReadOnly = True

                dgvUsers.RowTemplate.Height = 20
                tc.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                dgvUsers.Columns.Insert(0, tc)
                RemoveColumninGrid(0)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Registers a group with a zero count unless one of that name already exists, so an existing
    ''' count survives repeated calls.
    ''' </summary>
    Public Sub AddUserGroup(ByVal groupName As String)
        Try
            Dim groupcollection_check As Boolean = GroupCollection.CheckGroupExists(groupName)
            If groupcollection_check = True Then
                Exit Sub
            End If

            Dim group As New UserGroup
            group.Groupname = groupName
            group.UsersListCount = 0
            GroupCollection.Add(groupName, group)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each list group has a partner with an F suffix that holds the search grid's counts. "AI
    ''' Assistants" is paired with "AI ChatF", and "GroupsF" has no partner created here.
    ''' </summary>
    Private Sub CreateDefaultGroups()
        'CREATE THE GROUPS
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
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When the search grid is showing it is hidden first. The Chat Rooms count is lowered only
    ''' while above zero, so it never goes negative, and ChangeChatRoomsCount moves the header by
    ''' the same -1.
    ''' </summary>
    Public Sub DeleteChatRoomInGrid(ByVal oldchatroomkey As String)
        Try
            Dim keyname As String = ""

            If dgvFilterUsers.Visible Then
                frmMain.HideSearch(False, True, False, False)
            End If
            RemoveUserFromDataTable(oldchatroomkey, "CU")

            If GroupCollection.GetGroup("Chat Rooms") IsNot Nothing AndAlso GroupCollection.GetGroup("Chat Rooms").UsersListCount > 0 Then
                GroupCollection.GetGroup("Chat Rooms").UsersListCount -= 1
                ChangeChatRoomsCount(dgvUsers, -1)
            End If

        Catch ex As Exception
            OM.Common.Func.LogData("DeleteChatRoomInGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the photo in the chat tab and then redraws the user's cell, found by key.
    ''' </summary>
    Public Sub ChangeUserDetailfromServer(ByVal ruser As LUser)
        Try
            ChangePhotoInChatTab(ruser)

            UpdateCellValue(ruser.Key)
        Catch ex As Exception
            OM.Common.Func.LogData("ChangeUserDetailfromServer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renames and updates a chat room. The RecentInfo entry, if one exists, takes the decoded
    ''' name, role, member count, leave flag and image, and the table row under the key is replaced.
    ''' Only the entry path decodes the name, so without an entry the row gets the name as passed.
    ''' </summary>
    Public Sub EditChatRoomsInGrid(ByVal chatroomkey As String, ByVal oldchatroomname As String,
                                       ByVal newchatroomname As String, Optional role As String = "", Optional userscount As String = "", Optional isnotify As Boolean = True,
                                       Optional leavechatroom As Boolean = True, Optional AdminOnlyChat As Boolean = True, Optional ByVal photokey As String = "")
        Try
            Dim keyname As String = ""
            Dim rcitem As RecentInfo
            Dim rowcount As Integer = dgvUsers.Rows.Count

            rcitem = RecentCollection.GetRecent(chatroomkey)
            If rcitem IsNot Nothing Then
                newchatroomname = HttpHtmlDecode(newchatroomname)
                rcitem.ChatRoomName = newchatroomname
                rcitem.role = role
                rcitem.chatroomUserscount = userscount
                rcitem.LeaveChatroom = leavechatroom

                ' Rooms without a stored profile show the default hash icon; otherwise the small
                ' photo is loaded and cropped to a 21-pixel circle.
                If Not RoomProfileHelper.ProfileExists(photokey) Then
                    rcitem.cellImg = My.Resources.c_hash
                Else
                    rcitem.cellImg = OM.Common.Modcommon.CropToCircle(OM.Common.Modcommon.ImageFromFile(IO.Path.Combine(Modcommon.CHATROOM_PHOTO_SMALL_PATH, photokey), False, False), 21)
                End If
            End If
            ' The row is rebuilt with Offline status and empty custom-group fields, whatever
            ' values it held before.
            ChangeUserTable(chatroomkey, JoinValuesOfDataTable(newchatroomname, "CU", OM.User.UserStatus.Offline.ToString, chatroomkey, "Chat Rooms", "", "", "False", "False", (0)), "CU")

            UpdateCellValue(chatroomkey)

            ' Whichever tab is active is resorted so the new name takes its place in order.
            If RECENT_TAB_SELECTED Then
                SortRecentGrid()
            Else
                SortGrid()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#Region "AddChatRoom"
    ''' <summary>
    ''' Adds a chat room result to the search grid. The row text is the name and the key, each
    ''' followed by TEXT_SEPARATOR, e.g. "Team" &amp; sep &amp; "k1" &amp; sep. The cell's image and
    ''' room fields are then set on the new row, whose index is the row count taken before the add.
    ''' </summary>
    Public Sub AddFilterChatRoomsToGrid(ByVal chatroomkey As String, ByVal chatroomname As String, ByVal cid As Long, ByVal role As String, ByVal userscount As String, ByVal isnotify As Boolean, ByVal leavechatroom As Boolean, ByVal AdminOnlyChat As Boolean, ByVal photokey As String)
        Try
            Dim cellchatroom As String = ""
            Dim newrowcount As Integer = dgvFilterUsers.Rows.Count

            chatroomname = HttpHtmlDecode(chatroomname)
            dgvFilterUsers.Rows.Add(New String() {chatroomname + Modcommon.TEXT_SEPARATOR &
                                                  chatroomkey + Modcommon.TEXT_SEPARATOR})

            Dim img As Image
            If Not RoomProfileHelper.ProfileExists(photokey) Then
                img = My.Resources.c_hash
            Else
                img = OM.Common.Modcommon.CropToCircle(OM.Common.Modcommon.ImageFromFile(IO.Path.Combine(Modcommon.CHATROOM_PHOTO_SMALL_PATH, photokey), False, False), 21)
            End If

            ' Result rows are 54 pixels high; setting RowTemplate as well makes later rows start
            ' at that height.
            dgvFilterUsers.Rows(newrowcount).Height = 54
            dgvFilterUsers.RowTemplate.Height = 54

            dgvFilterUsers.Item(0, newrowcount).ReadOnly = True

            Dim cell As TextAndImageCell = dgvFilterUsers.Item(0, newrowcount)

            cell.Image = img
            cell.Tag = "CU"
            cell.User = True
            cell.GroupName = "Chat Rooms"
            cell.chatroomid = CStr(CInt(cid))
            cell.chatroomUserscount = userscount
            cell.role = role
            cell.ckey = chatroomkey
            cell.LeaveChatroom = leavechatroom
            cell.status = OM.User.UserStatus.Available
            cell.ToolTipText = String.Empty

            ' The search count lives in "Chat RoomsF", apart from the main "Chat Rooms" count; the
            ' header is updated from it and the grid resorted.
            GroupCollection.GetGroup("Chat RoomsF").UsersListCount += 1
            ChangeFilterChatRoomsCount(newrowcount)
            SortFilterGrid()
        Catch ex As Exception
            OM.Common.Func.LogData("AddChatRoomsToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a custom group to the search grid as a 54-pixel row in the grey group font, tagged CG
    ''' under the group name "Groups"; its count goes to "GroupsF" when that group exists.
    ''' </summary>
    Public Sub AddFilterCustomGroupsToGrid(ByVal customgroupid As String, ByVal customgroupname As String, ByVal userscount As String)
        Try
            Dim newrowcount As Integer = dgvFilterUsers.Rows.Count

            dgvFilterUsers.Rows.Add(New String() {customgroupname})

            Dim usgroupFont As Font = OM.Common.Template.USER_GROUP_FONT
            dgvFilterUsers.Rows(newrowcount).Height = 54

            dgvFilterUsers.Item(0, newrowcount).ReadOnly = True
            dgvFilterUsers.Item(0, newrowcount).Style.ForeColor = Color.FromArgb(124, 119, 119)
            dgvFilterUsers.Item(0, newrowcount).Style.Font = usgroupFont

            Dim cell As TextAndImageCell = dgvFilterUsers.Item(0, newrowcount)

            cell.ToolTipText = String.Empty
            cell.Image = My.Resources.c_gc
            cell.chatroomUserscount = userscount
            cell.CustomGroupId = customgroupid
            cell.CustomChatGroupName = customgroupname
            cell.Tag = "CG"
            cell.User = True
            cell.GroupName = "Groups"

            Dim group As OM.User.GroupInfo = GroupCollection.GetGroup("GroupsF")
            If group IsNot Nothing Then
                group.UsersListCount += 1
            End If

            ChangeFilterCustomGroupsCount(newrowcount)
            SortFilterGrid()
        Catch ex As Exception
            OM.Common.Func.LogData("AddChatRoomsToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds an AI chat to the search grid, keyed by the plugin key built from "Obo" and the chat
    ''' id.
    ''' </summary>
    Public Sub AddFilterAIChatsToGrid(ByVal aichatId As Long, ByVal aichatName As String, Optional ByVal serverUrl As String = "", Optional ByVal providerName As String = "", Optional ByVal modelName As String = "")
        Dim g As OM.User.GroupInfo
        Dim ckey As String
        Dim newrowcount As Integer

        Try
            newrowcount = dgvFilterUsers.Rows.Count

            ckey = OM.Plugin.Func.GetPluginGroupChatKey("Obo", aichatId)
            aichatName = HttpHtmlDecode(aichatName)
            dgvFilterUsers.Rows.Add(New String() {aichatName + TEXT_SEPARATOR &
                                                  ckey + TEXT_SEPARATOR})

            Dim img As Image = Nothing
            ' The provider image is cached as <provider>.png in TEMP_AI_CHAT_PATH, e.g.
            ' "local.png". If the file is missing it is fetched once through ProviderImageHelper
            ' and used only if the file then exists. With no provider name or no file, the
            ' helper's default image is used.
            If Not String.IsNullOrEmpty(providerName) Then
                Dim providerFileName As String = $"{providerName}.png"
                Dim providerImagePath As String = IO.Path.Combine(TEMP_AI_CHAT_PATH, providerFileName)

                If Not IO.File.Exists(providerImagePath) Then
                    ProviderImageHelper.GetProviderImage(TEMP_AI_CHAT_PATH, serverUrl, providerName)
                End If

                If IO.File.Exists(providerImagePath) Then
                    img = OM.Common.Modcommon.CropToCircle(OM.Common.Modcommon.ImageFromFile(IO.Path.Combine(TEMP_AI_CHAT_PATH, providerFileName), False, False), 21)
                End If
            End If

            If img Is Nothing Then
                img = ProviderImageHelper.GetDefaultImage(TEMP_AI_CHAT_PATH)
            End If

            dgvFilterUsers.Rows(newrowcount).Height = 54
            dgvFilterUsers.RowTemplate.Height = 54

            dgvFilterUsers.Item(0, newrowcount).ReadOnly = True

            Dim cell As TextAndImageCell = dgvFilterUsers.Item(0, newrowcount)

            cell.Image = img
            cell.Tag = "AIU"
            cell.User = True
            cell.GroupName = "AI Assistants"
            cell.chatroomid = CStr(CInt(aichatId))
            cell.ckey = ckey
            cell.ModelName = modelName
            cell.status = OM.User.UserStatus.Available
            cell.ToolTipText = String.Empty

            ' The count goes to "AI ChatF". No SortFilterGrid follows, so the row stays where it
            ' was appended until a later sort.
            g = GroupCollection.GetGroup("AI ChatF")
            If g IsNot Nothing Then g.UsersListCount += 1
            ChangeFilterAIChatsCount(newrowcount)
        Catch ex As Exception
            OM.Common.Func.LogData("AddFilterAIChatsToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a department header to the search grid, followed by each of its visible members.
    ''' </summary>
    Public Sub AddFilterDepartmentsToGrid(ByVal groupname As String)
        Dim u As List(Of OM.User.UserInfo)
        Dim newrowcount As Integer

        Try
            newrowcount = dgvFilterUsers.Rows.Count
            u = UserCollection.GetUsers.ToList
            ' Members are matched on the exact group name.
            If u IsNot Nothing Then u = u.Where(Function(i) i.Groupname = groupname).ToList

            GroupCollection.GetGroup(groupname)
            ' The header shows the department's member count, e.g. "Sales (3)". Hidden users are
            ' left out, as the loop below skips them.
            dgvFilterUsers.Rows.Add(New String() {groupname + " " + "(" & u.Where(Function(i) CheckHideUser(i.UserId, i.Groupname) = False).Count & ")"})

            Dim usgroupFont As Font = OM.Common.Template.USER_GROUP_FONT
            ' The header row is 20 pixels high and tagged G with User False, which sets it apart
            ' from the member rows.
            dgvFilterUsers.Rows(newrowcount).Height = 20

            dgvFilterUsers.Item(0, newrowcount).ReadOnly = True
            dgvFilterUsers.Item(0, newrowcount).Style.ForeColor = Color.FromArgb(124, 119, 119)
            dgvFilterUsers.Item(0, newrowcount).Style.Font = usgroupFont

            Dim cell As TextAndImageCell = dgvFilterUsers.Item(0, newrowcount)

            cell.ToolTipText = String.Empty
            cell.Image = My.Resources.arrow_down1
            cell.GroupName = groupname
            cell.status = OM.User.UserStatus.Offline
            cell.Tag = "G"
            cell.User = False
            cell.GroupName = groupname

            ' Members are added after the header, and the grid is sorted once at the end.
            For Each usr As LUser In u
                If CheckHideUser(usr.UserId, usr.Groupname) = False Then
                    AddFilterGroupUsersToGrid(usr)
                End If
            Next
            SortFilterGrid()
        Catch ex As Exception
            OM.Common.Func.LogData("AddFilterDepartmentsToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a chat room to the main list. It records a RecentInfo entry under the key and a CU row
    ''' under "Chat Rooms", then raises that group's count.
    ''' </summary>
    Public Sub AddChatRoomsToGrid(ByVal chatroomkey As String, ByVal chatroomname As String, ByVal cid As Long, ByVal role As String, ByVal userscount As String,
                                      ByVal isnotify As Boolean, Optional ByVal doSort As Boolean = False, Optional ByVal leavechatroom As Boolean = True, Optional AdminOnlyChat As Boolean = False,
                                      Optional ByVal photokey As String = "")
        Try
            Dim keyname As String = ""

            ' Together the two exits add the room only outside the Recent tab. In favourites-only
            ' view they also require the room to be a favourite or the All Users tab to be
            ' selected.
            If Not ALL_USERS_TAB_SELECTED AndAlso SHOW_FAVOURITE_USERS AndAlso Not IsFavouriteChatRoom(chatroomkey) AndAlso Not RECENT_TAB_SELECTED Then Exit Sub

            If RECENT_TAB_SELECTED Then Exit Sub

            ' An open search grid is hidden before the row is added.
            If dgvFilterUsers.Visible Then HideFilterUsers()

            Dim rcitem As New RecentInfo

            rcitem.LeaveChatroom = leavechatroom
            rcitem.chatroomUserscount = userscount

            If Not RoomProfileHelper.ProfileExists(photokey) Then
                rcitem.cellImg = My.Resources.c_hash
            Else
                rcitem.cellImg = OM.Common.Modcommon.CropToCircle(OM.Common.Modcommon.ImageFromFile(IO.Path.Combine(Modcommon.CHATROOM_PHOTO_SMALL_PATH, photokey), False, False), 21)
            End If

            chatroomname = HttpHtmlDecode(chatroomname)
            rcitem.ChatRoomID = cid

            rcitem.role = role
            rcitem.notification = isnotify
            rcitem.ChatRoomName = chatroomname
            rcitem.key = chatroomkey
            RecentCollection.Add(chatroomkey, rcitem)
            AddUserToDataTable(chatroomname, "CU", OM.User.UserStatus.Offline, chatroomkey, "Chat Rooms", cid, "", False, False, False, 0)

            Dim Chatroomsgroup As OM.User.GroupInfo = GroupCollection.GetGroup("Chat Rooms")
            If Chatroomsgroup IsNot Nothing Then Chatroomsgroup.UsersListCount += 1
            ' Sorting is optional, so a batch of adds can end with a single SortGrid.
            If doSort Then SortGrid()

        Catch ex As Exception
            OM.Common.Func.LogData("AddChatRoomsToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a favourite chat room to the main list, setting the grid up first if it has no column
    ''' yet. The row is Available, carries the custom group name and has its first Boolean argument
    ''' set True. Unlike AddChatRoomsToGrid, there is no tab check and the Chat Rooms count is not
    ''' changed.
    ''' </summary>
    Public Sub AddFavoriteChatRoomsToGrid(ByVal chatroomname As String, ByVal chatroomKey As String, ByVal cid As Long, ByVal role As String, ByVal userscount As String,
                                          ByVal isnotify As Boolean, Optional ByVal doSort As Boolean = False, Optional customgroupid As String = "",
                                          Optional customgroupname As String = "", Optional ByVal photokey As String = "")
        Try
            Dim keyname As String = ""
            Dim rowcount As Integer = dgvUsers.Rows.Count

            If dgvUsers.ColumnCount = 0 Then
                InitializeUserGrid()
            End If

            Dim rcitem As New RecentInfo

            rcitem.ChatRoomID = cid

            If Not RoomProfileHelper.ProfileExists(photokey) Then
                rcitem.cellImg = My.Resources.c_hash
            Else
                rcitem.cellImg = OM.Common.Modcommon.CropToCircle(OM.Common.Modcommon.ImageFromFile(IO.Path.Combine(Modcommon.CHATROOM_PHOTO_SMALL_PATH, photokey), False, False), 21)
            End If

            chatroomname = HttpHtmlDecode(chatroomname)
            rcitem.role = role
            rcitem.notification = isnotify
            rcitem.ChatRoomName = chatroomname
            rcitem.chatroomUserscount = userscount
            rcitem.key = chatroomKey
            RecentCollection.Add(chatroomKey, rcitem)
            AddUserToDataTable(chatroomname, "CU", OM.User.UserStatus.Available, chatroomKey, "Chat Rooms", cid, customgroupname, True, False, False, 0)
            If doSort Then SortGrid()

        Catch ex As Exception
            OM.Common.Func.LogData("AddFavoriteChatRoomsToGrid", ex)
        End Try
    End Sub

#End Region

End Class
