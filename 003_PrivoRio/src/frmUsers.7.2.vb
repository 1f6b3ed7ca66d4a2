' Keeps the contact grid and its group counters in step when a user goes offline or comes online.
' AddUserOnline and RemoveUserOnline are the entry points. Each one records the first visible row,
' calls a removal routine that drops the user's old row and lowers the matching group counts, and
' re-adds the user through AddUsersToGrid only when that routine returns True. The branch taken
' depends on the shared Modcommon flags for the favourites, recent and all-users tabs, and on
' whether the filter grid is visible. Counts live on GroupCollection groups, and exceptions are
' logged instead of rethrown.
Imports System.Runtime.InteropServices
Imports OM.Common.Modcommon
Imports OM.Common.SafeNative
Imports OM.Presentation
Imports OM.Fennoren.Controls.EasyToast
Imports System.Security.Permissions
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Collections.Concurrent
Imports System.Drawing.Imaging
Imports OM.Fennoren.Controls
Imports OM.Fennoren.Controls.Buttons
Imports OM.Common.Resources
Imports RYM = OM.Fennoren
Imports OM.Fennoren.Controls.Cards
Imports System.Media
Imports OM.Fennoren.Avatars
Imports RCAC = OM.Fennoren.Controls.AutoComplete
Imports RCB = OM.Fennoren.Controls.Buttons.Base
Imports RCTP = OM.Fennoren.Controls.Tooltips.Presentation

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the key was not found in either table, after the online row is
    ''' removed and the group counts are lowered; the caller then re-adds the user. The favourites,
    ''' recent-tab and found-in-table paths return False.
    ''' </summary>
    Public Function RemoveOnlineUserFromGrid(ByVal ruser As LUser) As Boolean
        Try
            ' In the favourites view neither the recent tab nor the all-users tab is selected, so
            ' only the favourite entry's status changes and the function falls through to return
            ' False.
            If (Modcommon.SHOW_FAVOURITE_USERS = True) AndAlso (Modcommon.RECENT_TAB_SELECTED = False AndAlso
            Modcommon.ALL_USERS_TAB_SELECTED = False) Then
                ChangeStatusForFavoriteUser(ruser, OM.User.UserStatus.Deleted)
            ElseIf Modcommon.RECENT_TAB_SELECTED AndAlso Not dgvFilterUsers.Visible Then
                ' A mobile OnDuty user is treated as offline unless DISPLAY_MOBILE_STATUS_ONLINE
                ' is set; ShowAllUsersCount and the status-sorted branch below apply the same
                ' rule.
                If (ruser.UserStatus = OM.User.UserStatus.Offline) OrElse
                    (ruser.UserStatus = OM.User.UserStatus.OnDuty AndAlso Modcommon.DISPLAY_MOBILE_STATUS_ONLINE = False) Then
                    Dim recent = RecentCollection.GetRecent(ruser.Key)
                    If recent IsNot Nothing Then
                        recent.cellImg = OM.Common.Modcommon.CropToCircle(Modcommon.GetUserPhoto(CInt(ruser.UserId), ruser.UserStatus, True, False, True, False, 5, False, "", ""), 21)
                    End If
                End If
                UpdateCellValue(ruser.Key)
                ChangeAllUsersCount(False, ruser)
            Else
                ' If the key already sits in userstable or Hideuserstable, the row is removed and
                ' the status text updated, but False is returned so the caller does not add the
                ' user again.
                If CheckUserOfflineInTable(ruser.Key, "OU") Then 'OFFLINE_USERS_IN_HIDE_USERS_TABLE
                    RemoveUserFromDataTable(ruser.Key, "U") 'online users
                    ChangePersonalMessageAndStatus(ruser, OM.User.UserStatus.Deleted)
                    Return False
                Else
                    RemoveUserFromDataTable(ruser.Key, "U")
                    ' Under status sorting the counter to lower is "Online Users", except for a
                    ' mobile OnDuty user, who was never counted as online.
                    If (Modcommon.SORT_VIEW = OM.Sorting.Status) Then
                        If Not (ruser.UserStatus = OM.User.UserStatus.OnDuty AndAlso
                              Modcommon.DISPLAY_MOBILE_STATUS_ONLINE = False) Then
                            GroupCollection.GetGroup("Online Users").UsersListCount -= 1
                            UpdateCellValue("Online Users")
                        End If
                    Else
                        ' Under group sorting the user's own group shrinks. With offline users in
                        ' a separate group, the group row is deleted once its online count reaches
                        ' zero. Otherwise it also needs a zero offline count, so UsersListCount
                        ' 1→0 with OfflineUsersListCount 2 keeps the row.
                        If (GroupCollection.GetGroup(ruser.Groupname) IsNot Nothing) Then
                            GroupCollection.GetGroup(ruser.Groupname).UsersListCount -= 1
                            If GroupCollection.GetGroup(ruser.Groupname).UsersListCount <= 0 AndAlso
                                Modcommon.OFFLINEUSER_SEPARATEGROUP = True Then
                                RemoveUserFromDataTable(ruser.Groupname, "G")
                            ElseIf GroupCollection.GetGroup(ruser.Groupname).UsersListCount <= 0 AndAlso
                             GroupCollection.GetGroup(ruser.Groupname).OfflineUsersListCount <= 0 AndAlso
                              Modcommon.OFFLINEUSER_SEPARATEGROUP = False Then
                                RemoveUserFromDataTable(ruser.Groupname, "G")
                            End If
                        End If
                    End If
                End If
                ChangeAllUsersCount(False, ruser)
                Return True
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Rebuilds the "Online Users" UsersCount from scratch by counting every non-offline,
    ''' non-hidden user, leaving out mobile OnDuty users unless they are shown as online. The
    ''' counter is zeroed before the empty check, so an empty collection leaves it at zero.
    ''' </summary>
    Public Sub ShowAllUsersCount()
        Try
            Dim userList As List(Of OM.User.UserInfo) = UserCollection.GetUsers.ToList()
            If GroupCollection.GetGroup("Online Users") Is Nothing Then Exit Sub
            GroupCollection.GetGroup("Online Users").UsersCount = 0
            If userList Is Nothing OrElse userList.Count = 0 Then Exit Sub
            For Each ruser As User In userList
                If ruser.UserStatus <> OM.User.UserStatus.Offline AndAlso
                 CheckHideUser(ruser.UserId, ruser.Groupname) = False Then
                    If (ruser.UserStatus <> OM.User.UserStatus.OnDuty OrElse
                        Modcommon.DISPLAY_MOBILE_STATUS_ONLINE = True) Then
                        GroupCollection.GetGroup("Online Users").UsersCount += 1
                    End If
                End If
            Next
            Dim allUserCount As Integer = GroupCollection.GetGroup("Online Users").UsersCount
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Moves the "Online Users" total by one only when favourites or recent users are shown, and
    ''' only if that group exists. It then starts the recent-count refresh when recent users are
    ''' enabled but not yet loaded and their tab is not selected.
    ''' </summary>
    Private Sub ChangeAllUsersCount(ByVal Increase As Boolean, ByVal ruser As User)
        Try
            If (Modcommon.SHOW_FAVOURITE_USERS = True OrElse Modcommon.SHOW_RECENT_USERS = True) Then
                If Not (GroupCollection.CheckGroupExists("Online Users")) Then Exit Sub
                If (Increase = True) Then
                    GroupCollection.GetGroup("Online Users").UsersCount += 1
                Else
                    GroupCollection.GetGroup("Online Users").UsersCount -= 1
                End If
                If Not (Modcommon.RECENT_TAB_SELECTED = True) AndAlso (Modcommon.SHOW_RECENT_USERS = True) AndAlso Not (Modcommon.RECENT_USERS_LOADED = True) Then
                    ThreadShowRecentUsersCount()
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handles a user going offline. Hidden users are skipped unless they are the signed-in client.
    ''' </summary>
    Public Sub RemoveUserOnline(ByVal ruser As LUser)
        Try
            If CheckHideUser(ruser.UserId, ruser.Groupname) AndAlso (Not ruser.UserId = ExClient.Client.UserId) Then Exit Sub
            AlertOnStatusChange(ruser)
            ' Saves the first visible row index and its text so the scroll position can be checked
            ' after the rebuild; rindex and rowvalue are form fields shared with AddUserOnline.
            If dgvUsers.FirstDisplayedScrollingRowIndex >= 0 Then
                rindex = dgvUsers.FirstDisplayedScrollingRowIndex
                rowvalue = CStr(DirectCast(dgvUsers.Item(0, rindex), TextAndImageCell).Value)
            End If

            ' The user is re-added, now in offline form, only when the removal routine reports
            ' that the online row was taken out.
            If Not (RemoveOnlineUserFromGrid(ruser) = True) Then Exit Sub
            AddUsersToGrid(ruser, True, True)
            If rindex > -1 Then
                If (dgvUsers.FirstDisplayedScrollingRowIndex <> rindex) Then
                    dgvUsers.Invalidate() 'Causes flickering
                End If
            End If
            ' While search results are shown, the name filter is re-run only if the user's name
            ' starts with the search text, compared after lowercasing both sides; for example,
            ' "Anna" matches the search "an".
            If dgvFilterUsers.Visible Then
                ' If IDictionary is sent as key to StrComp function then vs editor posts an error.
                If Strings.Left(ruser.Name.ToLower, Len(frmMain.txtSearch.Text)).Equals(frmMain.txtSearch.Text.ToLower) Then
                    frmMain.FilterUsersByName()
                End If
            Else
                UpdateCellValue(ruser.Key)
                ' Update chat status if user is offline
                If Not SelectRowByValue() Then
                    If (ICHAT_TABS.GetTabPagesCount() > 0) Then
                        ChangeUserSelection(CHAT_KEY, False)
                    End If
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("RemoveUserOnline", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True if the key appears in userstable or Hideuserstable. It tries the key as given,
    ''' then with every "a" replaced by a space, so "12a3" is also looked up as "12 3". On an
    ''' exception it logs and returns the default False.
    ''' </summary>
    Public Function CheckUserOfflineInTable(ByVal key As String, ByVal celltype As String) As Boolean
        Try
            Dim query = From users In userstable Where users.Item("key") = key 'check in main userstable (hideuserstable + userstable)
            If query.Count > 0 Then
                Return True
            End If

            If (From users In Hideuserstable Where users.Item("key") = key).Count > 0 Then 'check just in hideuserstable
                Return True
            End If
            key = key.Replace("a", " ")

            'check various forms of key representation
            Dim query1 = From users In userstable Where users.Item("key") = key
            If query1.Count > 0 Then
                Return True
            End If

            If (From users In Hideuserstable Where users.Item("key") = key).Count > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns False for Nothing, for the recent tab while recent users are shown, for the
    ''' favourites view, and for keys not found in either table. Otherwise it removes the "OU" row,
    ''' adjusts the counts and returns True so AddUserOnline re-adds the user.
    ''' </summary>
    Public Function RemoveOfflineUserFromGrid(ByVal ruser As LUser) As Boolean
        Try
            If ruser Is Nothing Then Return False
            If (Modcommon.RECENT_TAB_SELECTED = True) AndAlso (Modcommon.SHOW_RECENT_USERS = True) Then Return False
            If (Modcommon.RECENT_TAB_SELECTED = False AndAlso Modcommon.ALL_USERS_TAB_SELECTED = False) Then Return False
            If CheckUserOfflineInTable(ruser.Key, "OU") Then 'OFFLINE_USERS_IN_HIDE_USERS_TABLE
                RemoveUserFromDataTable(ruser.Key, "OU")
                If (CheckHideUser(ruser.UserId, ruser.Groupname) = False) Then
                    ' For non-hidden users the "Offline Users" counter is lowered only while it is
                    ' above zero, and its header row is removed once the counter reaches zero.
                    If GroupCollection.GetGroup("Offline Users").UsersListCount > 0 Then
                        GroupCollection.GetGroup("Offline Users").UsersListCount -= 1
                        UpdateCellValue("Offline Users")
                    End If
                    If GroupCollection.GetGroup("Offline Users").UsersListCount <= 0 Then
                        RemoveUserFromDataTable("Offline Users", "O")
                    End If
                End If
            Else
                Return False
            End If
            ' Errors in this group bookkeeping are logged here and do not change the True result,
            ' because the user's row is already gone.
            Try
                If (GroupCollection.GetGroup(ruser.Groupname).OfflineUsersListCount > 0) Then
                    GroupCollection.GetGroup(ruser.Groupname).OfflineUsersListCount -= 1
                End If
                ' When offline users stay inside their own groups, the group row is removed only
                ' once both its online and offline counts are zero.
                If Modcommon.OFFLINEUSER_SEPARATEGROUP = False AndAlso GroupCollection.GetGroup(ruser.Groupname).UsersListCount <= 0 AndAlso
                GroupCollection.GetGroup(ruser.Groupname).OfflineUsersListCount <= 0 Then
                    RemoveUserFromDataTable(ruser.Groupname, "G")
                End If
                If (Modcommon.SHOW_FAVOURITE_USERS = True) AndAlso (Modcommon.RECENT_TAB_SELECTED = False AndAlso
                Modcommon.ALL_USERS_TAB_SELECTED = False) Then
                    ChangeStatusForFavoriteUser(ruser, OM.User.UserStatus.Deleted)
                End If
            Catch ex As Exception
                OM.Common.Func.LogData("AddUserOnline2", ex)
            End Try
            Return True
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Handles a user coming online. On the recent tab with no filter, only the recent avatar and
    ''' cell are refreshed before returning.
    ''' </summary>
    Public Sub AddUserOnline(ByVal ruser As LUser)
        '=========================================================================
        ' WARNING
        ' *******
        ' Do not use Me.Invoke, or delegate to UI thread in this function. 
        ' Use threadpoolcall to reload results.
        ' This function can be called from login or groupoperations queue and 
        ' these threads cannot wait.
        '=========================================================================
        Try
            AlertOnStatusChange(ruser)
            If (Modcommon.RECENT_TAB_SELECTED = True AndAlso Not dgvFilterUsers.Visible) Then
                Dim recent = RecentCollection.GetRecent(ruser.Key)
                If recent IsNot Nothing Then recent.cellImg = OM.Common.Modcommon.CropToCircle(Modcommon.GetUserPhoto(CInt(ruser.UserId), ruser.UserStatus, True, False, True, True, 5, False, "", ""), 21)
                UpdateCellValue(ruser.Key)
                Exit Sub
            End If
            ' Hidden users other than the signed-in client stop here. An exception in this block
            ' is logged and processing still continues to the grid update.
            If CheckHideUser(ruser.UserId, ruser.Groupname) AndAlso (Not ruser.UserId = ExClient.Client.UserId) Then Exit Sub
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        ' Layout is suspended for the whole rebuild; the Finally block resumes it on every exit,
        ' including the early Exit Sub when removal returns False.
        dgvUsers.SuspendLayout()
        Try
            ' On the all-users tab this follows the same save-scroll, remove-then-add sequence as
            ' RemoveUserOnline, but it removes the offline row.
            If (Modcommon.ALL_USERS_TAB_SELECTED = True) AndAlso (Modcommon.RECENT_TAB_SELECTED = False) Then
                If dgvUsers.FirstDisplayedScrollingRowIndex >= 0 Then
                    rindex = dgvUsers.FirstDisplayedScrollingRowIndex
                    rowvalue = CStr(DirectCast(dgvUsers.Item(0, rindex), TextAndImageCell).Value)
                End If
                If Not (RemoveOfflineUserFromGrid(ruser) = True) Then Exit Sub
                AddUsersToGrid(ruser, True, True)
                If rindex > -1 Then
                    If (dgvUsers.FirstDisplayedScrollingRowIndex <> rindex) Then
                        dgvUsers.Invalidate() 'Causes flickering
                    End If
                End If
                ' Update chat status if user is online
                If Not SelectRowByValue() Then
                    If (ICHAT_TABS.GetTabPagesCount() > 0) Then
                        ChangeUserSelection(CHAT_KEY, False)
                    End If
                End If
            ElseIf (Modcommon.SHOW_FAVOURITE_USERS = True AndAlso Modcommon.ALL_USERS_TAB_SELECTED = False) Then
                ShowAllUsersCount()
            End If
            ' Outside filter mode the user's cell is redrawn directly, and with a filter active
            ' the list is re-filtered only on a prefix match.
            If dgvFilterUsers.Visible Then
                ' If IDictionary is sent as key to StrComp function then vs editor posts an error.
                If Strings.Left(ruser.Name.ToLower, Len(frmMain.txtSearch.Text)).Equals(frmMain.txtSearch.Text.ToLower) Then
                    frmMain.FilterUsersByName()
                End If
            Else
                UpdateCellValue(ruser.Key)
            End If
        Catch ex As Exception
            dgvUsers.ResumeLayout()
            OM.Common.Func.LogData("AddUserOnline", ex)
        Finally
            dgvUsers.ResumeLayout()
        End Try
    End Sub
End Class
