' Fills the dgvFilterUsers filter grid with rows for users, message-log hits, mail, announcements,
' chat rooms and group chats, and also rebuilds the main user list, raises status-change alerts
' and counts online users. Every row has one cell. Its text joins several fields with
' TEXT_SEPARATOR, and its TextAndImageCell holds the tag, keys, ids, image and message data that
' other handlers read. Each add method sets up the grid columns if needed, takes RowCount as the
' index of the row it is about to append, adds the row and then configures that row's cell. Online
' and offline header rows are backed by the "Online UsersF" and "Offline UsersF" entries in
' GroupCollection, whose UsersListCount decides where online user rows are inserted.
Imports OM.Common, OM.User
Imports OM.Packet
Imports OM.OMDB.DTO
Imports System.Threading.Thread
Imports System.IO
Imports System
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Web.HttpUtility
Imports OM.RD
Imports System.Net.Http
Imports OM.Packet.protocol.client
Imports System.ComponentModel
Imports OM.Client
Imports OM.OMDB
Imports System.Data.SqlClient
Imports OM.Packet.protocol
Imports System.Text.RegularExpressions
Imports OM.Common.LocationHelper

Imports OM.Packet.protocol.server
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports NHunspell
Imports System.Runtime.InteropServices.Marshal


Partial Public Class frmUsers
    Inherits Form

