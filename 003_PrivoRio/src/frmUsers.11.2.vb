' Adds users, groups and chat rooms to favourites or custom groups, lists those groups in the user
' grid, starts group chats from them, builds hover tooltips and paints status icons inside grid
' cells. AddToMyGroup reads the row at SelIndex from whichever grid is visible. It registers
' ShowFavouriteUsers under a fresh unique id and passes that id to the CustomGroupHelper calls.
' ShowCustomGroupsInfavorites loads all groups and members once, then filters them in memory. The
' tooltip code requests a missing last-status time by subscribing UpdateUserStatusTime, which
' unsubscribes itself when called. ShowNetworkIcon and HideNetworkIcon work out pixel offsets from
' the leave, terminal and status flags before drawing.
#Region "Imports"

Imports OM.Common
Imports OM.Packet
Imports System.Drawing.Drawing2D
Imports System.Data.SqlClient
Imports OM.User
Imports OM.OMDB
Imports OM.OMDB.BLL
Imports OM.OMDB.DTO
Imports OM.ChatCommands
Imports OM.SnipTool

#End Region

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "Favorites"

#Region "Make Favorite"
    ''' <summary>
    ''' The clicked menu item's Tag holds the target group id. Group 0 is the favourites group, and
    ''' any other value is a custom group. A SelIndex of -1 means no row is selected, so nothing is
    ''' added.
    ''' </summary>
    Private Sub AddToMyGroup(sender As System.Object, e As EventArgs)
        Try
            Dim menuItem As System.Windows.Forms.ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
            Dim c As TextAndImageCell = Nothing
            ' Column 0 of the visible grid holds the TextAndImageCell that carries either a UserId
            ' or a ckey.
            If dgvFilterUsers.Visible = True Then
                If SelIndex <> -1 Then
                    c = dgvFilterUsers(0, SelIndex)
                End If
            Else
                If SelIndex <> -1 Then
                    c = dgvUsers(0, SelIndex)
                End If
            End If
            If c Is Nothing Then Exit Sub
            Dim groupId As Long
            ' If the Tag does not parse, groupId stays 0, so the item is handled as the favourites
            ' group.
            Long.TryParse(menuItem.Tag, groupId)
            Dim uid As String = Func.GetUniqueAlphaNumericID()
            ' The same uid is passed to the CustomGroupHelper calls below, which ties them to this
            ' ShowFavouriteUsers entry.
            ToDoDelegateArgTask.Add(uid, New TaskArgDelegate(AddressOf ShowFavouriteUsers))
            ' The membership check runs once and serves both the user branch and the chat-room
            ' branch.
            Dim notExistUsers As Boolean = Not Modcommon.OMDB.CheckUserExistsInCustomGroup(groupId, c.UserId, c.ckey)
            ' A positive UserId marks a user row. Otherwise the cell's ckey identifies a chat
            ' room, and if the ckey is empty nothing is added.
            If c.UserId > 0 Then
                If groupId = 0 Then
                    FavouriteHelper.AddFavouriteUsers(c.UserId)
                    CustomGroupHelper.AddFavoriteGroup(uid, groupId)
                Else
                    CustomGroupHelper.AddCustomGroupUsersToServer(uid, groupId, notExistUsers, c.UserId, "", "")
                End If
            Else
                If Not String.IsNullOrEmpty(c.ckey) Then

                    If groupId = 0 Then
                        FavouriteHelper.AddFavouriteChatRooms(c.ckey)
                        CustomGroupHelper.AddFavoriteGroup(uid, groupId)
                    Else
                        CustomGroupHelper.AddCustomGroupUsersToServer(uid, groupId, notExistUsers, "", "", c.ckey)
                    End If

                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a grid row named "Favorites" exists. If an exception is logged, the
    ''' function falls through and returns the Boolean default, False.
    ''' </summary>
    Public Function CheckDefaultFavoritesGroupExists() As Boolean
        Try
            Dim dgvRow As DataGridViewRow = GetDataGridViewRow("Favorites")
            If dgvRow IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

#End Region

#Region "Show Favorite"
#Region "Show Favorites"

    ''' <summary>
    ''' Builds one "S&lt;id&gt;;" token per stored custom group; for example, groups 3 and 7 give
    ''' "S3;S7;". It also adds each group and its visible members to the grid. Returns Nothing if an
    ''' exception is logged.
    ''' </summary>
    Private Function ShowCustomGroupsInfavorites() As String
        Try
            Dim customGroups As String = ""

            ' A grid with no columns has not been set up yet. It is initialised first, and when
            ' authenticated on the all-users tab, or with favourites off, the current user is
            ' loaded and "Online Users" gets a count of 1.
            If dgvUsers.ColumnCount = 0 Then
                InitializeUserGrid(True)
                If client.Authenticated = True Then
                    If ALL_USERS_TAB_SELECTED OrElse SHOW_FAVOURITE_USERS = False Then
                        LoadCurrentUser()
                        GroupCollection.GetGroup("Online Users").UsersCount = 1
                    End If
                End If
            End If
            ' The flag stays True only while no "Favorites" row exists yet. It is passed unchanged
            ' to every grid-add call below.
            Dim allExistingDevelopers As Boolean = True
            If CheckDefaultFavoritesGroupExists() Then
                allExistingDevelopers = False
            End If
            Dim customGroupList As List(Of CustomGroup) = Modcommon.OMDB.GetCustomGroups()
            Dim customGroupUsersList As List(Of CustomGroupUser) = Modcommon.OMDB.GetCustomGroupUsers()
            Dim filterUserList As List(Of CustomGroupUser)
            Dim filterUser As CustomGroupUser
            Dim user As LUser
            Dim group As GroupInfo
            Dim singleUser As Boolean = False
            Dim group_hide = False
            For Each customGroupRow In customGroupList
                ' Members are fetched once for all groups and filtered per group here, so the
                ' database is not queried inside the loop.
                filterUserList = customGroupUsersList.Where(Function(s) s.CustomGroupID = customGroupRow.CustomGroupID).ToList()
                customGroups &= "S" & customGroupRow.CustomGroupID & ";"
                AddCustomChatGrouptoFavorites(customGroupRow.CustomGroupID, customGroupRow.CustomGroupName, filterUserList.Count, allExistingDevelopers, customGroupRow.SortOrder)

                For Each filterUser In filterUserList
                    ' Both flags are reset for each member, so one member's hidden state does not
                    ' carry over to the next.
                    singleUser = False
                    group_hide = False

                    ' A ServerUserID of 0 means the member is a whole group named by GroupName.
                    ' Its hidden check uses user id 0 together with that group's name.
                    If filterUser.ServerUserID = 0 Then
                        group = GroupCollection.GetGroup(filterUser.GroupName)
                        group_hide = Actions.CheckHideUser(0, group.Groupname)
                    Else
                        user = UserCollection.GetUser(filterUser.ServerUserID)
                        ' Users not found in UserCollection are skipped entirely and add nothing
                        ' to the grid.
                        If user Is Nothing Then
                            Continue For
                        Else
                            singleUser = Actions.CheckHideUser(user.UserId, user.Groupname)
                        End If
                    End If
                    ' Only one flag can be set for a given member, because the branch above
                    ' assigns just one of them.
                    If singleUser = False AndAlso group_hide = False Then
                        If filterUser.ServerUserID <> 0 Then
                            AddCustomGroupUsersToGrid(user, customGroupRow.CustomGroupID, customGroupRow.CustomGroupName, allExistingDevelopers, customGroupRow.SortOrder)
                        Else
                            AddGroupToFavoriteGrid(group, customGroupRow.CustomGroupID, customGroupRow.CustomGroupName, allExistingDevelopers, customGroupRow.SortOrder)
                        End If
                    End If

                Next
            Next
            Return customGroups
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens a new group chat tab under a freshly created room key. It then invites every known
    ''' user whose id, or whose group name, appears among the custom group's members.
    ''' </summary>
    Private Sub CustomGroupChat(ByVal cusgroupid As Integer, Optional amOwner As Boolean = True)
        Try
            Dim cuschatgroup As CustomGroupUser
            Dim cuschatgroups As List(Of CustomGroupUser)
            Dim groupusers As String = ""
            Dim uarr As List(Of OM.User.UserInfo) = OM.User.UserServices.GetUserList
            Dim roomJKey As OM.Packet.Jid = Modcommon.CreateRoomKey()

            Dim curGroupChat As ChatMaster = Modcommon.ICHAT_TABS.OpenGroupChat(roomJKey, True, True, False, True, "", False, amOwner, "", False)
            ' Lets pending window messages run after the tab opens and before the invitations are
            ' sent.
            Windows.Forms.Application.DoEvents()

            cuschatgroups = Modcommon.OMDB.GetCustomGroupUsers(cusgroupid)
            For Each cuschatgroup In cuschatgroups
                If String.IsNullOrEmpty(cuschatgroup.GroupName) Then
                    ' Members are joined as "id|" or "groupname|". For example, user 12 and group
                    ' Sales give "12|Sales|", which splits into "12" and "Sales" once empty entries
                    ' are dropped.
                    groupusers &= cuschatgroup.ServerUserID & "|"
                Else
                    groupusers &= cuschatgroup.GroupName & "|"
                End If

            Next
            ' The char conversion turns the string "|" into a one-element separator array.
            ' Dropping empty entries removes the blank that follows the trailing separator.
            Dim cgusers() As String = groupusers.Split(CType("|", Char()), StringSplitOptions.RemoveEmptyEntries)
            Dim arg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(curGroupChat, roomJKey.Bare)
            ' A user matches on UserId as a string or on Groupname. Users already found in the
            ' chat by name are not invited again.
            For Each infuser As OM.User.UserInfo In uarr
                If Array.IndexOf(cgusers, infuser.UserId.ToString) > -1 OrElse
                    Array.IndexOf(cgusers, infuser.Groupname) > -1 Then
                    If Modcommon.ICHAT_TABS.FindGroupUserIndex(curGroupChat, arg, infuser.Name) < 0 Then
                        ExtendsGroupChat.InviteUser(curGroupChat, arg, infuser.JKey, True)
                    End If
                End If
            Next
            ' After the invitations, the filtered grid is hidden if it was showing.
            If dgvFilterUsers.Visible = True Then
                HideFilterUsers()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' "None" is a placeholder entry with no group. For any other item, the Tag is converted to the
    ''' Integer group id.
    ''' </summary>
    Private Sub CustomGroupName_click(sender As System.Object, e As EventArgs)
        Try
            Dim mitem As System.Windows.Forms.ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)

            If mitem.Text = "None" Then
                Exit Sub
            End If
            CustomGroupChat(mitem.Tag)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns a run of spaces just wider than sz.Width when measured in font fp. It starts with
    ''' one space per character of status and adds two spaces at a time. For example, "Away" starts
    ''' at 4 spaces; if those measure 12 px against a width of 30, pairs are added until the width
    ''' exceeds 30.
    ''' </summary>
    Private Function GetRect2(ByVal status As String, ByVal p As Point, dgv As DataGridView,
                              sz As SizeF, fp As Font) As String
        Dim r As New Rectangle(p.X, p.Y, dgv.Width - 40, 40)
        Dim spaceToRemove = StrDup(status.Length, " ")
        ' The comparison is <=, so the returned width is always strictly greater than sz.Width.
        While TextRenderer.MeasureText(spaceToRemove, fp).Width <= sz.Width
            spaceToRemove &= StrDup(2, " ")
        End While
        Return spaceToRemove
    End Function
