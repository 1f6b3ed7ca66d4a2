' Handles the user grid's custom-group menu actions, fills the favourites area with custom groups
' and their members, opens a group chat for a custom group, and paints status icons and tooltips
' for user cells. The menu handlers read the selected row through SelIndex from whichever grid is
' visible, either dgvFilterUsers or dgvUsers, and pass the work to OMDB, FavouriteHelper,
' CustomGroupHelper and the ICHAT_TABS chat layer. Last-status lookups are paired: GetToolTipText
' or RequestUserLastStatus subscribes UpdateUserStatusTime to OnLastStatus before sending a
' request, and that handler unsubscribes itself when the reply arrives. Every method catches its
' own exceptions and passes them to LogData, so a failing function returns the default value for
' its type.
Imports System.Drawing
Imports OM.DragDrop
Imports OM.File
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Imports OM.OMDB
Imports OM.OMDB.DTO
Imports Newtonsoft.Json
Imports OM.Common
Imports OM.ChatCommands
Imports OM.RD
Imports OM.Packet
Imports OM.Client
Imports OM.Plugin
Imports OM.User
Imports OM.Snip
Imports BELREDOR.RDPro
Imports System.Linq.Expressions

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Menu handler that adds the selected row's user or chat room to the group whose id is stored
    ''' in the menu item's Tag. Group id 0 means the favourites list.
    ''' </summary>
    Private Sub AddToMyGroup(ByVal sender As Object, e As EventArgs)
        Try
            Dim ts As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
            Dim temptext As TextAndImageCell = Nothing
            ' The filter grid takes priority while it is shown, because SelIndex then refers to
            ' its rows. A SelIndex of -1 leaves temptext as Nothing and the handler exits.
            If dgvFilterUsers.Visible Then
                If SelIndex <> -1 Then temptext = DirectCast(dgvFilterUsers(0, SelIndex), TextAndImageCell)
            Else
                If SelIndex <> -1 Then temptext = DirectCast(dgvUsers(0, SelIndex), TextAndImageCell)
            End If
            If temptext Is Nothing Then Return
            Dim intgroupId As Long
            ' If the Tag does not parse, TryParse leaves intgroupId at 0, so the entry is treated
            ' as a favourite.
            Long.TryParse(CStr(ts.Tag), intgroupId)
            Dim result As String = GetUniqueAlphaNumericID()
            ' The callback is registered under the new id before any helper call, so the same id
            ' passed to CustomGroupHelper maps back to ShowFavouriteUsers.
            ToDoDelegateArgTask.Add(result, AddressOf Me.ShowFavouriteUsers)
            ' This membership flag is computed once and passed only to the custom-group server
            ' call, which learns from it whether the entry is new to that group.
            Dim b As Boolean = Not OMDB.CheckUserExistsInCustomGroup(CInt(intgroupId), temptext.UserId, temptext.ckey)
            ' A positive UserId takes precedence over ckey. If the cell has neither, nothing is
            ' sent.
            If temptext.UserId > 0 Then
                If intgroupId = 0 Then
                    FavouriteHelper.AddFavouriteUsers(CStr(temptext.UserId))
                    CustomGroupHelper.AddFavoriteGroup(result, intgroupId)
                Else
                    CustomGroupHelper.AddCustomGroupUsersToServer(result, intgroupId, b, CStr(temptext.UserId), "", "")
                End If
            ElseIf Not String.IsNullOrEmpty(temptext.ckey) Then
                If intgroupId = 0 Then
                    FavouriteHelper.AddFavouriteChatRooms(temptext.ckey)
                    CustomGroupHelper.AddFavoriteGroup(result, intgroupId)
                Else
                    CustomGroupHelper.AddCustomGroupUsersToServer(result, intgroupId, b, "", "", temptext.ckey)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks for the default favourites group by finding a grid row named "Favorites". If the
    ''' lookup throws, the exception is logged and the function falls through to return False.
    ''' </summary>
    Public Function CheckDefaultFavoritesGroupExists() As Boolean
        Try
            If GetDataGridViewRow("Favorites") IsNot Nothing Then
                Return True
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds one header per custom group to the favourites grid, followed by its visible members,
    ''' and returns the group ids as a string such as "S3;S7;".
    ''' </summary>
    Private Function ShowCustomGroupsInfavorites() As String
        Try
            ' An empty grid is set up first. When signed in, and either the all-users tab is
            ' selected or favourites are not shown, the current user is loaded as the single
            ' online user.
            If dgvUsers.ColumnCount = 0 Then
                InitializeUserGrid(True)
                If ExClient.Client.Authenticated Then
                    If ALL_USERS_TAB_SELECTED = True OrElse SHOW_FAVOURITE_USERS = False Then
                        LoadCurrentUser()
                        GroupCollection.GetGroup("Online Users").UsersCount = 1
                    End If
                End If
            End If
            Dim strIDs As String = ""
            Dim cuser As LUser = Nothing
            Dim group As GroupInfo = Nothing
            Dim bhide As Boolean = False
            Dim bHideGroup As Boolean = False
            Dim toggle As Boolean = True
            ' toggle is True only while no "Favorites" row exists yet. It is passed unchanged to
            ' every add call below.
            If CheckDefaultFavoritesGroupExists() Then
                toggle = False
            End If
            ' All groups and all memberships are loaded once and then matched in memory per group,
            ' rather than queried once for each group.
            Dim customGroups As List(Of CustomGroup) = OMDB.GetCustomGroups
            Dim customGroupsUsers As List(Of CustomGroupUser) = OMDB.GetCustomGroupUsers
            For Each cst As CustomGroup In customGroups
                Dim items As List(Of CustomGroupUser) = (From x In customGroupsUsers Where x.CustomGroupID = cst.CustomGroupID).ToList
                strIDs += "S" + CStr((cst.CustomGroupID)) + ";"
                ' The header count is items.Count, which is taken before hidden or unknown members
                ' are skipped. A group with 3 members, one of them hidden, still shows 3.
                AddCustomChatGrouptoFavorites(CStr((cst.CustomGroupID)), cst.CustomGroupName, items.Count, toggle, CInt(cst.SortOrder))
                For Each item As CustomGroupUser In items
                    bhide = False
                    bHideGroup = False
                    ' A member with ServerUserID 0 stands for a whole user group, found by
                    ' GroupName. Any other value is a single user.
                    If item.ServerUserID = 0 Then
                        group = GroupCollection.GetGroup(item.GroupName)
                        bHideGroup = CBool(Actions.CheckHideUser(0, group.Groupname))
                    Else
                        cuser = UserCollection.GetUser(CInt(item.ServerUserID))
                        ' Users that are not in UserCollection are skipped without being drawn.
                        If cuser Is Nothing Then Continue For
                        bhide = CBool(Actions.CheckHideUser(CInt(cuser.UserId), cuser.Groupname))
                    End If
                    If bhide = False AndAlso bHideGroup = False Then
                        If item.ServerUserID <> 0 Then
                            AddCustomGroupUsersToGrid(cuser, CStr((cst.CustomGroupID)), cst.CustomGroupName, toggle, CInt(cst.SortOrder))
                        Else
                            AddGroupToFavoriteGrid(group, CStr((cst.CustomGroupID)), cst.CustomGroupName, toggle, CInt(cst.SortOrder))
                        End If

                    End If
                Next
            Next
            Return strIDs
        Catch ex As Exception
            ' After an exception is logged, the function returns Nothing instead of an id list.
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Opens a new group chat room and invites every known user who matches an entry of the custom
    ''' group, either by user id or by the user's group name.
    ''' </summary>
    Private Sub CustomGroupChat(ByVal cusgroupid As Integer, Optional amOwner As Boolean = True)

        Try
            Dim users As List(Of UserInfo)
            users = UserServices.GetUserList
            Dim roomKey As Jid = CreateRoomKey()
            Dim roomData As ChatMaster = ICHAT_TABS.OpenGroupChat(roomKey, True, True, False, True, "", False, amOwner, "", False)
            ' Lets the form handle pending window messages after the chat tab opens and before its
            ' member list is queried.
            System.Windows.Forms.Application.DoEvents()
            Dim items As List(Of CustomGroupUser) = OMDB.GetCustomGroupUsers(cusgroupid)
            Dim strIDs As String = ""
            For Each item As CustomGroupUser In items
                ' When an entry has a group name, the name is used instead of its ServerUserID.
                If String.IsNullOrEmpty(item.GroupName) Then
                    strIDs = strIDs & CStr(item.ServerUserID) & "|"
                Else
                    strIDs = strIDs & item.GroupName & "|"
                End If
            Next
            Dim customUsers = strIDs.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)

            Dim argThreads As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(roomData, roomKey.Bare)

            For Each ele As UserInfo In users
                ' Entries may be user IDs or group names. A group-name match invites every user in
                ' that group. For example, "12|Sales|" splits into "12" and "Sales"; empty
                ' entries are dropped.
                If Array.IndexOf(customUsers, ele.UserId.ToString) > -1 OrElse Array.IndexOf(customUsers, ele.Groupname) > -1 Then
                    ' A user whose name is already in the room is not invited again, so
                    ' overlapping id and group entries give one invite.
                    If ICHAT_TABS.FindGroupUserIndex(roomData, argThreads, ele.Name) < 0 Then
                        ExtendsGroupChat.InviteUser(roomData, argThreads, ele.JKey, True)
                    End If
                End If
            Next
            If dgvFilterUsers.Visible Then
                HideFilterUsers()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CustomGroupName_click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim ts As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
            ' The "None" item is a placeholder with no group id, so it is ignored. For every other
            ' item, CInt(Tag) must yield the custom group id.
            If ts.Text = "None" Then Return
            CustomGroupChat(CInt(ts.Tag), True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Drawing Routines"

    ''' <summary>
    ''' This returns a run of spaces whose measured width in fp is the first to go past sz.Width. It
    ''' starts at the status length and grows by two each time. The spaces are measured before a dot,
    ''' as Mono's TextRenderer leaves trailing spaces out of a width.
    ''' </summary>
    Private Function GetRect2(ByVal [status] As String, ByVal p As System.Drawing.Point, ByVal dgv As DataGridView, ByVal sz As SizeF, ByVal fp As Font) As String
        Dim r As New Rectangle(p.X, p.Y, dgv.Width - 40, 40)
        Dim s As String = StrDup([status].Length, " ")
        ' For example, a status of "Busy" starts at 4 spaces. If those measure 20 pixels and
        ' sz.Width is 23, the loop grows to 6 spaces, which measure 30, and stops. The result
        ' never has fewer spaces than the status has characters.
        Do While TextRenderer.MeasureText(s & ".", fp).Width - TextRenderer.MeasureText(".", fp).Width <= sz.Width
            s += StrDup(2, " ")
        Loop

        Return s
    End Function


#End Region

    ''' <summary>
    ''' Builds a multi-line tooltip from name, group name, personal message, phone and status, with
    ''' a time for that status when one is known.
    ''' </summary>
    Private Function GetToolTipText(ByVal cuser As LUser) As String
        Try
            Dim availability As String = String.Empty
            Dim message As String = String.Empty

            If cuser Is Nothing Then Return String.Empty
            availability = cuser.Name + Microsoft.VisualBasic.Constants.vbCrLf + cuser.Groupname
            Dim arr() As String

            If cuser.PersonalMessage IsNot Nothing AndAlso cuser.PersonalMessage.Equals("") = False Then
                ' A message containing "|" always splits into at least two parts, so arr(1)
                ' exists. Only the part before the first "|" is shown.
                If cuser.PersonalMessage.Contains("|") Then
                    arr = cuser.PersonalMessage.Split("|"c)
                    message = arr(1)
                    availability += Microsoft.VisualBasic.Constants.vbCrLf + StringHelper.ReplaceAmpSymbol(arr(0))
                Else
                    availability += Microsoft.VisualBasic.Constants.vbCrLf + StringHelper.ReplaceAmpSymbol(cuser.PersonalMessage)
                End If
            End If
            If Not String.IsNullOrEmpty(cuser.Phone) Then
                availability += Microsoft.VisualBasic.Constants.vbCrLf + cuser.Phone
            End If
            Dim lastStatusTime As String = String.Empty
            Dim stat As UserStatus = cuser.UserStatus

            ' A year after 1900 marks a status time as known. Otherwise the time is requested, and
            ' this tooltip shows the status without one.
            If cuser.StatusTime.Year > 1900 Then
                Dim status_time As String = ""
                ' Days are counted between calendar dates and not between timestamps. A status at
                ' 23:50 viewed at 00:10 gives 1 and shows "Yesterday". Future dates fall to the
                ' date branch.
                Dim ddiff As Long = DateDiff(DateInterval.Day, cuser.StatusTime.Date, Now.Date)
                Select Case ddiff
                    Case 0
                        status_time = cuser.StatusTime.ToShortTimeString
                    Case 1
                        status_time = "Yesterday"
                    Case Else
                        status_time = CStr(cuser.StatusTime.Date)
                End Select
                lastStatusTime = String.Format(" | {0}", status_time)
            Else
                ' The handler is attached before the request, so a reply cannot arrive before it
                ' is listening.
                AddHandler cuser.OnLastStatus, AddressOf UpdateUserStatusTime
                Actions.RequestLastStatus(ExClient.Client, cuser, cuser.JKey)
            End If
            availability += Microsoft.VisualBasic.Constants.vbCrLf + ChangeLanguageForText(ToFullString(stat)) + lastStatusTime
            Return availability
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#Region "Network Icon in user grid"

    ''' <summary>
    ''' Asks the server for a user's last status time, but only for a known, non-online user whose
    ''' time is not already set. Id 0 and unknown ids are ignored.
    ''' </summary>
    Private Sub RequestUserLastStatus(ByVal userID As Long)
        Try

            If userID = 0 Then Return
            Dim user As LUser = UserCollection.GetUser(CInt(userID))
            If user Is Nothing Then Return
            If user.UserStatus = UserStatus.ONLINE OrElse user.StatusTime.Year > 1900 Then Return
            AddHandler user.OnLastStatus, AddressOf UpdateUserStatusTime
            Actions.RequestLastStatus(ExClient.Client, user, user.JKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub UpdateUserStatusTime(ByVal user As LUser, ByVal statusMessage As String)
        Try
            ' The handler removes itself first, so each subscription handles exactly one reply.
            RemoveHandler user.OnLastStatus, AddressOf UpdateUserStatusTime
            Actions.UpdateUserStatusTime(user, statusMessage)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the leave, terminal-client, device and status icons at the left of a user cell. It
    ''' returns topLeft moved 12 pixels right for online and idle users, so the caller can place
    ''' text after the wider icon group.
    ''' </summary>
    Private Function ShowNetworkIcon(ByVal e As DataGridViewCellPaintingEventArgs, ByVal textImageCell As TextAndImageCell, ByVal topLeft As Point, ByVal isLeaveToday As Boolean, ByVal isLeaveTomorrow As Boolean, ByVal isTerminalClient As Boolean,
                                     ByVal isRecentTabSeelected As Boolean, ByVal issearch As Boolean) As Point
        Try
            ' Message rows get no icons. Returning Nothing gives a Point of (0,0).
            If textImageCell.IsMessage Then Return Nothing
            Dim iconImageX As Integer = 40
            Dim iconDeviceX As Integer = 25
            Dim terminalClientX As Integer = 40
            Dim iconLeaveX As Integer = 0
            Dim secondDeviceX As Integer = 13
            ' Outside the recent tab and search results, every icon moves 6 pixels right.
            If isRecentTabSeelected = False AndAlso issearch = False Then
                iconImageX += 6
                iconDeviceX += 6
                terminalClientX += 6
            End If
            ' A leave marker pushes the status icons further right, to 52 or 62, and is itself
            ' drawn at X+25, or at X+33 in the normal tab.
            If isLeaveToday OrElse isLeaveTomorrow Then
                iconImageX = 52
                iconDeviceX = 40
                If isRecentTabSeelected = False AndAlso issearch = False Then
                    iconImageX += 10
                    iconDeviceX += 10
                    iconLeaveX = 8
                End If
                e.Graphics.DrawImage(IIf(isLeaveToday, My.Resources.leave_today, My.Resources.leave_tomorrow3), e.CellBounds.X + iconLeaveX + 25, e.CellBounds.Y + 3, 10, 10)
            End If
            ' A terminal-client marker is drawn for any user who is not offline. Mobile users get
            ' it only when mobile is displayed as online. For example, a normal-tab terminal user
            ' with no leave gets the status icon at X+58, the device image at X+33 and the marker
            ' at X+46.
            If isTerminalClient AndAlso Not (textImageCell.status = UserStatus.OFFLINE) Then
                If textImageCell.status <> UserStatus.ONLINE_MOBILE OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                    If isLeaveToday OrElse isLeaveTomorrow Then terminalClientX += 15
                    iconImageX += 12
                    iconDeviceX += 24
                    secondDeviceX = 25
                    If isRecentTabSeelected AndAlso issearch = False Then
                        e.Graphics.DrawImage(My.Resources.terminal_client_10, e.CellBounds.X + terminalClientX - 3, e.CellBounds.Y + 3, 10, 10)
                    Else
                        e.Graphics.DrawImage(My.Resources.terminal_client_10, e.CellBounds.X + terminalClientX, e.CellBounds.Y + 3, 10, 10)
                    End If
                End If

            End If
            ' Only the online branch and the final idle branch shift topLeft. Mobile and offline
            ' icons leave the text position unchanged.
            If textImageCell.status = UserStatus.ONLINE Then
                topLeft.X += 12
                If textImageCell.DeviceImage IsNot Nothing Then
                    e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + iconImageX - secondDeviceX, e.CellBounds.Y + 3, 10, 10)
                End If
                e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconImageX, e.CellBounds.Y + 6)
            ElseIf textImageCell.status = UserStatus.ONLINE_MOBILE Then
                If textImageCell.DeviceImage IsNot Nothing Then
                    e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + iconImageX - secondDeviceX, e.CellBounds.Y + 3, 10, 10)
                End If
                If DISPLAY_MOBILE_STATUS_ONLINE Then
                    e.Graphics.DrawImage(GetMobileStatusImage(), e.CellBounds.X + iconImageX - 1, e.CellBounds.Y + 4, 10, 10)
                Else
                    If isLeaveToday OrElse isLeaveTomorrow Then
                        e.Graphics.DrawImage(GetMobileStatusImage(), e.CellBounds.X + iconDeviceX + 12, e.CellBounds.Y + 3, 10, 10)
                    Else
                        e.Graphics.DrawImage(GetMobileStatusImage(), e.CellBounds.X + iconDeviceX + 14, e.CellBounds.Y + 3, 10, 10)
                    End If
                End If
            ElseIf textImageCell.status = UserStatus.OFFLINE Then
                ' Offline icons line up with the device column instead of the status column.
                e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + iconDeviceX + 2, e.CellBounds.Y + 6)
            Else
                ' Any status other than online, mobile or offline is drawn with the idle icon.
                topLeft.X += 12
                If textImageCell.DeviceImage IsNot Nothing Then
                    e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + iconImageX - secondDeviceX, e.CellBounds.Y + 3, 10, 10)
                End If
                e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + iconImageX, e.CellBounds.Y + 6)
            End If
            Return topLeft
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Draws the same leave, terminal and status icons as ShowNetworkIcon, but without device
    ''' images and at tighter offsets. It returns nothing, so the text position is not adjusted.
    ''' </summary>
    Private Sub HideNetworkIcon(ByVal e As DataGridViewCellPaintingEventArgs, ByVal textImageCell As TextAndImageCell, ByVal topLeft As Point, ByVal isLeaveToday As Boolean, ByVal isLeaveTomorrow As Boolean, ByVal isTerminalClient As Boolean,
                                ByVal isRecentTabSelected As Boolean, ByVal search As Boolean)
        Try

            If textImageCell.IsMessage Then Return
            Dim iconImageX As Integer = 25
            Dim iconDeviceX As Integer = 25
            Dim iconLeaveX As Integer = 0
            ' Only the recent-tab flag moves icons here. The search flag is not read.
            If isRecentTabSelected = False Then
                iconDeviceX += 6
                iconImageX += 6
            End If
            If isLeaveToday OrElse isLeaveTomorrow Then
                iconImageX = 36
                If isRecentTabSelected = False Then
                    iconImageX += 8
                    iconLeaveX = 8
                End If
                e.Graphics.DrawImage(IIf(isLeaveToday, My.Resources.leave_today, My.Resources.leave_tomorrow3), e.CellBounds.X + iconLeaveX + 25, e.CellBounds.Y + 3, 10, 10)
            End If
            If isTerminalClient AndAlso Not (textImageCell.status = UserStatus.OFFLINE) Then
                If textImageCell.status <> UserStatus.ONLINE_MOBILE OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                    If isLeaveToday OrElse isLeaveTomorrow Then iconDeviceX += 14
                    iconImageX += 9
                    ' For example, in a normal tab with no leave and no device image, a terminal
                    ' user's status X becomes 25+6+9+4 = 44, and the online icon lands at X+46.
                    If textImageCell.DeviceImage Is Nothing AndAlso isLeaveToday = False AndAlso isLeaveTomorrow = False Then
                        iconImageX += 4
                    End If
                    e.Graphics.DrawImage(My.Resources.terminal_client_10, e.CellBounds.X + iconDeviceX, e.CellBounds.Y + 4, 10, 10)
                End If
            End If

            If textImageCell.status = UserStatus.ONLINE Then
                e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + iconImageX + 2, e.CellBounds.Y + 6)
            ElseIf textImageCell.status = UserStatus.ONLINE_MOBILE Then
                If textImageCell.DeviceImage Is Nothing AndAlso (isLeaveToday OrElse isLeaveTomorrow) Then
                    e.Graphics.DrawImage(GetMobileStatusImage(), e.CellBounds.X + iconImageX + 1, e.CellBounds.Y + 3, 10, 10)
                ElseIf textImageCell.DeviceImage Is Nothing Then
                    e.Graphics.DrawImage(GetMobileStatusImage(), e.CellBounds.X + iconImageX + 2, e.CellBounds.Y + 3, 10, 10)
                Else
                    e.Graphics.DrawImage(GetMobileStatusImage(), e.CellBounds.X + iconImageX - 2, e.CellBounds.Y + 3, 10, 10)
                End If
            ElseIf textImageCell.status = UserStatus.OFFLINE Then
                ' With no device image and a leave flag, the offline icon sits 4 pixels past
                ' iconImageX. Every other offline case places it 3 pixels past.
                If textImageCell.DeviceImage Is Nothing AndAlso (isLeaveToday OrElse isLeaveTomorrow) AndAlso textImageCell.status = UserStatus.OFFLINE Then
                    e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + iconImageX + 4, e.CellBounds.Y + 6)
                ElseIf textImageCell.DeviceImage Is Nothing AndAlso (isLeaveToday OrElse isLeaveTomorrow) AndAlso textImageCell.status <> UserStatus.OFFLINE Then
                    e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + iconImageX + 2, e.CellBounds.Y + 6)
                ElseIf textImageCell.DeviceImage Is Nothing AndAlso textImageCell.status <> UserStatus.OFFLINE Then
                    e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + iconImageX, e.CellBounds.Y + 6)
                Else
                    e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + iconImageX + 3, e.CellBounds.Y + 6)
                End If
            Else
                e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + iconImageX + 2, e.CellBounds.Y + 6)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Acknowledgement of unread messages icon"

    ''' <summary>
    ''' Draws a 16-pixel acknowledgement icon 30 pixels from the cell's right edge when the cell's
    ''' ckey has unread messages awaiting acknowledgement. Cells without a ckey are skipped.
    ''' </summary>
    Private Sub ShowAcknowledgementIcon(ByVal e As DataGridViewCellPaintingEventArgs, ByVal textImageCell As TextAndImageCell, ByVal dgv As DataGridView)
        Try
            If textImageCell.ckey Is Nothing Then Return

            If AckUnreadMessageCollection.CheckUserExists(textImageCell.ckey) = False Then Return
            ' Without photos the row is short, so the icon sits near the top. With photos it is
            ' lowered to 15 pixels.
            If HIDE_PHOTO = True Then
                e.Graphics.DrawImage(My.Resources.ack_icon1, e.CellBounds.X + e.CellBounds.Width - 30, e.CellBounds.Y + 2, 16, 16)
            Else
                e.Graphics.DrawImage(My.Resources.ack_icon1, e.CellBounds.X + e.CellBounds.Width - 30, e.CellBounds.Y + 15, 16, 16)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
