' Keeps the user list's row data for the users grid. Each row is one string in the "cellgrid"
' column, built by JoinValuesOfDataTable and stored in userstable (shown) or Hideuserstable (kept
' aside). The add methods pass users and group headers to AddUserToDataTable, which picks the
' table from the tab flags, hidden groups and offline hiding. The remove methods find rows by the
' type and key inside that string. After either kind of change the grid is re-synced through
' ChangeGridRowCount or SetGridRowCount, which match the grid's row count to userstable. The sort
' methods put the rows in order by replacing userstable with a sorted copy.
Imports System.Reflection
Imports OM
Imports OM.Common
Imports OM.User

Partial Public Class frmUsers
    Inherits Form

    ''' <summary>
    ''' Add users to grid of type Custom Group or for Default user(key)
    ''' </summary>
    ''' <param name="guser"></param>
    ''' <remarks></remarks>
    Public Sub AddUsersToFavoriteGrid(ByVal guser As LUser, ByVal customgroupid As String, ByVal customgroupname As String)
        Try
            If guser Is Nothing Then Exit Sub
            ' A user that CheckHideUser hides is skipped, except the signed-in user, whose own
            ' entry is always added.
            If CheckHideUser(guser.UserId, guser.Groupname) AndAlso guser.UserId <> ExClient.Client.UserId Then Exit Sub

            ' While the recent tab shows recent users, favourite rows are not added.
            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS = True Then Exit Sub
            ' The grid's columns are created on the first add, when the grid has none yet.
            If dgvUsers.ColumnCount = 0 Then InitializeUserGrid(True)

            Dim photolocation As Image = modcommon.GetUserPhoto(guser.UserId, guser.UserStatus, True, False, True, True, 5, False, "", "")
            Dim personalmessage As String = String.Empty
            If String.IsNullOrEmpty(guser.PersonalMessage) Then
                personalmessage = String.Empty
            Else
                personalmessage = guser.PersonalMessage
            End If
            ' A user counts as online when not Offline and, unless DISPLAY_MOBILE_STATUS_ONLINE is
            ' set, not Mobile. Online users become "U" rows under their own group; all others
            ' become "OU" rows grouped under "Offline Users".
            If guser.UserStatus <> OM.User.UserStatus.Offline AndAlso (guser.UserStatus <> OM.User.UserStatus.Mobile OrElse DISPLAY_MOBILE_STATUS_ONLINE) Then
                AddUserToDataTable(guser.Name, "U", guser.UserStatus, guser.Key, guser.Groupname, customgroupid, customgroupname, True)
            Else
                AddUserToDataTable(guser.Name, "OU", guser.UserStatus, guser.Key, "Offline Users", customgroupid, customgroupname, True)
            End If
        Catch ex As Exception
            LogData("AddUsersToFavoriteGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds custom groups to grid
    ''' </summary>
    ''' <param name="guser"></param>
    ''' <remarks></remarks>
    Public Sub AddCustomGroupUsersToGrid(ByVal guser As LUser, ByVal customgroupid As String, ByVal customgroupname As String, ByVal expand As Boolean, ByVal sortorder As Integer)
        'THIS CODE HAS BEEN CHANGED FOR CUSTOM GROUP USER

        Try
            ' Same guards as AddUsersToFavoriteGrid, except the grid columns are not created here.
            If guser Is Nothing Then Exit Sub
            If CheckHideUser(guser.UserId, guser.Groupname) AndAlso guser.UserId <> ExClient.Client.UserId Then Exit Sub
            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS = True Then Exit Sub

            Dim photolocation As Image = modcommon.GetUserPhoto(guser.UserId, guser.UserStatus, True, False, True, True, 5, False, "", "")
            Dim personalmessage As String = String.Empty
            If String.IsNullOrEmpty(guser.PersonalMessage) Then
                personalmessage = String.Empty
            Else
                personalmessage = guser.PersonalMessage
            End If
            ' Same online rule as the favourite grid, but offline users keep their own group name,
            ' and sortorder is passed on so each row carries its custom group position.
            If guser.UserStatus <> OM.User.UserStatus.Offline AndAlso (guser.UserStatus <> OM.User.UserStatus.Mobile OrElse DISPLAY_MOBILE_STATUS_ONLINE) Then
                AddUserToDataTable(guser.Name, "U", guser.UserStatus, guser.Key, guser.Groupname, customgroupid, customgroupname, False, False, False, sortorder)
            Else
                AddUserToDataTable(guser.Name, "OU", guser.UserStatus, guser.Key, guser.Groupname, customgroupid, customgroupname, False, False, False, sortorder)
            End If
        Catch ex As Exception
            LogData("AddCustomGroupUsersToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds custom group header to grid
    ''' </summary>
    ''' <param name="groupp"></param>
    ''' <remarks></remarks>
    Public Sub AddGroupToFavoriteGrid(ByVal groupp As OM.User.GroupInfo, ByVal customgroupid As String, ByVal customgroupname As String, ByVal expand As Boolean, ByVal sortorder As Integer)

        Try

            ' Status is left at its default of None and the key is empty. Because the type is "G",
            ' AddUserToDataTable keys the row by the group name instead, so group "Sales" is
            ' looked up under "Sales".
            AddUserToDataTable(groupp.Groupname, "G", , "", groupp.Groupname, customgroupid, customgroupname, False, False, False, sortorder)

        Catch ex As Exception
            LogData("AddCustomGroupUsersToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the first hidden row whose type and key match. The grid is re-synced only when its
    ''' row count differs from userstable.
    ''' </summary>
    Public Sub RemoveUserFromHideDataTable(ByVal userkey As String, ByVal celltype As String)
        Try
            ' The row's type and key are its fields 1 and 3 (JoinValuesOfDataTable).
            Dim f = From rw In Hideuserstable Let p = Split(rw.Item("cellgrid").ToString(), TXTSEPARATOR) Where p.Length > 3 AndAlso p(1) = celltype AndAlso p(3) = userkey Select rw

            ' Only the first match is removed, even if several rows have the same type and key.
            If f.Count > 0 Then
                Hideuserstable.Rows.Remove(f.FirstOrDefault)
                Hideuserstable.AcceptChanges()
                If dgvUsers.RowCount <> userstable.Rows.Count Then
                    ChangeGridRowCount()
                End If
            End If

        Catch ex As Exception
            LogData("RemoveOfflineUserFromHideDataTable", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Looks in the shown table first. If no row matches, it removes from the hidden table, so
    ''' callers need not know where the row is. Grid layout is suspended while rows change.
    ''' </summary>
    Public Sub RemoveUserFromDataTable(ByVal userkey As String, ByVal celltype As String)
        Try
            dgvUsers.SuspendLayout()
            ' The row's type and key are its fields 1 and 3 (JoinValuesOfDataTable).
            Dim f = From rw In userstable Let p = Split(rw.Item("cellgrid").ToString(), TXTSEPARATOR) Where p.Length > 3 AndAlso p(1) = celltype AndAlso p(3) = userkey Select rw

            If f.Count > 0 Then

                userstable.Rows.Remove(f.FirstOrDefault)
                userstable.AcceptChanges()
                If dgvUsers.RowCount <> userstable.Rows.Count Then
                    ChangeGridRowCount()
                End If
            Else
                ' No shown row matched, so the row may sit in Hideuserstable, for example under a
                ' hidden group or as a hidden offline user.
                RemoveUserFromHideDataTable(userkey, celltype)
            End If
            dgvUsers.ResumeLayout()

        Catch ex As Exception
            LogData("RemoveOfflineUserFromDataTable", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Matches the key against the second "|"-separated field of each row, then also drops the user
    ''' from RecentCollection.
    ''' </summary>
    Public Sub RemoveRecentUserFromDataTable(ByVal userkey As String)
        Try
            Dim f As EnumerableRowCollection(Of DataRow) = From rw In userstable Where rw.Item("cellgrid").ToString().Split("|")(1) = userkey

            If f.Count > 0 Then
                userstable.Rows.Remove(f.FirstOrDefault)
                userstable.AcceptChanges()

                ChangeGridRowCount()
            End If
            If RecentCollection.GetRecent(userkey) IsNot Nothing Then
                RecentCollection.Remove(userkey)
            End If
            ' Runs even when no row matched, so the grid is re-synced after every call.
            ChangeGridRowCount()
        Catch ex As Exception
            LogData("RemoveRecentUserFromDataTable", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Matches the whole row string exactly, so key "Sales" removes only a row stored as "Sales|G".
    ''' </summary>
    Public Sub RemoveGroupFromDataTable(ByVal userkey As String)
        Try
            Dim f As EnumerableRowCollection(Of DataRow) = From rw In userstable Where rw.Item("cellgrid").ToString.Equals(userkey & "|G")

            If f.Count > 0 Then
                userstable.Rows.Remove(f.FirstOrDefault)
                userstable.AcceptChanges()
                ChangeGridRowCount()
            End If
        Catch ex As Exception
            LogData("RemoveRecentUserFromDataTable", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds one row string and places it in userstable or Hideuserstable. Header types G, O, C,
    ''' CG and AI are keyed by their name and always go to userstable. User rows are routed by the
    ''' active tab, hidden groups and the offline-hiding flag. Unless a bulk load is running, the
    ''' tables are then committed and the grid is re-synced.
    ''' </summary>
    Public Sub AddUserToDataTable(ByVal name As String, ByVal celltype As String, Optional ByVal userstatus1 As OM.User.UserStatus = OM.User.UserStatus.None, Optional ByVal userkey As String = "", Optional ByVal groupname As String = "", Optional ByVal customgroupid As String = "", Optional ByVal customgroupname As String = "", Optional ByVal isdefaultgroup As Boolean = False, Optional ByVal isfromrecenttab As Boolean = False, Optional ByVal insert As Boolean = False, Optional sortorder As Integer = 0)
        Try
            ' Counted on every call, including calls that return on the next line or add no row.
            userscounttotal += 1
            ' While the recent tab shows recent users, only calls marked as coming from the recent
            ' tab go on.
            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS = True AndAlso isfromrecenttab = False Then Exit Sub
            ' Set up once, on the first call: "cellgrid" becomes the primary key of both tables.
            ' This lets Rows.Contains look up a whole row string and makes the tables refuse a
            ' duplicate string.
            If userstable.PrimaryKey.Length = 0 Then
                Dim PrimaryKey(0) As DataColumn
                PrimaryKey(0) = userstable.Columns("cellgrid")
                userstable.PrimaryKey = PrimaryKey
                Dim HPrimaryKey(0) As DataColumn
                HPrimaryKey(0) = Hideuserstable.Columns("cellgrid")
                Hideuserstable.PrimaryKey = HPrimaryKey
            End If

            Dim datatablekey As String = userkey
            ' Header rows use their display name as the key. For example,
            ' AddUserToDataTable("Online Users", "G") is keyed by "Online Users".
            If celltype.Equals("G") OrElse celltype.Equals("O") OrElse celltype.Equals("C") OrElse celltype.Equals("CG") OrElse celltype.Equals("AI") Then

                datatablekey = name
            End If
            ' Looks for an existing row whose second "|"-separated field equals the key.
            Dim dr As EnumerableRowCollection(Of DataRow) = From rw In userstable Where rw.Item("cellgrid").ToString().Split("|")(1) = datatablekey
            If dr.Count = 0 Then
                ' New header rows go straight into userstable, with no Contains check and no
                ' hidden-group check.
                If celltype.Equals("G") OrElse celltype.Equals("O") OrElse celltype.Equals("C") OrElse celltype.Equals("CG") OrElse celltype.Equals("AI") Then
                    userstable.Rows.Add(JoinValuesOfDataTable(name, celltype, userstatus1, datatablekey, groupname, customgroupid, customgroupname, isdefaultgroup, isfromrecenttab, sortorder))
                Else
                    Dim row As String = JoinValuesOfDataTable(name, celltype, userstatus1.ToFullString, userkey, groupname, customgroupid, customgroupname, isdefaultgroup, isfromrecenttab, sortorder)
                    ' In the recent view, insert = True puts the row at index 0 so it is shown
                    ' first. Otherwise the row is appended.
                    If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS = True Then
                        If userstable.Rows.Contains(row) = False Then
                            If insert Then
                                Dim newRow As DataRow = userstable.NewRow()
                                newRow("cellgrid") = row
                                userstable.Rows.InsertAt(newRow, 0)
                            Else
                                userstable.Rows.Add(row)
                            End If
                        End If
                    ElseIf SHOW_FAVOURITE_USERS = True AndAlso RECENT_TAB_SELECTED = False AndAlso ALL_USERS_TAB_SELECTED = False Then
                        ' In the favourites view, hiding depends on the custom group name. Both
                        ' the plain name and the name with a leading space are checked.
                        If HideGroupHelper.CheckGroupExists(customgroupname) OrElse HideGroupHelper.CheckGroupExists(" " & customgroupname) Then
                            If Hideuserstable.Rows.Contains(row) = False Then
                                Hideuserstable.Rows.Add(row)
                            End If
                        Else
                            If userstable.Rows.Contains(row) = False Then
                                userstable.Rows.Add(row)
                            End If
                        End If

                    Else
                        ' In other views, a row goes to the hidden table if its group is hidden.
                        ' An "Offline Users" row also goes there when _hideofflineusers is set,
                        ' which AddUsersToGrid turns on when needSortGrid is False.
                        If HideGroupHelper.CheckGroupExists(groupname) = False Then
                            If groupname.Equals("Offline Users") AndAlso _hideofflineusers = True Then
                                If Hideuserstable.Rows.Contains(row) = False Then
                                    Hideuserstable.Rows.Add(row)
                                End If
                            Else
                                If userstable.Rows.Contains(row) = False Then
                                    userstable.Rows.Add(row)
                                End If
                            End If

                        Else
                            If Hideuserstable.Rows.Contains(row) = False Then
                                Hideuserstable.Rows.Add(row)
                            End If
                        End If
                    End If

                End If


            Else
                ' A key that is already present gets another row only in the favourites view,
                ' where the custom group fields make the string differ. Contains still blocks an
                ' identical string.
                If SHOW_FAVOURITE_USERS = True AndAlso RECENT_TAB_SELECTED = False AndAlso ALL_USERS_TAB_SELECTED = False Then
                    Dim row As String = JoinValuesOfDataTable(name, celltype, userstatus1.ToFullString, userkey, groupname, customgroupid, customgroupname, isdefaultgroup, isfromrecenttab, sortorder)
                    If HideGroupHelper.CheckGroupExists(customgroupname) OrElse HideGroupHelper.CheckGroupExists(" " & customgroupname) Then
                        If Hideuserstable.Rows.Contains(row) = False Then
                            Hideuserstable.Rows.Add(row)
                        End If
                    Else
                        If userstable.Rows.Contains(row) = False Then
                            userstable.Rows.Add(row)
                        End If
                    End If


                End If
            End If

            ' During a bulk load the commits and the grid re-sync are put off.
            If _isBulkLoading = False Then
                userstable.AcceptChanges()
                Hideuserstable.AcceptChanges()
                ' The first call that finds matching counts, or finds users not yet loaded, only
                ' sets changegrid and repaints. Every later call re-syncs, because changegrid is
                ' not cleared here.
                If changegrid = True OrElse (dgvUsers.Rows.Count <> userstable.Rows.Count AndAlso ExClient.Client().IsUsersLoaded) Then
                    ChangeGridRowCount()
                Else
                    changegrid = True
                    If dgvUsers.Visible Then
                        dgvUsers.Invalidate()
                    End If

                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' DoubleBuffered is a protected Control property, so it is set by reflection with NonPublic
    ''' instance binding. If the property is not found, pi is Nothing and the resulting exception is
    ''' logged.
    ''' </summary>
    Public Sub DoubleBufferedDatagrid(dgv As DataGridView, ByVal setting As Boolean)
        Try
            Dim dgvType As Type = dgv.[GetType]()
            Dim pi As PropertyInfo = dgvType.GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic)
            pi.SetValue(dgv, setting, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The single re-sync point used by the add and remove methods. It hands off to
    ''' GridRowTimerElapsed and logs any failure.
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
            Dim selectedrows As Integer = dgvUsers.FirstDisplayedScrollingRowIndex

            If selectedrows > 0 Then
                Dim firstrow As Integer = dgvUsers.FirstDisplayedScrollingRowIndex
            End If

            ' The grid row count is changed only when it differs from userstable. Before users are
            ' loaded, this also needs presence received or a server label tag of "D".
            If ExClient.Client().IsUsersLoaded AndAlso dgvUsers.RowCount <> userstable.Rows.Count Then
                SetGridRowCount()
            Else
                If dgvUsers.RowCount <> userstable.Rows.Count Then
                    If ExClient.Client.ReceivedPresense OrElse frmMain.lblServer.Tag.Equals("D") Then
                        SetGridRowCount()
                    End If
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub SetGridRowCount()
        Try
            ' The grid's row count is set straight from the table, so the table must already hold
            ' its final rows.
            dgvUsers.RowCount = userstable.Rows.Count
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds users to the datagrid, executed only for TAB 1 or All Users Tab
    ''' </summary>
    ''' <param name="guser"></param>
    ''' <remarks></remarks>
    Public Sub AddUsersToGrid(ByVal guser As LUser, Optional ByVal needSortGrid As Boolean = True, Optional ByVal IsfavoriteuserLoad As Boolean = True)
        Try
            If guser Is Nothing Then Exit Sub
            ' In the All Users tab, hidden users are left out.
            If ALL_USERS_TAB_SELECTED AndAlso guser.IsHidden Then Exit Sub

            If CheckHideUser(guser.UserId, guser.Groupname) AndAlso guser.UserId <> ExClient.Client().UserId Then Exit Sub
            ' Nothing is added in the favourites view (neither All Users nor recent) or in the
            ' recent view. Those views are filled by the other add methods.
            If ALL_USERS_TAB_SELECTED = False AndAlso SHOW_FAVOURITE_USERS = True AndAlso RECENT_TAB_SELECTED = False Then Exit Sub
            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS = True Then Exit Sub

            Dim count As Integer
            Dim indx As Short

            ' The first call creates the columns. When authenticated and showing All Users or
            ' non-favourites, it also lists the signed-in user and sets the "Online Users" count
            ' to 1.
            If dgvUsers.ColumnCount = 0 Then
                InitializeUserGrid(True)
                If ExClient.Client().Authenticated Then
                    If IsfavoriteuserLoad Then
                        If ALL_USERS_TAB_SELECTED OrElse SHOW_FAVOURITE_USERS = False Then
                            LoadCurrentUser()
                            GroupCollection.GetGroup("Online Users").UsersCount = 1
                        End If
                    End If
                End If
                count = dgvUsers.RowCount
            End If

            Dim status As String = guser.Status
            Dim isonlineuser As Boolean = UserHelper.IsOnlineUser(guser.UserStatus)

            ' Offline users also take this path when offline users are not a separate group and
            ' the sort is by Groups, so they are listed under their own group.
            If (isonlineuser OrElse (OFFLINEUSER_SEPARATEGROUP = False AndAlso SORT_VIEW = SortType.Groups)) Then
                'Lets add online user section here
                Select Case SORT_VIEW
                    Case modcommon.SortType.Availability
                        If RECENT_TAB_SELECTED = False AndAlso (ALL_USERS_TAB_SELECTED OrElse SHOW_FAVOURITE_USERS = False) Then
                            ' With availability sorting there is a single "Online Users" header.
                            ' It is added once, and its listed count is reset when it is created.
                            If IsGroupExists("Online Users", indx) = False Then
                                AddUserToDataTable("Online Users", "G")
                                GroupCollection.GetGroup("Online Users").UsersListCount = 0
                            End If
                        End If
                    Case modcommon.SortType.Groups
                        ' With group sorting, each group gets its own header. Both the online and
                        ' offline listed counts are reset when the header is created.
                        If RECENT_TAB_SELECTED = False AndAlso (ALL_USERS_TAB_SELECTED OrElse SHOW_FAVOURITE_USERS = False) AndAlso IsGroupExists(guser.Groupname, indx) = False Then
                            AddUserToDataTable(guser.Groupname, "G")
                            GroupCollection.GetGroup(guser.Groupname).UsersListCount = 0
                            GroupCollection.GetGroup(guser.Groupname).OfflineUsersListCount = 0
                            count += 1
                        End If
                End Select

                Dim personalmessage As String = String.Empty
                If String.IsNullOrEmpty(guser.PersonalMessage) Then
                    personalmessage = String.Empty
                Else
                    personalmessage = guser.PersonalMessage
                End If

                Dim gname As String
                If SORT_VIEW = modcommon.SortType.Availability Then
                    gname = "Online Users"
                Else
                    gname = guser.Groupname
                End If
                ' IIf picks "U" for online users. "OU" is used here only in the group-sorted case,
                ' where offline users stay in their group.
                AddUserToDataTable(guser.Name, IIf(isonlineuser, "U", "OU"), guser.UserStatus, guser.Key, gname)

                Dim selectedrow As Integer = dgvUsers.SelectedRows.Count

                If IsfavoriteuserLoad AndAlso UserHelper.IsOnlineUser(guser.UserStatus) Then
                    ChangeAllUsersCount(True, guser)
                End If

                ' indx is the value that IsGroupExists filled in. count becomes the header index
                ' plus the group's listed users plus one. For example, a header at 4 with 2 users
                ' listed gives 7.
                If indx >= 0 Then
                    If SORT_VIEW = modcommon.SortType.Availability Then
                        gname = "Online Users"
                        count = indx + GroupCollection.GetGroup("Online Users").UsersListCount + 1
                    Else
                        gname = guser.Groupname
                        If OFFLINEUSER_SEPARATEGROUP = False Then
                            count = indx + GroupCollection.GetGroup(guser.Groupname).UsersListCount + GroupCollection.GetGroup(guser.Groupname).OfflineUsersListCount + 1
                        Else
                            count = indx + GroupCollection.GetGroup(guser.Groupname).UsersListCount + 1
                        End If

                    End If
                End If
                ' Updates the group's count, passing whether the user is online.
                IncreaseGroupCount(gname, UserHelper.IsOnlineUser(guser.UserStatus))
                ' If no row was selected before the add, any selection the add made is cleared.
                If selectedrow = 0 Then dgvUsers.ClearSelection()

            Else
                ' The signed-in user is listed and counted online by LoadCurrentUser, never offline.
                If guser.UserId = ExClient.Client().UserId Then Exit Sub
                ' The offline section has one header, of type "O", added the first time an offline
                ' user arrives.
                If RECENT_TAB_SELECTED = False AndAlso (ALL_USERS_TAB_SELECTED OrElse SHOW_FAVOURITE_USERS = False) AndAlso IsGroupExists("Offline Users", indx) = False Then
                    AddUserToDataTable("Offline Users", "O")
                    GroupCollection.GetGroup("Offline Users").UsersListCount = 0
                    ' With needSortGrid False, offline hiding is turned on, so later "Offline
                    ' Users" rows are sent to Hideuserstable by AddUserToDataTable.
                    If needSortGrid = False Then
                        _hideofflineusers = True
                    End If
                    count += 1
                End If

                IncreaseGroupCount("Offline Users", True)
                AddUserToDataTable(guser.Name, "OU", guser.UserStatus, guser.Key, "Offline Users")
            End If

            Dim lastselectedrow As Integer = dgvUsers.SelectedRows.Count
            ' Sorting is skipped during bulk loads and when the caller asks for no sort.
            If needSortGrid = True AndAlso _isBulkLoading = False Then
                SortGrid()

            End If
        Catch ex As Exception
            LogData("AddUsersToGrid", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sort the Recent grid
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SortRecentGrid()
        Try
            ' Runs only after presence is received, during a roster refresh, or when the server
            ' label tag is "D".
            If ExClient.Client().ReceivedPresense = False AndAlso ExClient.Client.IsRefreshRoster = False AndAlso frmMain.lblServer.Tag.Equals("D") = False Then Exit Sub
            Dim dw As DataView = userstable.DefaultView
            Dim rc As New CDataGridViewRecentComparer(userstable)

            ' Rows are ordered by their "cellgrid" string using the recent comparer and copied
            ' into a new table. With an empty table CopyToDataTable throws, which the Catch logs,
            ' leaving userstable as it was.
            dw = userstable.AsEnumerable().OrderBy(Function(x) x.Field(Of String)("cellgrid"), rc).CopyToDataTable().DefaultView

            ' userstable now refers to a new table object, not the one that was sorted.
            userstable = dw.ToTable()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SortRecentOpenedChatGrid()
        Try
            ' Same guard and replace-the-table approach as SortRecentGrid, but ordered by the
            ' recently opened chat comparer.
            If ExClient.Client().ReceivedPresense = False AndAlso ExClient.Client.IsRefreshRoster = False AndAlso frmMain.lblServer.Tag.Equals("D") = False Then Exit Sub
            Dim dw As DataView = userstable.DefaultView
            Dim rc As New CDataGridViewRecentOpenedChatComparer(userstable)

            dw = userstable.AsEnumerable().OrderBy(Function(x) x.Field(Of String)("cellgrid"), rc).CopyToDataTable().DefaultView

            userstable = dw.ToTable()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SortFilterGrid()

        Try
            ' Sorts the filter grid's own rows in place through DataGridView.Sort with a comparer,
            ' without touching userstable.
            dgvFilterUsers.Sort(New CDataGridViewFilterComparer(0, False))


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SortGrid()
        Try
            ' Unlike the recent sorts, a roster refresh alone does not allow this sort; it needs
            ' presence received or a server tag of "D".
            If ExClient.Client().ReceivedPresense = False AndAlso frmMain.lblServer.Tag.Equals("D") = False Then Exit Sub
            Dim dw As DataView = userstable.DefaultView
            ' The gender sort uses GenderComparer. Every other sort view uses
            ' CDataGridViewComparer.
            Dim rc As Comparer(Of String) = If(SORT_VIEW = SortType.Gender, New GenderComparer(), New CDataGridViewComparer(False))

            ' The sorted rows are copied (Mono has no AsDataView for row queries); an empty table has none to copy.
            If userstable.Rows.Count = 0 Then Exit Sub
            dw = userstable.AsEnumerable().OrderBy(Function(x) x.Field(Of String)("cellgrid"), rc).CopyToDataTable().DefaultView
            ' As in the recent sorts, the sorted copy replaces userstable.
            userstable = dw.ToTable()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
