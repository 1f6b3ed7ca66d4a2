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
            dgvUsers.Visible = True
            SetNoUserText()
        Catch ex As Exception
            LogData("HideFilterUsers", ex)
        End Try
    End Sub

    ''' <summary>"No users" shows only when the visible list is empty.</summary>
    Private Sub SetNoUserText()
        Try
            Dim dgv = GetDataGridVisible()
            lblNouser.Visible = dgv.RowCount = 0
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
            dgvUsers.RowCount = 0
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
            SHOW_FAVOURITE_USERS = False
            RECENT_TAB_SELECTED = False
            ReloadTab()
        Catch ex As Exception
            LogData("ShowAllUsers", ex)
        End Try
    End Sub

    Public Sub ShowAllUserTab()
        ShowAllUsers()
    End Sub

    Public Sub ShowFavouriteUsers(Optional reload As Boolean = True)
        Try
            ALL_USERS_TAB_SELECTED = False
            SHOW_FAVOURITE_USERS = True
            RECENT_TAB_SELECTED = False
            If reload Then ReloadTab()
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

    ''' <summary>Rebuilds the grid for the selected tab from the users already received.</summary>
    Private Sub ReloadTab()
        userstable.Rows.Clear()
        Hideuserstable.Rows.Clear()
        InitializeUserGrid(True)
        If ExClient.Client IsNot Nothing AndAlso ExClient.Client.Authenticated Then
            LoadCurrentUser()
            For Each u In UserCollection.GetUsers()
                Dim lu = TryCast(u, LUser)
                If lu IsNot Nothing AndAlso lu.UserId <> ExClient.Client.UserId Then AddUsersToGrid(lu, False)
            Next
        End If
        SortGrid()
        dgvUsers.RowCount = userstable.Rows.Count
        dgvUsers.Invalidate()
        lblAllUser.Invalidate() : lblFavouriteUser.Invalidate() : lblRecent.Invalidate()
        SetNoUserText()
        RaiseTabChangedEvent()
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
    Private Sub ThreadSetUserPhoto(userId As Long, img As Image)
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

    ''' <summary>Shows or hides the photos in the list (menu View ▸ Show Profile Picture).</summary>
    Public Sub ShowProfilePicture()
        Try
            HIDE_PHOTO = Not HIDE_PHOTO
            mnuShowProfilePicture.Checked = Not HIDE_PHOTO
            Dim opts = UserSettings.GetDisplayOptions()
            opts.HidePhoto = HIDE_PHOTO
            UserSettings.SetDisplayOptions(opts)
            dgvUsers.Invalidate()
        Catch ex As Exception
            LogData("ShowProfilePicture", ex)
        End Try
    End Sub

    Private Sub mnuShowProfilePicture_Click(sender As Object, e As EventArgs) Handles mnuShowProfilePicture.Click
        ShowProfilePicture()
    End Sub

#End Region

End Class