#End Region
#End Region
#Region "Tooltip to user"
    ''' <summary>
    ''' Builds the tooltip lines in this order: name, group, personal message, phone, then status
    ''' with a time suffix. Returns an empty string for Nothing or after a logged exception.
    ''' </summary>
    Private Function GetToolTipText(cuser As LUser) As String
        Try
            Dim tooltraplus, nme, grp As String
            Dim hm As String()
            Dim ush As String
            tooltraplus = String.Empty
            nme = String.Empty
            If cuser Is Nothing Then
                Return String.Empty
            End If
            grp = cuser.Groupname
            tooltraplus = cuser.Name & vbNewLine & grp
            If cuser.PersonalMessage IsNot Nothing Then
                If Not cuser.PersonalMessage.Equals("") Then
                    ' Only the text before the first "|" is shown; for example, "In meeting|x"
                    ' shows "In meeting".
                    If cuser.PersonalMessage.Contains("|") Then
                        hm = cuser.PersonalMessage.Split(CType("|", Char()))
                        ush = hm(1)
                        tooltraplus &= vbNewLine & ReplaceAmpSymbol(hm(0))

                    Else
                        tooltraplus &= vbNewLine & ReplaceAmpSymbol(cuser.PersonalMessage)
                    End If

                End If
            End If
            If Not String.IsNullOrEmpty(cuser.Phone) Then
                tooltraplus &= vbNewLine & cuser.Phone
            End If
            Dim suffix = String.Empty
            Dim ust = cuser.UserStatus
            ' A year of 1900 or earlier means the last-status time is unknown. In that case no
            ' suffix is added and the time is requested instead.
            If cuser.StatusTime.Year > 1900 Then
                ' This is the difference in calendar days, not elapsed hours. A status set at
                ' 23:50 yesterday and read at 00:10 today gives 1, which shows "Yesterday".
                Dim s = DateDiff(DateInterval.Day, cuser.StatusTime.Date, Now.Date)
                Dim dd As String
                Select Case s

                    Case 0
                        dd = cuser.StatusTime.ToShortTimeString()

                    Case 1
                        dd = "Yesterday"

                    Case Else
                        ' Assigning the Date to a String uses implicit conversion, which gives the
                        ' short date form with no time.
                        dd = cuser.StatusTime.Date

                End Select
                suffix = String.Format(" | {0}", dd)
            Else
                ' The handler is attached before the request so the reply is received.
                ' UpdateUserStatusTime detaches it again.
                AddHandler cuser.OnLastStatus, AddressOf UpdateUserStatusTime
                Actions.RequestLastStatus(client, cuser, cuser.JKey)
            End If

            tooltraplus &= vbNewLine & Modcommon.ChangeLanguageForText(ToFullString(ust)) & suffix

            Return tooltraplus
        Catch ex As Exception
            LogData(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Requests the last-status time for one user. Nothing is requested for id 0, unknown users,
    ''' online users, or users whose time is already known.
    ''' </summary>
    Private Sub RequestUserLastStatus(userID As Long)
        Try
            If userID = 0 Then
                Exit Sub
            End If
            Dim cu As LUser = UserCollection.GetUser(userID)
            If cu Is Nothing Then Return
            If cu.UserStatus = UserStatus.Online Then Return
            If cu.StatusTime.Year > 1900 Then Exit Sub

            AddHandler cu.OnLastStatus, AddressOf UpdateUserStatusTime
            Actions.RequestLastStatus(client, cu, cu.JKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches itself first so each subscription produces only one update. A later request can
    ''' then subscribe again without duplicate calls.
    ''' </summary>
    Private Sub UpdateUserStatusTime(user As LUser, statusMessage As String)
        Try
            RemoveHandler user.OnLastStatus, AddressOf UpdateUserStatusTime
            Actions.UpdateUserStatusTime(user, statusMessage)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "User Status Icon"
    ''' <summary>
    ''' Draws the leave, terminal, device and status icons for a cell. It returns topLeft moved 12
    ''' px right for online and idle-type statuses, but not for offline or away-from-mobile. Message
    ''' cells exit early and return the default Point (0, 0).
    ''' </summary>
    Private Function ShowNetworkIcon(e As System.Windows.Forms.DataGridViewCellPaintingEventArgs, textImageCell As TextAndImageCell, topLeft As Point, isLeaveToday As Boolean, isLeaveTomorrow As Boolean, isTerminalClient As Boolean, isRecentTabSeelected As Boolean, issearch As Boolean) As Point
        Try
            If textImageCell.IsMessage = True Then Exit Function
            Dim iconLocX As Integer = 40
            Dim idleLocX As Integer = 25
            Dim terminalLocX As Integer = 40
            Dim tempLeftPosition As Integer = 0
            Dim yoffset As Integer = 13
            ' Outside the recent tab and search, every base offset moves 6 px right. This gives
            ' iconLocX 46, idleLocX 31 and terminalLocX 46.
            If isRecentTabSeelected = False AndAlso issearch = False Then
                iconLocX += 6
                idleLocX += 6
                terminalLocX += 6
            End If
            ' Leave replaces the base offsets rather than adding to them. Outside recent and
            ' search this gives iconLocX 62 and idleLocX 50, with the leave icon drawn at X+33.
            If isLeaveToday OrElse isLeaveTomorrow Then
                iconLocX = 52
                idleLocX = 40
                If isRecentTabSeelected = False AndAlso issearch = False Then
                    iconLocX += 10
                    idleLocX += 10
                    tempLeftPosition = 8
                End If
                e.Graphics.DrawImage(
                    IIf(isLeaveToday, My.Resources.leave_today, My.Resources.leave_tomorrow3),
                    e.CellBounds.X + tempLeftPosition + 25,
                    e.CellBounds.Y + 3, 10, 10)
            End If

            ' The terminal icon is skipped for offline users. For away-from-mobile users it is
            ' drawn only when mobile status is shown as online.
            If isTerminalClient AndAlso textImageCell.status <> UserStatus.Offline Then
                If textImageCell.status <> UserStatus.AwayFromMobile OrElse DISPLAY_MOBILE_STATUS_ONLINE = True Then
                    If isLeaveToday OrElse isLeaveTomorrow Then
                        terminalLocX += 15
                    End If
                    ' Room is made for the terminal icon. With yoffset 25, the device image is
                    ' drawn 25 px left of the status icon instead of 13 px.
                    iconLocX += 12
                    idleLocX += 24
                    yoffset = 25

                    ' On the recent tab, outside search, the terminal icon is drawn 3 px further
                    ' left.
                    If isRecentTabSeelected AndAlso issearch = False Then
                        e.Graphics.DrawImage(My.Resources.terminal_client_10, e.CellBounds.X + terminalLocX - 3, e.CellBounds.Y + 3, 10, 10)
                    Else
                        e.Graphics.DrawImage(My.Resources.terminal_client_10, e.CellBounds.X + terminalLocX, e.CellBounds.Y + 3, 10, 10)
                    End If

                End If
            End If
            If textImageCell.status = UserStatus.Online Then
                topLeft.X = topLeft.X + 12


                If textImageCell.DeviceImage IsNot Nothing Then
                    e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + iconLocX - yoffset, e.CellBounds.Y + 3, 10, 10)
                End If

                e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconLocX, e.CellBounds.Y + 6)
            ElseIf textImageCell.status = UserStatus.AwayFromMobile Then

                If textImageCell.DeviceImage IsNot Nothing Then
                    e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + iconLocX - yoffset, e.CellBounds.Y + 3, 10, 10)
                End If
                ' When mobile status is shown as online, the mobile icon is placed from iconLocX.
                ' Otherwise it is placed from idleLocX, 12 px right with leave and 14 px right
                ' without.
                If DISPLAY_MOBILE_STATUS_ONLINE = True Then
                    e.Graphics.DrawImage(GetMobileStatusImage(), e.CellBounds.X + iconLocX - 1, e.CellBounds.Y + 4, 10, 10)
                Else
                    If isLeaveToday OrElse isLeaveTomorrow Then
                        e.Graphics.DrawImage(GetMobileStatusImage(), e.CellBounds.X + idleLocX + 12, e.CellBounds.Y + 3, 10, 10)
                    Else
                        e.Graphics.DrawImage(GetMobileStatusImage(), e.CellBounds.X + idleLocX + 14, e.CellBounds.Y + 3, 10, 10)
                    End If
                End If
            ElseIf textImageCell.status = UserStatus.Offline Then
                ' The offline icon uses idleLocX, so it sits left of where the online icon would
                ' be.
                e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + idleLocX + 2, e.CellBounds.Y + 6)

            Else
                topLeft.X = topLeft.X + 12
                If textImageCell.DeviceImage IsNot Nothing Then
                    e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + iconLocX - yoffset, e.CellBounds.Y + 3, 10, 10)
                End If
                e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + iconLocX, e.CellBounds.Y + 6)
            End If
            Return topLeft

        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' A second layout variant that does not return a position. Offsets start at 25 and move 6 px
    ''' right unless the recent tab is selected. With leave outside the recent tab, iconLocX becomes
    ''' 44 and the leave icon is drawn at X+33.
    ''' </summary>
    Private Sub HideNetworkIcon(e As System.Windows.Forms.DataGridViewCellPaintingEventArgs, textImageCell As TextAndImageCell, topLeft As Point, isLeaveToday As Boolean, isLeaveTomorrow As Boolean, isTerminalClient As Boolean, isRecentTabSelected As Boolean, search As Boolean)
        Try
            If textImageCell.IsMessage = True Then Exit Sub
            Dim iconLocX As Integer = 25
            Dim mobileStatusLocX As Integer = 25
            Dim yOffset As Integer = 0
            If isRecentTabSelected = False Then
                mobileStatusLocX += 6
                iconLocX += 6
            End If
            If isLeaveToday OrElse isLeaveTomorrow Then
                iconLocX = 36
                If isRecentTabSelected = False Then
                    iconLocX += 8
                    yOffset = 8
                End If
                e.Graphics.DrawImage(
                                    IIf(isLeaveToday, My.Resources.leave_today, My.Resources.leave_tomorrow3),
                                    e.CellBounds.X + yOffset + 25,
                                    e.CellBounds.Y + 3, 10, 10)
            End If

            If isTerminalClient AndAlso textImageCell.status <> UserStatus.Offline Then
                If textImageCell.status <> UserStatus.AwayFromMobile OrElse DISPLAY_MOBILE_STATUS_ONLINE = True Then
                    If isLeaveToday OrElse isLeaveTomorrow Then
                        mobileStatusLocX += 14
                    End If

                    ' The terminal icon shifts the status icon 9 px right. A further 4 px is added
                    ' when there is no device image and no leave marker.
                    iconLocX += 9

                    If textImageCell.DeviceImage Is Nothing AndAlso isLeaveToday = False AndAlso isLeaveTomorrow = False Then
                        iconLocX += 4
                    End If

                    e.Graphics.DrawImage(My.Resources.terminal_client_10, e.CellBounds.X + mobileStatusLocX, e.CellBounds.Y + 4, 10, 10)
                End If
            End If
            If textImageCell.status = UserStatus.Online Then

                e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconLocX + 2, e.CellBounds.Y + 6)
            ElseIf textImageCell.status = UserStatus.AwayFromMobile Then
                ' The away-from-mobile icon sits 1 px right of iconLocX with leave and no device
                ' image, and 2 px right with neither. It sits 2 px left when a device image is
                ' present.
                If textImageCell.DeviceImage Is Nothing AndAlso (isLeaveToday OrElse isLeaveTomorrow) Then
                    e.Graphics.DrawImage(GetMobileStatusImage(), e.CellBounds.X + iconLocX + 1, e.CellBounds.Y + 3, 10, 10)
                ElseIf textImageCell.DeviceImage Is Nothing Then
                    e.Graphics.DrawImage(GetMobileStatusImage(), e.CellBounds.X + iconLocX + 2, e.CellBounds.Y + 3, 10, 10)
                Else
                    e.Graphics.DrawImage(GetMobileStatusImage(), e.CellBounds.X + iconLocX - 2, e.CellBounds.Y + 3, 10, 10)
                End If
            ElseIf textImageCell.status = UserStatus.Offline Then
                ' The offline icon sits 4 px right of iconLocX when a leave marker shows without a
                ' device image, and 3 px right in the other cases reached here.
                If textImageCell.DeviceImage Is Nothing AndAlso (isLeaveToday OrElse isLeaveTomorrow) AndAlso textImageCell.status = UserStatus.Offline Then
                    e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + iconLocX + 4, e.CellBounds.Y + 6)
                ElseIf textImageCell.DeviceImage Is Nothing AndAlso (isLeaveToday OrElse isLeaveTomorrow) AndAlso textImageCell.status <> UserStatus.Offline Then
                    e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + iconLocX + 2, e.CellBounds.Y + 6)
                ElseIf textImageCell.DeviceImage Is Nothing AndAlso textImageCell.status <> UserStatus.Offline Then
                    e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + iconLocX, e.CellBounds.Y + 6)
                Else
                    e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + iconLocX + 3, e.CellBounds.Y + 6)
                End If
            Else
                e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + iconLocX + 2, e.CellBounds.Y + 6)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Draws a 16×16 acknowledgement icon 30 px in from the cell's right edge when the cell's ckey
    ''' has unread acknowledgements. It is drawn at y+2 when photos are hidden and at y+15
    ''' otherwise. Cells with no ckey are skipped.
    ''' </summary>
    Private Sub ShowAcknowledgementIcon(e As System.Windows.Forms.DataGridViewCellPaintingEventArgs, textImageCell As TextAndImageCell, dgv As DataGridView)
        Try
            If textImageCell.ckey Is Nothing Then Exit Sub
            If AckUnreadMessageCollection.CheckUserExists(textImageCell.ckey) = True Then
                If HIDE_PHOTO = True Then
                    e.Graphics.DrawImage(My.Resources.ack_icon1, e.CellBounds.X + e.CellBounds.Width - 30, e.CellBounds.Y + 2, 16, 16)
                Else
                    e.Graphics.DrawImage(My.Resources.ack_icon1, e.CellBounds.X + e.CellBounds.Width - 30, e.CellBounds.Y + 15, 16, 16)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
End Class
