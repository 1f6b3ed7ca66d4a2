' Keeps the contact list grid in step with two DataTables: userstable, whose rows are shown in
' dgvUsers, and Hideuserstable, which holds rows kept out of view. Each row is one delimited
' "cellgrid" string; field 1 is a user key or a group name and field 2 is a cell type such as "U",
' "OU", "G" or "O". Callers add users and groups through the Add methods, which all end in
' AddUserToDataTable, and remove them through the Remove methods. Both paths then match
' dgvUsers.RowCount to userstable's row count. The Sort methods rebuild userstable in comparer
' order.
Imports System.Collections.Generic
Imports System.Data
Imports System.Drawing
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports NHunspell
Imports OM
Imports OM.Common
Imports OM.User
Imports PrivoRio.Controls
Imports System.Web.Script.Serialization

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "User Functions"

    ' Fields
    ' Fields


    Public Sub AddUsersToFavoriteGrid(ByVal guser As LUser, ByVal customgroupid As String, ByVal customgroupname As String)
        ' Adds a user to the favourites view. Online users keep their own group, and other users
        ' are filed under "Offline Users" with cell type "OU". The row is flagged as a
        ' default-group row.
        Try
            If guser Is Nothing Then Return

            ' A user hidden by Actions.CheckHideUser is skipped, except for the signed-in user,
            ' who always stays in the list.
            If Actions.CheckHideUser(guser.UserId, guser.Groupname) AndAlso guser.UserId <> ExClient.Client().UserId Then
                'don't allow blocked user in the list
                Return
            End If
            ' While the recent tab shows recent users, only recent-tab rows are allowed in the
            ' table, so nothing is added here.
            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then Return

            ' The grid's columns are created on first use, so a call that comes before any grid
            ' setup still has columns to show.
            If dgvUsers.ColumnCount = 0 Then
                InitializeUserGrid(True)
            End If

            Dim photoUrlPath As String = ""
            GetUserPhoto(guser.UserId, guser.UserStatus, True, False, True, True, 5, False, "", photoUrlPath)

            Dim personalMsgExists = String.Empty

            If String.IsNullOrEmpty(guser.PersonalMessage) Then
                personalMsgExists = String.Empty
            Else
                personalMsgExists = guser.PersonalMessage
            End If

            ' Invisible users count as offline. A mobile-device user counts as online only when
            ' DISPLAY_MOBILE_STATUS_ONLINE is set.
            If guser.UserStatus <> UserStatus.Invisible AndAlso (guser.UserStatus <> UserStatus.MobileDevice OrElse DISPLAY_MOBILE_STATUS_ONLINE) Then
                AddUserToDataTable(guser.Name, "U", guser.UserStatus, guser.Key, guser.Groupname, customgroupid, customgroupname, True)
            Else
                AddUserToDataTable(guser.Name, "OU", guser.UserStatus, guser.Key, "Offline Users", customgroupid, customgroupname, True)
            End If
        Catch ex As System.Exception
            LogData("AddUsersToFavoriteGrid", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same filtering as AddUsersToFavoriteGrid, but offline users keep their own group name
    ''' instead of "Offline Users". The caller's sortorder goes into the row, and the row is not
    ''' flagged as a default group.
    ''' </summary>
    Public Sub AddCustomGroupUsersToGrid(ByVal guser As LUser, ByVal customgroupid As String, ByVal customgroupname As String,
                                         ByVal expand As Boolean, ByVal sortorder As Integer)
        Try

            If guser Is Nothing Then Return

            If Actions.CheckHideUser(guser.UserId, guser.Groupname) AndAlso guser.UserId <> ExClient.Client().UserId Then
                'don't allow blocked user in the list
                Return
            End If

            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then Return


            Dim photoUrlPath As String = ""
            GetUserPhoto(guser.UserId, guser.UserStatus, True, False, True, True, 5, False, "", photoUrlPath)

            Dim personalMsgExists = String.Empty

            If String.IsNullOrEmpty(guser.PersonalMessage) Then
                personalMsgExists = String.Empty
            Else
                personalMsgExists = guser.PersonalMessage
            End If

            ' The status test matches AddUsersToFavoriteGrid. The only difference between the two
            ' calls is the cell type, "U" or "OU".
            If guser.UserStatus <> UserStatus.Invisible AndAlso (guser.UserStatus <> UserStatus.MobileDevice OrElse DISPLAY_MOBILE_STATUS_ONLINE) Then
                AddUserToDataTable(guser.Name, "U", guser.UserStatus, guser.Key, guser.Groupname, customgroupid, customgroupname, False,
                                   False, False, sortorder)
            Else
                AddUserToDataTable(guser.Name, "OU", guser.UserStatus, guser.Key, guser.Groupname, customgroupid, customgroupname,
                                   False, False, False, sortorder)
            End If
        Catch ex As System.Exception
            LogData("AddCustomGroupUsersToGrid", ex)
        End Try
    End Sub
    Public Sub AddGroupToFavoriteGrid(ByVal groupp As OM.User.GroupInfo, ByVal customgroupid As String, ByVal customgroupname As String, ByVal expand As Boolean, ByVal sortorder As Integer)
        Try
            ' The status argument is left out, so it takes its default of -1. The empty user key
            ' is replaced inside AddUserToDataTable, because "G" rows are keyed by their name.
            AddUserToDataTable(groupp.Groupname, "G", , "", groupp.Groupname, customgroupid, customgroupname, False, False, False, sortorder)
        Catch ex As System.Exception
            LogData("AddCustomGroupUsersToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the first hidden row whose key field (index 1) and type field (index 2) both match.
    ''' A user can have rows of different types, so the type must match too.
    ''' </summary>
    Public Sub RemoveUserFromHideDataTable(ByVal userkey As String, ByVal celltype As String)
        Try
            Dim dttable = Hideuserstable.AsEnumerable().Where(Function(f) f.Field(Of String)("cellgrid").Split(delimiterChar)(1) = userkey AndAlso
                                                                          f.Field(Of String)("cellgrid").Split(delimiterChar)(2) = celltype)

            If dttable.Count > 0 Then
                Hideuserstable.Rows.Remove(dttable.FirstOrDefault())
                Hideuserstable.AcceptChanges()
                ' The grid is compared with userstable, not with Hideuserstable, because only
                ' userstable rows are counted into dgvUsers.
                If dgvUsers.RowCount <> userstable.Rows.Count Then
                    ChangeGridRowCount()
                End If
            End If

        Catch ex As System.Exception
            LogData("RemoveOfflineUserFromHideDataTable", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the first visible row that matches both the key and the type. If no visible row
    ''' matches, the row is looked for among the hidden rows instead, so callers need not know where
    ''' it is.
    ''' </summary>
    Public Sub RemoveUserFromDataTable(ByVal userkey As String, ByVal celltype As String)
        Try
            ' Layout is suspended while the table changes and the row count is reset, and it
            ' resumes once both steps are done.
            dgvUsers.SuspendLayout()

            Dim dttable = userstable.AsEnumerable().Where(Function(f) f.Field(Of String)("cellgrid").Split(delimiterChar)(1) = userkey AndAlso
                                                                          f.Field(Of String)("cellgrid").Split(delimiterChar)(2) = celltype)

            If dttable.Count > 0 Then
                userstable.Rows.Remove(dttable.FirstOrDefault())
                userstable.AcceptChanges()
                If dgvUsers.RowCount <> userstable.Rows.Count Then
                    ChangeGridRowCount()
                End If
            Else
                RemoveUserFromHideDataTable(userkey, celltype)
            End If

            dgvUsers.ResumeLayout()

        Catch ex As System.Exception
            LogData("RemoveOfflineUserFromDataTable", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Matches on the key field alone, so the first row for this user is removed whatever its cell
    ''' type. The user is also dropped from RecentCollection.
    ''' </summary>
    Public Sub RemoveRecentUserFromDataTable(ByVal userkey As String)
        Try
            Dim dttable = userstable.AsEnumerable().Where(Function(f) (f.Field(Of String)("cellgrid").Split(delimiterChar)(1) = userkey))
            If dttable.Count > 0 Then
                userstable.Rows.Remove(dttable.FirstOrDefault())
                userstable.AcceptChanges()
                ChangeGridRowCount()
            End If

            If RecentCollection.GetRecent(userkey) IsNot Nothing Then
                RecentCollection.Remove(userkey)
            End If
            ' The row count is resynced even when no table row was removed, so the grid always
            ' ends up in step after this call.
            ChangeGridRowCount()
        Catch ex As System.Exception
            LogData("RemoveRecentUserFromDataTable", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Compares the whole cellgrid string, not one field of it. The caller must therefore pass the
    ''' full joined row value, not just a group name.
    ''' </summary>
    Public Sub RemoveGroupFromDataTable(ByVal userkey As String)
        Try
            Dim dttable = userstable.AsEnumerable().Where(Function(f) (f.Field(Of String)("cellgrid") = userkey))
            If dttable.Count > 0 Then
                userstable.Rows.Remove(dttable.FirstOrDefault())
                userstable.AcceptChanges()
                ChangeGridRowCount()
            End If
        Catch ex As System.Exception
            LogData("RemoveRecentUserFromDataTable", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Central insert for every row type, and the only place that chooses between the visible and
    ''' hidden tables. An optional status left out is -1, which is stored as its integer text for
    ''' group-like rows and through ToFullString for user rows.
    ''' </summary>
    Public Sub AddUserToDataTable(ByVal name As String, ByVal celltype As String,
                                  Optional ByVal userstatus1 As UserStatus = CType(-1, UserStatus), Optional ByVal userkey As String = "",
                                  Optional ByVal groupname As String = "", Optional ByVal customgroupid As String = "",
                                  Optional ByVal customgroupname As String = "", Optional ByVal isdefaultgroup As Boolean = False,
                                  Optional ByVal isfromrecenttab As Boolean = False, Optional ByVal insert As Boolean = False,
                                  Optional ByVal sortorder As Integer = 0)
        Try
            ' The counter goes up on every call, including calls that return early or add nothing.
            userscounttotal += 1

            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS AndAlso Not isfromrecenttab Then Return

            ' The key on cellgrid is set on first use, and again after a Sort method has replaced
            ' userstable. Rows.Contains below looks rows up by this key. Adding an already-present
            ' value to a keyed table would throw, which is why every user insert checks Contains
            ' first.
            If userstable.PrimaryKey.Length = 0 Then
                userstable.PrimaryKey = New DataColumn() {userstable.Columns("cellgrid")}
                Hideuserstable.PrimaryKey = New DataColumn() {Hideuserstable.Columns("cellgrid")}
            End If


            Dim newUserKey = userkey


            ' Group-like rows ("G", "O", "C", "CG", "AI") are identified by their display name.
            ' For example, AddUserToDataTable("Offline Users", "O") looks for key "Offline Users"
            ' with type "O".
            If celltype.Equals("G") OrElse celltype.Equals("O") OrElse celltype.Equals("C") OrElse celltype.Equals("CG") OrElse celltype.Equals("AI") Then
                newUserKey = name
            End If

            Dim dttable = userstable.AsEnumerable().
                          Where(Function(f) f.Field(Of String)("cellgrid").Split(delimiterChar)(1) = newUserKey AndAlso
                                f.Field(Of String)("cellgrid").Split(delimiterChar)(2) = celltype)

            ' No row yet has this key and type, so a new row is routed to the visible or the
            ' hidden table.
            If dttable.Count = 0 Then
                If celltype.Equals("G") OrElse celltype.Equals("O") OrElse celltype.Equals("C") OrElse celltype.Equals("CG") OrElse celltype.Equals("AI") Then
                    ' Group-like rows always go to the visible table, without a Contains check.
                    ' The key-and-type match above is the only guard against duplicates.
                    userstable.Rows.Add(JoinValuesOfDataTable(name, celltype, CStr(CInt(userstatus1)), newUserKey, groupname, customgroupid,
                                                              customgroupname, isdefaultgroup, isfromrecenttab, sortorder))
                Else
                    Dim newRowToAdd = JoinValuesOfDataTable(name, celltype, ToFullString(userstatus1), userkey, groupname, customgroupid,
                                                            customgroupname, isdefaultgroup, isfromrecenttab, sortorder)
                    ' In recent mode, insert=True places the row at index 0, so the most recent
                    ' user appears at the top before any sort. Otherwise the row is appended.
                    If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then
                        If Not userstable.Rows.Contains(newRowToAdd) Then

                            If insert Then
                                Dim newrow = userstable.NewRow()
                                newrow("cellgrid") = newRowToAdd
                                userstable.Rows.InsertAt(newrow, 0)
                            Else
                                userstable.Rows.Add(newRowToAdd)
                            End If
                        End If
                    ElseIf SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                        If HideGroupHelper.CheckGroupExists(customgroupname) OrElse HideGroupHelper.CheckGroupExists(" " & customgroupname) Then
                            If Not Hideuserstable.Rows.Contains(newRowToAdd) Then
                                Hideuserstable.Rows.Add(newRowToAdd)
                            End If
                        Else
                            If Not userstable.Rows.Contains(newRowToAdd) Then
                                userstable.Rows.Add(newRowToAdd)
                            End If
                        End If
                    Else
                        ' All-users view: the row is hidden when its own group is hidden, or when
                        ' it belongs to "Offline Users" while _hideofflineusers is set.
                        If Not HideGroupHelper.CheckGroupExists(groupname) Then
                            If groupname.Equals("Offline Users") AndAlso _hideofflineusers Then
                                If Not Hideuserstable.Rows.Contains(newRowToAdd) Then
                                    Hideuserstable.Rows.Add(newRowToAdd)
                                End If
                            Else
                                If Not userstable.Rows.Contains(newRowToAdd) Then
                                    userstable.Rows.Add(newRowToAdd)
                                End If
                            End If
                        Else
                            If Not Hideuserstable.Rows.Contains(newRowToAdd) Then
                                Hideuserstable.Rows.Add(newRowToAdd)
                            End If
                        End If
                    End If
                End If
            Else
                ' A row with this key and type already exists. Only the favourites view adds
                ' another one, so the same user can be listed under more than one custom group. A
                ' joined value that is already present is skipped by the Contains check. In every
                ' other view the existing row is kept and nothing is added.
                If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                    Dim newRowToAdd = JoinValuesOfDataTable(name, celltype, ToFullString(userstatus1), userkey, groupname, customgroupid,
                                                         customgroupname, isdefaultgroup, isfromrecenttab, sortorder)
                    If HideGroupHelper.CheckGroupExists(customgroupname) OrElse HideGroupHelper.CheckGroupExists(" " & customgroupname) Then
                        If Not Hideuserstable.Rows.Contains(newRowToAdd) Then
                            Hideuserstable.Rows.Add(newRowToAdd)
                        End If
                    Else
                        If Not userstable.Rows.Contains(newRowToAdd) Then
                            userstable.Rows.Add(newRowToAdd)
                        End If
                    End If
                End If
            End If

            ' During bulk loading, changes are neither committed nor pushed to the grid, and each
            ' row insert costs no grid refresh. The loader must resync the grid itself when it
            ' finishes.
            If Not _isBulkLoading Then
                userstable.AcceptChanges()
                Hideuserstable.AcceptChanges()
                ' The count is resynced when changegrid is set, or when the counts differ after
                ' users have loaded. Otherwise changegrid is armed and the grid is only repainted.
                ' For example, a first add before loading completes sets changegrid to True, and
                ' the next add then resyncs.
                If changegrid OrElse (dgvUsers.Rows.Count <> userstable.Rows.Count AndAlso ExClient.Client().IsUsersLoaded) Then
                    ChangeGridRowCount()
                Else
                    changegrid = True
                    If dgvUsers.Visible Then
                        dgvUsers.Invalidate()
                    End If
                End If
            End If
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' DoubleBuffered is a non-public DataGridView property, so it is set by reflection to cut
    ''' flicker while the grid redraws. If the lookup fails, the exception is logged and the setting
    ''' is left unchanged.
    ''' </summary>
    Public Sub DoubleBufferedDatagrid(ByVal dgv As DataGridView, ByVal setting As Boolean)
        Try
            Dim dgvType As Type = dgv.[GetType]()
            Dim pi As Reflection.PropertyInfo = dgvType.GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)

            pi.SetValue(dgv, setting, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every row-count resync goes through GridRowTimerElapsed. Any error it raises is logged, not
    ''' passed on to the Add and Remove methods.
    ''' </summary>
    Public Sub ChangeGridRowCount()
        Try
            GridRowTimerElapsed()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ModifyGridRowCount()
        Try
            If dgvUsers.FirstDisplayedScrollingRowIndex > 0 Then
                Dim intscrollid = dgvUsers.FirstDisplayedScrollingRowIndex
            End If
            ' Counts are matched once users have loaded. Before that, they are matched only after
            ' presence has arrived or while lblServer is tagged "D".
            If ExClient.Client().IsUsersLoaded AndAlso dgvUsers.RowCount <> userstable.Rows.Count Then
                SetGridRowCount()
            ElseIf dgvUsers.RowCount <> userstable.Rows.Count AndAlso
                (ExClient.Client().ReceivedPresense OrElse frmMain.lblServer.Tag.Equals("D")) Then
                SetGridRowCount()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub SetGridRowCount()
        Try
            ' Only the row count is copied from userstable. No cell values are set here.
            dgvUsers.RowCount = userstable.Rows.Count
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one roster user to the all-users view, creating its group header row first when needed
    ''' and updating the group counters. needSortGrid=False skips the final sort and also turns on
    ''' hiding of offline users when their header is created. IsfavoriteuserLoad controls whether
    ''' the signed-in user is loaded and whether the all-users count changes.
    ''' </summary>
    Public Sub AddUsersToGrid(ByVal guser As LUser, Optional ByVal needSortGrid As Boolean = True, Optional ByVal IsfavoriteuserLoad As Boolean = True)
        Try
            If guser Is Nothing Then Return
            If ALL_USERS_TAB_SELECTED AndAlso guser.IsHidden Then Return

            If Actions.CheckHideUser(guser.UserId, guser.Groupname) AndAlso guser.UserId <> ExClient.Client().UserId Then
                'don't allow blocked user in the list
                Return
            End If

            ' Users are not added while only favourites are shown, because that view is filled by
            ' AddUsersToFavoriteGrid and AddCustomGroupUsersToGrid.
            If Not ALL_USERS_TAB_SELECTED AndAlso SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED Then Return

            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then Return
            Dim userindex As Integer
            If dgvUsers.ColumnCount = 0 Then
                InitializeUserGrid(True)
                ' On first grid setup in the all-users view, the signed-in user is added first and
                ' counted as the one member of "Online Users".
                If ExClient.Client().Authenticated AndAlso IsfavoriteuserLoad AndAlso (ALL_USERS_TAB_SELECTED OrElse Not SHOW_FAVOURITE_USERS) Then
                    LoadCurrentUser()
                    GroupCollection.GetGroup("Online Users").UsersCount = 1
                End If
                userindex = dgvUsers.RowCount
            End If
            Dim status = guser.Status


            Dim isOnline As Boolean = CBool(UserHelper.IsOnlineUser(guser.UserStatus))
            ' Offline users also take this path in the Groups view when offline users are not kept
            ' in a separate group. They then stay under their own group with cell type "OU".
            If isOnline OrElse (Not OFFLINEUSER_SEPARATEGROUP AndAlso SORT_VIEW = SortType.Groups) Then
                Dim userindex1 As Short
                Select Case SORT_VIEW
                    ' In the Actions view, every online user is placed under one "Online Users"
                    ' header. The header is created, and its list count reset, only when it is
                    ' missing.
                    Case SortType.Actions
                        If Not RECENT_TAB_SELECTED Then
                            If ALL_USERS_TAB_SELECTED OrElse Not SHOW_FAVOURITE_USERS Then
                                If Not IsGroupExists("Online Users", userindex1) Then
                                    AddUserToDataTable("Online Users", "G")
                                    GroupCollection.GetGroup("Online Users").UsersListCount = 0
                                End If
                            Else

                            End If
                        End If
                    Case SortType.Groups
                        ' In the Groups view, each user's own group header is created when
                        ' missing, and both its online and offline list counts start at zero.
                        If Not RECENT_TAB_SELECTED AndAlso (ALL_USERS_TAB_SELECTED OrElse Not SHOW_FAVOURITE_USERS) AndAlso
                            Not IsGroupExists(guser.Groupname, userindex1) Then
                            AddUserToDataTable(guser.Groupname, "G")
                            GroupCollection.GetGroup(guser.Groupname).UsersListCount = 0
                            GroupCollection.GetGroup(guser.Groupname).OfflineUsersListCount = 0
                            userindex += 1
                        End If
                End Select
                Dim personalMsgExists As String = String.Empty
                If String.IsNullOrEmpty(guser.PersonalMessage) Then
                    personalMsgExists = String.Empty
                Else
                    personalMsgExists = guser.PersonalMessage
                End If
                Dim groupname As String
                If SORT_VIEW = SortType.Actions Then
                    groupname = "Online Users"
                Else
                    groupname = guser.Groupname
                End If
                ' The user row is filed under the same group name whose header was just checked,
                ' so each user sits under a matching header.
                AddUserToDataTable(guser.Name, IIf(isOnline, "U", "OU"), guser.UserStatus, guser.Key, groupname)
                Dim intscrollid = dgvUsers.SelectedRows.Count

                If IsfavoriteuserLoad AndAlso UserHelper.IsOnlineUser(guser.UserStatus) Then
                    ChangeAllUsersCount(True, guser)
                End If

                If userindex1 >= 0 Then
                    If SORT_VIEW = SortType.Actions Then
                        groupname = "Online Users"
                        userindex = userindex1 + GroupCollection.GetGroup("Online Users").UsersListCount + 1
                    Else
                        groupname = guser.Groupname
                        If Not OFFLINEUSER_SEPARATEGROUP Then
                            userindex = userindex1 + GroupCollection.GetGroup(guser.Groupname).UsersListCount + GroupCollection.GetGroup(guser.Groupname).OfflineUsersListCount + 1
                        Else
                            userindex = userindex1 + GroupCollection.GetGroup(guser.Groupname).UsersListCount + 1
                        End If

                    End If
                End If
                IncreaseGroupCount(groupname, UserHelper.IsOnlineUser(guser.UserStatus))
                ' This count is taken after the row was added. When no full row is selected, any
                ' cell selection left over is cleared as well.
                If intscrollid = 0 Then
                    dgvUsers.ClearSelection()
                End If
            Else
                Dim userindex1 As Short
                If Not RECENT_TAB_SELECTED Then
                    If ALL_USERS_TAB_SELECTED OrElse Not SHOW_FAVOURITE_USERS Then
                        ' Offline users share one "O" header. If it is created during a load that
                        ' skips sorting, _hideofflineusers is turned on, so the offline users
                        ' added next go to Hideuserstable.
                        If Not IsGroupExists("Offline Users", userindex1) Then
                            AddUserToDataTable("Offline Users", "O")
                            GroupCollection.GetGroup("Offline Users").UsersListCount = 0
                            If Not needSortGrid Then _hideofflineusers = True
                            userindex += 1
                        End If
                    Else

                    End If
                End If

                ' The offline group counter is increased with True as its second argument, the
                ' same value the online branch passes for an online user.
                IncreaseGroupCount("Offline Users", True)

                AddUserToDataTable(guser.Name, "OU", guser.UserStatus, guser.Key, "Offline Users")
            End If

            Dim userindex2 = dgvUsers.SelectedRows.Count

            ' Sorting rebuilds the whole table, so it is left out during bulk loading and whenever
            ' the caller asks for no sort.
            If needSortGrid AndAlso Not _isBulkLoading Then
                SortGrid()
            End If
        Catch ex As System.Exception
            LogData("AddUsersToGrid", ex)
        End Try
    End Sub





    Public Sub SortRecentGrid()
        Try
            ' Sorting is skipped until presence has been received, the roster is being refreshed,
            ' or lblServer is tagged "D".
            If Not ExClient.Client().ReceivedPresense AndAlso
                    Not ExClient.Client().IsRefreshRoster AndAlso
                    Not frmMain.lblServer.Tag.Equals("D") Then Return
            Dim dv As DataView = userstable.DefaultView
            Dim comp As New CDataGridViewRecentComparer(userstable)
            ' Rows are ordered by their cellgrid string with the recent comparer, and ToTable
            ' builds a new table. userstable then points at that new table, so any reference to
            ' the old table no longer sees later changes.
            dv = userstable.AsEnumerable().OrderBy(Function(x) x.Field(Of String)("cellgrid"), comp). _
                           AsDataView()
            userstable = dv.ToTable()
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SortRecentOpenedChatGrid()
        Try
            If Not ExClient.Client().ReceivedPresense AndAlso
                    Not ExClient.Client().IsRefreshRoster AndAlso
                    Not frmMain.lblServer.Tag.Equals("D") Then Return
            Dim dv As DataView = userstable.DefaultView
            ' Same rebuild as SortRecentGrid, but the rows are ordered by the opened-chat
            ' comparer.
            Dim comp As New CDataGridViewRecentOpenedChatComparer(userstable)
            dv = userstable.AsEnumerable().OrderBy(Function(x) x.Field(Of String)("cellgrid"), comp). _
                           AsDataView()
            userstable = dv.ToTable()
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SortFilterGrid()
        Try
            ' Sorts the filter grid's own rows in place. Unlike the other Sort methods, it does
            ' not touch userstable.
            dgvFilterUsers.Sort(New CDataGridViewFilterComparer(0, False))
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SortGrid()
        Try
            ' Unlike the recent sorts, a roster refresh alone does not allow this sort. Presence
            ' must have been received, or lblServer must be tagged "D".
            If Not ExClient.Client().ReceivedPresense AndAlso
                    Not frmMain.lblServer.Tag.Equals("D") Then Return
            Dim dv As DataView = userstable.DefaultView
            Dim comp As New CDataGridViewComparer(False)
            dv = userstable.AsEnumerable().OrderBy(Function(x) x.Field(Of String)("cellgrid"), comp). _
                           AsDataView()
            ' userstable is replaced with a sorted copy. The primary key is set again by the check
            ' in AddUserToDataTable if the copy lacks one.
            userstable = dv.ToTable()
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
