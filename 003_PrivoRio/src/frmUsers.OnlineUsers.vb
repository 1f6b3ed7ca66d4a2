' Keeps the users grid and its group counters in step as users come online or go offline.
' AddUserOnline and RemoveUserOnline are the entry points. Each raises the status alert, then
' takes the user's old row out through RemoveOfflineUserFromGrid or RemoveOnlineUserFromGrid,
' re-adds it through AddUsersToGrid, and finally restores scroll and selection; AddUserOnline does
' this only on the all-users tab. Rows live in userstable and Hideuserstable, whose "cellgrid"
' text carries a kind such as "U", "OU", "G" or "O" and a key, which CheckUserOfflineInTable
' reads. Group counters are moved one step at a time here, while ShowAllUsersCount and
' GetOnlineUsersCount recount from the whole user collection.
Imports OM.Common
Imports OM.User
Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Counts users who are neither offline nor hidden; a user in another location counts only when
    ''' DISPLAY_MOBILE_STATUS_ONLINE is set. For example, users Online, Offline and
    ''' InAnotherLocation with the flag off give 1. On an exception the error is logged and 0 is
    ''' returned, since ucount starts at 0.
    ''' </summary>
    Public Function GetOnlineUsersCount() As Integer
        Dim ucount As Integer
        Try

            Dim olusers As List(Of UserInfo) = UserCollection.GetUsers.Where(Function(u) u.UserStatus <> UserStatus.Offline AndAlso Not u.IsHidden AndAlso
                                                                                             (If(DISPLAY_MOBILE_STATUS_ONLINE, True, u.UserStatus <> UserStatus.InAnotherLocation))).ToList
            ucount = olusers.Count

        Catch ex As Exception
            LogData("AlertOnStatusChange", ex)
        End Try
        Return ucount
    End Function


    ''' <summary>
    ''' Takes an online user's row out of the current view. It returns True only on the plain grid
    ''' path. The favourites, recent-tab and existing-offline-row branches leave by Exit Function,
    ''' which returns False, so RemoveUserOnline then stops without re-adding the user.
    ''' </summary>
    Public Function RemoveOnlineUserFromGrid(ruser As LUser) As Boolean
        Try
            If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                ChangeStatusForFavoriteUser(ruser, UserStatus.None)
                Exit Function
            ElseIf RECENT_TAB_SELECTED AndAlso Not dgvFilterUsers.Visible Then
                ' On the recent tab the entry stays, and its photo is redrawn only when the user
                ' now counts as offline, which includes being in another location while mobile
                ' status is not shown as online.
                If ruser.UserStatus = UserStatus.Offline OrElse (ruser.UserStatus = UserStatus.InAnotherLocation AndAlso Not DISPLAY_MOBILE_STATUS_ONLINE) Then
                    Dim udata = RecentCollection.GetRecent(ruser.Key)
                    If udata IsNot Nothing Then
                        udata.cellImg = CropToCircle(GetUserPhoto(ruser.UserId, ruser.UserStatus, True, False, True, False, 5, False, "", ""), 21)
                    End If
                End If
                UpdateCellValue(ruser.Key)
                ChangeAllUsersCount(False, ruser)
                Exit Function
            End If

            ' If the user already has an "OU" row, only the "U" row goes and no group counter
            ' changes.
            If CheckUserOfflineInTable(ruser.Key, "OU") Then
                RemoveUserFromDataTable(ruser.Key, "U")
                ChangePersonalMessageAndStatus(ruser, UserStatus.None)
                Exit Function
            End If

            RemoveUserFromDataTable(ruser.Key, "U")
            ' In the availability view the "Online Users" count only drops for users it counted,
            ' using the same rule as GetOnlineUsersCount; in the others the user's department's.
            If SORT_VIEW = SortType.Availability Then
                If ruser.UserStatus <> UserStatus.InAnotherLocation OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                    Dim group = GroupCollection.GetGroup("Online Users")
                    group.UsersListCount = group.UsersListCount - 1
                    UpdateCellValue("Online Users")
                End If
            ElseIf GroupCollection.GetGroup(ruser.Groupname) IsNot Nothing Then
                Dim group = GroupCollection.GetGroup(ruser.Groupname)
                group.UsersListCount = group.UsersListCount - 1
                UpdateCellValue(ruser.Groupname)
                ' With offline users in a separate group, a department's "G" row is removed as
                ' soon as its online count reaches zero. Otherwise it stays until its offline
                ' count is zero too; e.g. UsersListCount going 1 to 0 with OfflineUsersListCount 2
                ' keeps the row.
                If group.UsersListCount <= 0 AndAlso OFFLINEUSER_SEPARATEGROUP Then
                    RemoveUserFromDataTable(ruser.Groupname, "G")
                ElseIf group.UsersListCount <= 0 AndAlso group.OfflineUsersListCount <= 0 AndAlso Not OFFLINEUSER_SEPARATEGROUP Then
                    RemoveUserFromDataTable(ruser.Groupname, "G")
                End If
            End If
            ChangeAllUsersCount(False, ruser)
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Recomputes the "Online Users" UsersCount from scratch rather than adjusting it. The reset to
    ''' zero comes before the empty check, so an empty collection leaves 0. Hidden users are judged
    ''' by CheckHideUser here, where GetOnlineUsersCount uses IsHidden.
    ''' </summary>
    Public Sub ShowAllUsersCount()
        Try
            Dim olusers = UserCollection.GetUsers.ToList
            If GroupCollection.GetGroup("Online Users") Is Nothing Then Return
            GroupCollection.GetGroup("Online Users").UsersCount = 0
            If olusers Is Nothing OrElse olusers.Count = 0 Then Return

            For Each item As User In olusers
                If Not item.UserStatus = UserStatus.Offline Then
                    If CheckHideUser(item.UserId, item.Groupname) = False Then
                        If Not item.UserStatus = UserStatus.InAnotherLocation OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                            GroupCollection.GetGroup("Online Users").UsersCount = GroupCollection.GetGroup("Online Users").UsersCount + 1
                        End If
                    End If
                End If
            Next
            Dim USCnt = GroupCollection.GetGroup("Online Users").UsersCount

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Moves the "Online Users" UsersCount, not the UsersListCount that the grid removal lowers, by
    ''' one. This happens only when favourites or recent users are shown and that group exists.
    ''' </summary>
    Private Sub ChangeAllUsersCount(ByVal Increase As Boolean, ruser As LUser)
        Try
            If SHOW_FAVOURITE_USERS OrElse SHOW_RECENT_USERS Then
                If Not GroupCollection.CheckGroupExists("Online Users") Then Return
                If Increase Then
                    GroupCollection.GetGroup("Online Users").UsersCount = GroupCollection.GetGroup("Online Users").UsersCount + 1
                Else
                    GroupCollection.GetGroup("Online Users").UsersCount = GroupCollection.GetGroup("Online Users").UsersCount - 1
                End If
                ' When the recent list has not been loaded and is not on screen, its count is
                ' refreshed through ThreadShowRecentUsersCount.
                If Not RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS AndAlso RECENT_USERS_LOADED = False Then ThreadShowRecentUsersCount()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a user going offline. The client's own user is processed even when hidden.
    ''' </summary>
    Public Sub RemoveUserOnline(ruser As LUser)
        Try

            If CheckHideUser(ruser.UserId, ruser.Groupname) AndAlso ruser.UserId <> Client.UserId Then Return
            AlertOnStatusChange(ruser)

            ' The first visible row index and its cell text are kept in the form-level rindex and
            ' rowvalue, so the grid can be redrawn afterwards if rebuilding the rows moved the
            ' scroll position.
            If dgvUsers.FirstDisplayedScrollingRowIndex >= 0 Then
                rindex = dgvUsers.FirstDisplayedScrollingRowIndex
                rowvalue = CStr(CType(dgvUsers.Item(0, rindex), TextAndImageCell).Value)
            End If

            If RemoveOnlineUserFromGrid(ruser) = False Then Return
            AddUsersToGrid(ruser, True, True)

            If rindex > -1 AndAlso Not dgvUsers.FirstDisplayedScrollingRowIndex = rindex Then dgvUsers.Invalidate()
            If dgvFilterUsers.Visible = True Then
                ' The filtered list is rebuilt only when the user's name starts with the search
                ' text, ignoring case. For example, search "Jo" matches "John", since Left("john",
                ' 2) is "jo".
                If Microsoft.VisualBasic.Left(ruser.Name.ToLower, Len(frmMain.txtSearch.Text)).Equals(frmMain.txtSearch.Text.ToLower) Then
                    frmMain.FilterUsersByName()
                End If
            Else
                UpdateCellValue(ruser.Key)
                ' If no row can be reselected and chat tabs are open, the selection moves to
                ' CHAT_KEY.
                If SelectRowByValue() = False Then
                    If ICHAT_TABS.GetTabPagesCount > 0 Then ChangeUserSelection(CHAT_KEY, False)
                End If
            End If

        Catch ex As Exception
            LogData("RemoveUserOnline", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both tables are scanned, and a row whose text has fewer than four fields is skipped. If
    ''' reading fails, the error is logged and the function falls through to False.
    ''' </summary>
    Public Function CheckUserOfflineInTable(key As String, celltype As String) As Boolean
        Try
            ' True when the visible or the hidden table has a row of this key and kind
            ' (fields 3 and 1 of its one "cellgrid" column).
            For Each table In {userstable, Hideuserstable}
                For Each row As DataRow In table.Rows
                    Dim parts = Split(CStr(row("cellgrid")), TXTSEPARATOR)
                    If parts.Length > 3 AndAlso parts(1) = celltype AndAlso parts(3) = key Then Return True
                Next
            Next
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Takes a user's "OU" row out before the user is re-added as online. Returns False without
    ''' changes for a null user, for the recent tab when recent users are shown, when neither the
    ''' recent nor the all-users tab is selected, and when no "OU" row exists.
    ''' </summary>
    Public Function RemoveOfflineUserFromGrid(ruser As LUser) As Boolean
        Try
            If ruser Is Nothing Then Return False
            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then Return False
            If RECENT_TAB_SELECTED = False AndAlso ALL_USERS_TAB_SELECTED = False Then Return False

            If CheckUserOfflineInTable(ruser.Key, "OU") Then
                RemoveUserFromDataTable(ruser.Key, "OU")
                If CheckHideUser(ruser.UserId, ruser.Groupname) = False Then
                    ' The offline group count only drops while positive. At zero the group's "O"
                    ' row is removed.
                    If GroupCollection.GetGroup("Offline Users").UsersListCount > 0 Then
                        Dim group = GroupCollection.GetGroup("Offline Users")
                        group.UsersListCount = group.UsersListCount - 1
                        UpdateCellValue("Offline Users")
                    End If
                    If GroupCollection.GetGroup("Offline Users").UsersListCount <= 0 Then
                        RemoveUserFromDataTable("Offline Users", "O")
                    End If
                End If
            Else
                Return False
            End If

            ' The department counters are adjusted in their own Try, so a failure here is logged
            ' and the function still returns True after the row has gone.
            Try
                Dim group = GroupCollection.GetGroup(ruser.Groupname)
                ' OfflineUsersListCount is lowered only while positive, so it never drops below
                ' zero here.
                If group.OfflineUsersListCount > 0 Then
                    group.OfflineUsersListCount = group.OfflineUsersListCount - 1
                End If
                If Not OFFLINEUSER_SEPARATEGROUP AndAlso group.UsersListCount <= 0 AndAlso group.OfflineUsersListCount <= 0 Then
                    RemoveUserFromDataTable(ruser.Groupname, "G")
                End If
                If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                    ChangeStatusForFavoriteUser(ruser, UserStatus.None)
                End If
            Catch ex As Exception
                LogData("AddUserOnline2", ex)
            End Try
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Handles a user coming online. The first block returns before SuspendLayout, so its exits
    ''' need no ResumeLayout.
    ''' </summary>
    Public Sub AddUserOnline(ruser As LUser)
        Try
            AlertOnStatusChange(ruser)
            ' On the recent tab only the entry's photo is redrawn with the new status, and nothing
            ' else changes.
            If RECENT_TAB_SELECTED AndAlso Not dgvFilterUsers.Visible Then
                Dim udata = RecentCollection.GetRecent(ruser.Key)
                If udata IsNot Nothing Then
                    udata.cellImg = CropToCircle(GetUserPhoto(ruser.UserId, ruser.UserStatus, True, False, True, True, 5, False, "", ""), 21)
                End If
                UpdateCellValue(ruser.Key)
                Exit Sub
            End If

            If CheckHideUser(ruser.UserId, ruser.Groupname) AndAlso ruser.UserId <> Client.UserId Then Exit Sub
        Catch ex As Exception
            LogData(ex)
        End Try

        ' Layout is suspended while rows are removed and re-added. An Exit Sub inside this Try
        ' still passes through Finally, which resumes layout.
        dgvUsers.SuspendLayout()
        Try
            If ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED Then
                If dgvUsers.FirstDisplayedScrollingRowIndex >= 0 Then
                    rindex = dgvUsers.FirstDisplayedScrollingRowIndex
                    rowvalue = CStr(CType(dgvUsers.Item(0, rindex), TextAndImageCell).Value)
                End If

                ' The user is re-added only when an "OU" row was removed; otherwise the handler
                ' stops here.
                If RemoveOfflineUserFromGrid(ruser) = False Then Exit Sub
                AddUsersToGrid(ruser, True, True)

                If rindex > -1 AndAlso Not dgvUsers.FirstDisplayedScrollingRowIndex = rindex Then dgvUsers.Invalidate()
                If SelectRowByValue() = False Then
                    If ICHAT_TABS.GetTabPagesCount > 0 Then ChangeUserSelection(CHAT_KEY, False)
                End If
            Else
                ' In favourites mode the online count is recomputed in full.
                If SHOW_FAVOURITE_USERS AndAlso Not ALL_USERS_TAB_SELECTED Then ShowAllUsersCount()
            End If

            If dgvFilterUsers.Visible = True Then
                If Microsoft.VisualBasic.Left(ruser.Name.ToLower, Len(frmMain.txtSearch.Text)).Equals(frmMain.txtSearch.Text.ToLower) = True Then
                    frmMain.FilterUsersByName()
                End If
            Else
                UpdateCellValue(ruser.Key)
            End If

        Catch ex As Exception
            dgvUsers.ResumeLayout()
            LogData("AddUserOnline", ex)
        Finally
            dgvUsers.ResumeLayout()
        End Try
    End Sub
End Class