#Region "Filter User Methods"


    ''' <summary>
    ''' Adds one user under an "Online Users" or "Offline Users" header row and creates that header
    ''' first when IsFilterGroupExists does not find it. The user row is inserted after the header
    ''' only when groupindex ends up non-negative, and the grid is re-sorted after every call.
    ''' </summary>
    Public Sub AddFilterUsersToGrid(guser As LUser)
        Try
            ' The index is taken before any row is added, so it names the next appended row.
            ' Creating a header adds 1 to it, so the user row comes right after that header.
            Dim index As Integer = dgvFilterUsers.RowCount
            Dim groupindex As Short = -1
            If dgvFilterUsers.ColumnCount = 0 Then
                InitializeFilterUserGrid()
            End If
            ' This null check runs after the column setup, so passing Nothing still leaves the
            ' grid initialized but adds no rows.
            If guser Is Nothing Then Exit Sub
            Dim status As Integer = guser.Status
            Dim photo As Image = GetUserPhoto(guser.UserId, guser.UserStatus, True, False, True, True, 1, False, "", "")
            If UserHelper.IsOnlineUser(guser.UserStatus) Then
                If Not IsFilterGroupExists("Online Users", groupindex) Then
                    ' A header created here always shows a count of 1 and sets UsersListCount to
                    ' 1, because it is made for the first user of that group.
                    Dim newrow = New String() {" Online Users (1)"}
                    dgvFilterUsers.Rows.Add(newrow)
                    Dim f As Font = Template.USER_GROUP_FONT
                    dgvFilterUsers.Rows(index).Height = 20
                    dgvFilterUsers(0, index).ReadOnly = True
                    dgvFilterUsers(0, index).Style.ForeColor = Color.FromArgb(64, 108, 191)
                    dgvFilterUsers(0, index).Style.Font = f
                    groupindex = index

                    ' Header cells use the group name with a trailing "F", and GroupCollection is
                    ' looked up by that same name. The online user cell below uses plain "Online
                    ' Users".
                    If GroupCollection.GetGroup("Online UsersF") Is Nothing Then
                        AddUserGroup("Online UsersF")
                    End If
                    GroupCollection.GetGroup("Online UsersF").UsersListCount = 1

                    With CType(dgvFilterUsers(0, index), TextAndImageCell)
                        .Image = My.Resources.arrow_down1
                        .Tag = "G"
                        .User = False
                        .IsDefaultGroup = True
                        .GroupName = "Online UsersF"
                        .ToolTipText = String.Empty
                        .DeviceImage = IPRangeHelper.GetDeviceImage(guser.NetworkID)
                        .IsTerminalClient = guser.IsTerminalClient
                    End With

                    index = index + 1
                End If

                ' Comparing a String with Nothing in VB is also true for an empty string, so both
                ' cases give an empty personal-message field.
                Dim perstext As String = String.Empty
                If guser.PersonalMessage = Nothing Then
                    perstext = String.Empty
                Else
                    perstext = guser.PersonalMessage
                End If
                ' Field order is name, status, personal message, key, each followed by
                ' TEXT_SEPARATOR. Keeping the empty message field keeps the key in the same
                ' position.
                Dim newrow2 = New String() {guser.Name _
                                    & TEXT_SEPARATOR & guser.UserStatus.ToString() _
                                    & TEXT_SEPARATOR & perstext _
                                    & TEXT_SEPARATOR & guser.Key _
                                    & TEXT_SEPARATOR}

                ' Worked example: a header at row 3 with UsersListCount 2 puts the user at row 5.
                ' For a header just created at row 3, the count is 1, so the user goes to row 4,
                ' right under it.
                If groupindex >= 0 Then
                    index = groupindex + GroupCollection.GetGroup("Online UsersF").UsersListCount
                    dgvFilterUsers.Rows.Insert(index, newrow2)

                Else
                    dgvFilterUsers.Rows.Add(newrow2)
                End If
                ' Changing RowTemplate as well means rows added later start at 54 pixels tall.
                dgvFilterUsers.Rows(index).Height = 54
                dgvFilterUsers.RowTemplate.Height = 54

                dgvFilterUsers(0, index).ReadOnly = True
                With CType(dgvFilterUsers(0, index), TextAndImageCell)
                    .Image = CropToCircle(photo, 21)
                    .Tag = "U"
                    .User = True
                    .GroupName = "Online Users"
                    .Key = guser.JKey
                    .UserId = guser.UserId
                    .Rank = guser.Rank
                    .IsUsersSearch = True
                    .status = guser.UserStatus
                    .DeviceImage = IPRangeHelper.GetDeviceImage(guser.NetworkID)
                    .ToolTipText = String.Empty
                    .IsTerminalClient = guser.IsTerminalClient
                End With
                dgvFilterUsers.Invalidate()

            Else

                ' In the offline branch the user row is always appended at the end of the grid,
                ' wherever the header sits. The SortFilterGrid call at the end decides the final
                ' order.
                If Not IsFilterGroupExists("Offline Users", groupindex) Then

                    Dim newrow = New String() {" Offline Users (1)"}
                    dgvFilterUsers.Rows.Add(newrow)
                    Dim f As Font = Template.USER_GROUP_FONT
                    dgvFilterUsers.Rows(index).Height = 20
                    dgvFilterUsers(0, index).ReadOnly = True
                    dgvFilterUsers(0, index).Style.ForeColor = Color.FromArgb(124, 119, 119)
                    dgvFilterUsers(0, index).Style.Font = f
                    groupindex = index
                    If GroupCollection.GetGroup("Offline UsersF") Is Nothing Then
                        AddUserGroup("Offline UsersF")
                    End If
                    GroupCollection.GetGroup("Offline UsersF").UsersListCount = 1

                    With CType(dgvFilterUsers(0, index), TextAndImageCell)
                        .Image = My.Resources.arrow_down_g
                        .Tag = "O"
                        .User = False
                        .IsDefaultGroup = True
                        .ToolTipText = String.Empty
                        .GroupName = "Offline UsersF"
                        .DeviceImage = Nothing
                    End With
                    index = index + 1
                End If
                Dim perstext As String = String.Empty
                If guser.PersonalMessage = Nothing Then
                    perstext = String.Empty
                Else
                    perstext = guser.PersonalMessage
                End If
                ' Same field layout as the online row, so code that splits the text on
                ' TEXT_SEPARATOR handles both kinds the same way.
                Dim newrow2 = New String() {guser.Name & TEXT_SEPARATOR & guser.UserStatus.ToString() & TEXT_SEPARATOR & perstext _
             & TEXT_SEPARATOR & guser.Key & TEXT_SEPARATOR}
                dgvFilterUsers.Rows.Add(newrow2)
                dgvFilterUsers.Rows(index).Height = 54
                dgvFilterUsers.RowTemplate.Height = 54
                dgvFilterUsers(0, index).ReadOnly = True
                With CType(dgvFilterUsers(0, index), TextAndImageCell)
                    .Image = CropToCircle(photo, 21)
                    .Tag = "OU"
                    .User = True
                    .IsUsersSearch = True
                    .GroupName = "Offline UsersF"
                    .Key = guser.JKey
                    .UserId = guser.UserId
                    .Rank = guser.Rank
                    .status = guser.UserStatus
                    .DeviceImage = Nothing
                    .ToolTipText = String.Empty
                End With
            End If
            ' Only this add method sorts. The other add methods here just invalidate the grid and
            ' leave the row order to the caller.
            SortFilterGrid()
        Catch ex As Exception
            ' Errors are logged and swallowed, so a row that was half configured when the error
            ' happened stays in the grid.
            LogData(ex)

        End Try

    End Sub
    ''' <summary>
    ''' Adds a message-hit row for a known user. The third text field holds the log message instead
    ''' of a personal message, and the cell is marked as a message along with its id and dates.
    ''' </summary>
    Public Sub AddFilterLogToGrid(guser As LUser, userLog As UserViewLog)
        Try
            Dim index As Integer = dgvFilterUsers.RowCount
            If dgvFilterUsers.ColumnCount = 0 Then
                InitializeFilterUserGrid()
            End If
            If guser Is Nothing Then Exit Sub
            Dim status As Integer = guser.Status
            Dim txt As String = ""

            ' userLog itself is not checked; a Nothing log throws here and is only logged by the
            ' Catch.
            txt = userLog.Message

            Dim photo As Image = GetUserPhoto(guser.UserId, guser.UserStatus, True, False, True, True, 5, False, "", "")

            ' For a reply, HtmlHelper.GetChildReplyMessage rewrites the text using the id of the
            ' message being replied to before it is shown.
            If Not String.IsNullOrEmpty(userLog.ReplyMessageID) Then
                txt = HtmlHelper.GetChildReplyMessage(txt, userLog.ReplyMessageID, False, False, False)
            End If

            Dim msg As String = String.Empty
            msg = txt
            Dim newrow2 = New String() {guser.Name & TEXT_SEPARATOR & guser.UserStatus.ToString() _
            & TEXT_SEPARATOR & msg _
            & TEXT_SEPARATOR & guser.Key _
            & TEXT_SEPARATOR}
            dgvFilterUsers.Rows.Add(newrow2)
            dgvFilterUsers.Rows(index).Height = 54
            dgvFilterUsers.RowTemplate.Height = 54
            dgvFilterUsers(0, index).ReadOnly = True

            With CType(dgvFilterUsers(0, index), TextAndImageCell)

                .Image = CropToCircle(photo, 21)
                .Tag = "U"
                .User = True
                .GroupName = "Online Users"
                .Key = guser.JKey
                .message = txt
                ' The update time takes priority; CreatedTime is converted and used only when
                ' UpdatedDate has no value.
                If userLog.UpdatedDate.HasValue Then
                    .MsgDate = userLog.UpdatedDate.Value
                Else
                    .MsgDate = OM.Common.Modcommon.ToDateTime(userLog.CreatedTime)
                End If
                .MsgDateOnly = userLog.CreatedDateOnly
                .messageId = userLog.MessageID

                .UserId = guser.UserId
                .IsMessage = True
                .Rank = guser.Rank
                .IsUsersSearch = True
                .status = guser.UserStatus
                .DeviceImage = IPRangeHelper.GetDeviceImage(guser.NetworkID)
                .ToolTipText = String.Empty
            End With
            dgvFilterUsers.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a search-hit row from a log entry. The row kind is chosen in this order: user message
    ''' (UserID above 0 and not an announcement), mail, announcement, chat room, group chat. A log
    ''' that matches none of these adds no row, so the row access after the branches throws and is
    ''' logged.
    ''' </summary>
    Public Sub AddFilterLogSearchToGrid(userLog As UserViewLog)
        Dim ui2 As TextAndImageCell
        Dim img As Image
        Dim index As Integer
        Dim uinfo As LUser
        Dim newrow As String()

        Dim msg As String = String.Empty
        Try
            index = dgvFilterUsers.RowCount
            If dgvFilterUsers.ColumnCount = 0 Then
                InitializeFilterUserGrid()
            End If
            Dim txt As String = ""
            txt = userLog.Message


            If Not String.IsNullOrEmpty(userLog.ReplyMessageID) Then
                txt = HtmlHelper.GetChildReplyMessage(txt, userLog.ReplyMessageID, False, False, False)
            End If

            ' Empty text falls back to the file name for file logs. A text that is still Nothing
            ' becomes empty so the Contains call below does not fail.
            If String.IsNullOrEmpty(txt) Then
                If userLog.IsFile = True Then
                    txt = userLog.FileName
                End If
                If txt Is Nothing Then
                    txt = String.Empty
                End If
            End If

            If IS_WINDOWS_10 = False Then
                txt = Emojicss.ReplaceEmojiToCode(txt)
            End If

            ' Only text containing CRLF is flattened and cut to 30 characters; single-line text
            ' keeps its full length. Because LF is removed first, "ab" CRLF "cd" becomes "ab" CR
            ' "cd", and then "abcd" once CR is removed.
            If txt.Contains(vbCrLf) Then
                txt = txt.Replace(vbLf, "").Replace(vbCrLf, "").Replace(vbCr, "")
                If txt.Length > 30 Then
                    txt = Strings.Left(txt, 30)
                End If
            End If
            msg = txt

            ' Looks the user up by id first. If that fails, a received ("R") log is matched by
            ' FromName, and any other log by ToName and then FromName. An unresolved user ends the
            ' call without adding a row.
            If userLog.UserID > 0 AndAlso userLog.IsAnnouncement = False Then
                uinfo = UserCollection.GetUser(userLog.UserID)

                If uinfo Is Nothing Then
                    If userLog.Type = "R" Then
                        uinfo = UserCollection.GetUserByName(userLog.FromName)
                    Else
                        uinfo = UserCollection.GetUserByName(userLog.ToName)
                        If uinfo Is Nothing Then
                            uinfo = UserCollection.GetUserByName(userLog.FromName)
                        End If
                    End If
                End If
                If uinfo Is Nothing Then Exit Sub

                Dim status As Integer = uinfo.Status
                img = GetUserPhoto(uinfo.UserId, uinfo.UserStatus, True, False, True, True, 5, False, "", "")

                ' The display name comes from the log's FromName, not from the user record, while
                ' status and key come from the user that was found.
                newrow = New String() {userLog.FromName & TEXT_SEPARATOR & uinfo.UserStatus.ToString() _
                & TEXT_SEPARATOR & msg _
                & TEXT_SEPARATOR & uinfo.Key _
                 & TEXT_SEPARATOR}

                dgvFilterUsers.Rows.Add(newrow)

                ' For user rows only the id, tag and key are set here. The image and message
                ' fields are filled in by the shared code after the branches.
                ui2 = CType(dgvFilterUsers(0, index), TextAndImageCell)
                ui2.UserId = uinfo.UserId
                ui2.Tag = "U"
                ui2.Key = uinfo.JKey

            ElseIf userLog.IsMail = True Then

                ' Mail rows hold only the sender and MessageID. ckey stores the MessageID, and the
                ' log type is copied into Mailsent.
                newrow = New String() {userLog.FromName & TEXT_SEPARATOR & userLog.MessageID & TEXT_SEPARATOR}
                dgvFilterUsers.Rows.Add(newrow)

                img = My.Resources.c_mail_1
                ui2 = CType(dgvFilterUsers(0, index), TextAndImageCell)
                ui2.Tag = "M"
                ui2.User = True
                ui2.DeviceImage = Nothing
                ui2.ToolTipText = String.Empty
                ui2.ckey = userLog.MessageID
                ui2.UserId = 0
                ui2.GroupName = "Chat Rooms"
                ui2.Mailsent = userLog.Type
                ui2.Image = img

            ElseIf userLog.IsAnnouncement = True Then

                ' The "/Announce" suffix goes into both the row text and ckey, so an announcement
                ' never shares a key with a mail built from the same MessageID.
                newrow = New String() {userLog.FromName & TEXT_SEPARATOR & userLog.MessageID & "/Announce" & TEXT_SEPARATOR}
                dgvFilterUsers.Rows.Add(newrow)
                img = My.Resources.announcement_s
                ui2 = CType(dgvFilterUsers(0, index), TextAndImageCell)
                ui2.Tag = "A"
                ui2.User = True
                ui2.DeviceImage = Nothing
                ui2.ToolTipText = String.Empty
                ui2.ckey = userLog.MessageID & "/Announce"
                ui2.UserId = 0
                ui2.GroupName = "Chat Rooms"
                ui2.Image = img
            ElseIf userLog.IsChatRoom = True Then

                img = My.Resources.c_hash
                ' If no room matches GroupChatKey, the photo key is Nothing, the hash icon is used
                ' and ckey falls back to the log's key. chatroomid stays unset in that case.
                Dim room As ChatRoom = Modcommon.OMDB.GetChatRoom(userLog.GroupChatKey)
                Dim chatroomName As String = If(room IsNot Nothing, room.ChatRoomName, Nothing)
                Dim photoKey = If(room IsNot Nothing, room.PhotoKey, Nothing)

                If RoomProfileHelper.ProfileExists(photoKey) Then
                    img = CropToCircle(ImageFromFile(Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photoKey), False, False), 21)
                Else
                    img = My.Resources.c_hash
                End If

                newrow = New String() {userLog.FromName & TEXT_SEPARATOR & userLog.GroupChatKey & TEXT_SEPARATOR}
                dgvFilterUsers.Rows.Add(newrow)

                ui2 = CType(dgvFilterUsers(0, index), TextAndImageCell)
                ui2.Tag = "CU"
                ui2.UserId = 0
                ui2.GroupName = "Chat Rooms"

                If room IsNot Nothing Then
                    ui2.chatroomid = room.ChatRoomID
                    ui2.ckey = room.ChatRoomKey
                Else
                    ui2.ckey = userLog.GroupChatKey
                End If

            ElseIf userLog.IsGroupChat = True Then

                newrow = New String() {userLog.FromName & TEXT_SEPARATOR & msg & TEXT_SEPARATOR &
                                    userLog.GroupChatKey & TEXT_SEPARATOR}
                dgvFilterUsers.Rows.Add(newrow)
                ui2 = CType(dgvFilterUsers(0, index), TextAndImageCell)
                img = My.Resources.c_gc

                ' A group chat uses a picture from TEMP_PATH when Subject is set and FileName is
                ' not empty. A plugin group chat uses "<plugin name>.png" from TEMP_PATH instead.
                ' In both cases the default icon stays when the file is missing.
                If userLog.Subject IsNot Nothing AndAlso Not String.IsNullOrEmpty(userLog.FileName) Then
                    Dim fpath As String = Path.Combine(TEMP_PATH, userLog.FileName)
                    If File.Exists(fpath) Then
                        img = ImageHandler.GetProfileImage(fpath, 26, 26)
                    End If
                ElseIf PluginServices.IsPluginGroupChat(userLog.GroupChatKey) Then
                    Dim pname = PluginServices.GetPluginNameFromKey(userLog.GroupChatKey)
                    Dim fpath As String = Path.Combine(TEMP_PATH, String.Format("{0}.png", pname))
                    If File.Exists(fpath) Then
                        img = ImageHandler.GetProfileImage(fpath, 36, 36)
                    End If
                End If

                ui2.Tag = "GC"
                ui2.chatroomid = userLog.GroupChatKey
                ui2.GroupName = "Group chat"
            End If

            dgvFilterUsers.Rows(index).Height = 54
            dgvFilterUsers.RowTemplate.Height = 54
            dgvFilterUsers(0, index).ReadOnly = True


            ' The circular crop is applied only to user, chat room and group chat rows. Mail and
            ' announcement rows keep the icon already set on their cell.
            If img IsNot Nothing Then
                If Not userLog.IsMail Then
                    If Not userLog.IsAnnouncement Then
                        ui2.Image = CropToCircle(img, 21)
                    End If

                End If
            End If

            ' These message fields are shared by every row kind. As in AddFilterLogToGrid,
            ' UpdatedDate wins over CreatedTime.
            ui2.User = True
            ui2.message = txt
            If userLog.UpdatedDate.HasValue Then
                ui2.MsgDate = userLog.UpdatedDate.Value
            Else
                ui2.MsgDate = OM.Common.Modcommon.ToDateTime(userLog.CreatedTime)
            End If
            ui2.MsgDateOnly = userLog.CreatedDateOnly
            ui2.messageId = userLog.MessageID
            ui2.IsMessage = True
            ui2.IsUsersSearch = True
            ui2.ToolTipText = String.Empty
            dgvFilterUsers.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a group member row with no header handling and no sorting. The user's own Groupname
    ''' becomes the cell's group.
    ''' </summary>
    Public Sub AddFilterGroupUsersToGrid(guser As LUser)
        Try
            Dim index As Integer = dgvFilterUsers.RowCount
            If dgvFilterUsers.ColumnCount = 0 Then
                InitializeFilterUserGrid()
            End If
            If guser Is Nothing Then Exit Sub
            Dim status As Integer = guser.Status
            Dim photo As Image = GetUserPhoto(guser.UserId, guser.UserStatus, True, False, True, True, 5, False, "", "")

            Dim perstext As String = String.Empty
            If guser.PersonalMessage = Nothing Then
                perstext = String.Empty
            Else
                perstext = guser.PersonalMessage
            End If
            Dim newrow2 = New String() {guser.Name & TEXT_SEPARATOR & guser.UserStatus.ToString() _
         & TEXT_SEPARATOR & perstext _
         & TEXT_SEPARATOR & guser.Key _
         & TEXT_SEPARATOR}
            dgvFilterUsers.Rows.Add(newrow2)
            dgvFilterUsers.Rows(index).Height = 54
            dgvFilterUsers.RowTemplate.Height = 54
            dgvFilterUsers(0, index).ReadOnly = True
            With CType(dgvFilterUsers(0, index), TextAndImageCell)
                .Image = CropToCircle(photo, 21)
                ' A Mobile user counts as online ("U") only when DISPLAY_MOBILE_STATUS_ONLINE is
                ' set; every other non-offline status is "U" and Offline is "OU". Example: Mobile
                ' with the flag off gives "OU" and no device image.
                If guser.UserStatus <> UserStatus.Offline Then
                    If guser.UserStatus <> UserStatus.Mobile OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                        .Tag = "U"
                    Else
                        .Tag = "OU"
                    End If
                Else
                    .Tag = "OU"
                End If
                .User = True
                .GroupName = guser.Groupname
                .Key = guser.JKey
                .UserId = guser.UserId
                .status = guser.UserStatus
                If .Tag = "U" Then
                    .DeviceImage = IPRangeHelper.GetDeviceImage(guser.NetworkID)
                End If
                .ToolTipText = String.Empty
            End With
            dgvFilterUsers.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Rebuilds the main user list from UserCollection and leaves out the signed-in user. It does
    ''' nothing while the recent tab is selected, and it first closes the filter grid if it is
    ''' showing.
    ''' </summary>
    Public Sub Hideuserandgroups()
        Try
            If RECENT_TAB_SELECTED = True Then Exit Sub
            If dgvFilterUsers.Visible = True Then
                frmMain.HideSearch(False, True, False, False)
            End If
            ' The user array is taken before ClearUsers, and rows are then added between
            ' BeginBulkLoad and EndBulkLoad so the grid is refreshed once.
            Dim users As OM.User.UserInfo() = UserCollection.GetUsers()
            ClearUsers()
            BeginBulkLoad()
            For Each u As OM.User.UserInfo In users
                If u.UserId <> ExClient.Client().UserId Then
                    AddUsersToGrid(u, False, True)
                End If
            Next

            ' In favourites mode outside the all-users tab, only the total count is shown.
            ' Otherwise chat rooms and AI chats are added after the users.
            If SHOW_FAVOURITE_USERS AndAlso Not ALL_USERS_TAB_SELECTED Then
                ShowAllUsersCount()
                EndBulkLoad()
            Else
                AddChatRooms()
                AddAIChats()
                EndBulkLoad()
            End If

        Catch ex As Exception
            LogData("Hideuserandgroups", ex)
        End Try

    End Sub

    ''' <summary>
    ''' For a user registered in AlertUserStatusChange, opens a chat window or alerts the one
    ''' already open, then removes the user so the alert happens only once. Nothing happens after
    ''' sign-out.
    ''' </summary>
    Private Sub AlertOnStatusChange(ruser As LUser)

        Try
            If ExClient.Signout Then Exit Sub
            If AlertUserStatusChange.CheckUserExists(ruser.UserId) Then
                If ICHAT_TABS.IsChatFormExsits(ruser.Key) = False Then
                    ICHAT_TABS.OpenChatWindow(ruser, Nothing, True, False, False, True, False, True, False)
                Else
                    Dim form As frmChat
                    If ICHAT_TABS.IsChatFormExsits(ruser.Key) Then
                        form = CType(ICHAT_TABS.GetChatForm(ruser.Key), frmChat)
                    End If
                    ' The extended arguments stored for this chat key are handed to the open chat
                    ' form, which shows the status message.
                    Dim args As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(ruser.Key)
                    form.AlertOnStatusMessage(args)
                End If
                AlertUserStatusChange.RemoveUser(ruser.UserId)
            End If
        Catch ex As Exception
            LogData("AlertOnStatusChange", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Counts users who are not offline and not hidden, counting Mobile users only when
    ''' DISPLAY_MOBILE_STATUS_ONLINE is set. The signed-in user is not excluded. Example: Online,
    ''' Mobile and Offline users with the flag off give 1. An exception returns 0.
    ''' </summary>
    Public Function GetOnlineUsersCount() As Integer
        Dim count As Integer
        Try

            Dim users As OM.User.UserInfo() = UserCollection.GetUsers()
            Dim usersList = users.Where(Function(u) u.UserStatus <> UserStatus.Offline AndAlso u.IsHidden = False _
                                            AndAlso (Modcommon.DISPLAY_MOBILE_STATUS_ONLINE = True _
                                            OrElse u.UserStatus <> OM.User.UserStatus.Mobile)).ToList()
            count = usersList.Count
        Catch ex As Exception
            LogData("AlertOnStatusChange", ex)
        End Try
        Return count
    End Function

End Class
