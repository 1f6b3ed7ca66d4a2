' Shows and hides the users in the grid's groups, and fills the menu of custom groups a user or
' chat room can be added to. When dgvFilterUsers is hidden, a collapsed group's rows sit in
' Hideuserstable and move back into userstable on expand, picked by searching each row's
' "cellgrid" text for the group name and a row tag, each wrapped in TXTSEPARATOR. When
' dgvFilterUsers is visible, rows stay in the grid and only their Visible flag and cell Expand
' state change. Hidden group names are kept in HideGroupHelper and saved through
' SaveHideGroupSettings, except "Offline Users", which is tracked by _hideofflineusers instead.
' Each path ends with ChangeGridRowCount so the row count matches the new state.
Imports System.Windows.Forms
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.User

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Moves every hidden user row from Hideuserstable back into userstable and clears the matching
    ''' names from HideGroupHelper. It takes the Favorites, custom group and AI Assistants route on
    ''' the favourites view, and the All Users, Offline, Chat Rooms and AI Assistants route on the
    ''' All or Recent tab.
    ''' </summary>
    Private Sub ExpandAllUserInDataTable()
        Try
            dgvUsers.SuspendLayout()
            ' Saved before rows are moved and sorted, so the view can scroll back to about the
            ' same place afterwards.
            Dim firstDisplayedRowIndex = dgvUsers.FirstDisplayedScrollingRowIndex
            ' CopyToDataTable with LoadOption.Upsert only merges into an existing row when the
            ' target table has a primary key. Without the "cellgrid" key, expanding rows already
            ' in userstable would add duplicate rows instead. Both tables get the key together,
            ' based on userstable alone.
            If userstable.PrimaryKey.Length = 0 Then
                userstable.PrimaryKey = {userstable.Columns("cellgrid")}
                Hideuserstable.PrimaryKey = {Hideuserstable.Columns("cellgrid")}
            End If
            If Not ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED Then
                HideGroupHelper.RemoveGroup("Favorites")
                'Expand Favorites users group
                Dim myfavUsers = Hideuserstable.AsEnumerable().Where(Function(r) (r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}Favorites{TXTSEPARATOR}") AndAlso (r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}OU{TXTSEPARATOR}") OrElse r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}U{TXTSEPARATOR}") OrElse r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}CU{TXTSEPARATOR}")))).ToArray()
                ' A row matches when its cellgrid holds the separator-wrapped "Favorites" and an
                ' OU, U or CU tag. For example, a value holding SEP Favorites SEP and SEP U SEP is
                ' expanded.
                If myfavUsers.Length > 0 Then
                    ' Rows are copied before Delete, because a deleted DataRow can no longer be
                    ' read. Delete only marks the rows, and the AcceptChanges calls below actually
                    ' remove them from Hideuserstable.
                    myfavUsers.CopyToDataTable(userstable, LoadOption.Upsert)
                    myfavUsers.ToList().ForEach(Sub(r) r.Delete())
                End If
                userstable.AcceptChanges()
                Hideuserstable.AcceptChanges()

                'Expand Custom Groups users
                Dim groups = OMDB.GetCustomGroups()
                ' Custom groups accept only U and CU tags, so offline-tagged rows under a custom
                ' group name stay hidden.
                If groups.Count > 0 Then
                    For Each group In groups
                        HideGroupHelper.RemoveGroup(group.CustomGroupName)
                        Dim groupUsers = Hideuserstable.AsEnumerable().Where(Function(r) (r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}{group.CustomGroupName}{TXTSEPARATOR}") AndAlso (r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}U{TXTSEPARATOR}") OrElse r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}CU{TXTSEPARATOR}")))).ToArray()
                        If groupUsers.Length > 0 Then
                            groupUsers.CopyToDataTable(userstable, LoadOption.Upsert)
                            groupUsers.ToList().ForEach(Sub(r) r.Delete())
                            userstable.AcceptChanges()
                            Hideuserstable.AcceptChanges()
                        End If
                    Next
                End If

                'Expand AI Assistant users
                HideGroupHelper.RemoveGroup("AI Assistants")
                ' AI Assistant rows carry their own AIU tag, so the OU, U and CU tags are not
                ' checked here.
                Dim aiassistantUsers = Hideuserstable.AsEnumerable().Where(Function(r) (r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}AI Assistants{TXTSEPARATOR}") AndAlso (r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}AIU{TXTSEPARATOR}")))).ToArray()
                If aiassistantUsers.Length > 0 Then
                    aiassistantUsers.CopyToDataTable(userstable, LoadOption.Upsert)
                    aiassistantUsers.ToList().ForEach(Sub(r) r.Delete())
                    userstable.AcceptChanges()
                    Hideuserstable.AcceptChanges()
                End If
            Else

                'Expand All Users Users
                Dim groups = OM.User.UserServices.GetGroupList()
                ' "Offline Users" is kept out of HideGroupHelper because its hidden state lives in
                ' _hideofflineusers. Its rows are still copied here when they carry that group
                ' name.
                For Each group In groups
                    If Not group.Groupname.Equals("Offline Users") Then
                        HideGroupHelper.RemoveGroup(group.Groupname)
                    End If
                    ' Matches rows under this group name whose cellgrid holds an OU, U or CU tag.
                    Dim allUsers = Hideuserstable.AsEnumerable().Where(Function(r) (r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}{group.Groupname}{TXTSEPARATOR}") AndAlso (((r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}OU{TXTSEPARATOR}") AndAlso r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}OU{TXTSEPARATOR}"))) OrElse (r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}U{TXTSEPARATOR}") AndAlso r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}U{TXTSEPARATOR}")) OrElse (r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}CU{TXTSEPARATOR}"))))).ToArray()
                    If allUsers.Length > 0 Then
                        allUsers.CopyToDataTable(userstable, LoadOption.Upsert)
                        allUsers.ToList().ForEach(Sub(r) r.Delete())
                        ' Only Hideuserstable is committed inside the loop, and userstable is
                        ' committed once near the end.
                        Hideuserstable.AcceptChanges()
                    End If
                Next

                ' Cleared before the offline rows are restored, so later hides see offline users
                ' as shown.
                _hideofflineusers = False
                'Expand All Offline Users
                Dim offlineUsers = Hideuserstable.AsEnumerable().Where(Function(r) (r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}Offline Users{TXTSEPARATOR}") AndAlso ((r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}OU{TXTSEPARATOR}") OrElse r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}OU{TXTSEPARATOR}"))))).ToArray()
                If offlineUsers.Length > 0 Then
                    offlineUsers.CopyToDataTable(userstable, LoadOption.Upsert)
                    offlineUsers.ToList().ForEach(Sub(r) r.Delete())
                End If
                Hideuserstable.AcceptChanges()

                'Expand Chat Rooms Users
                HideGroupHelper.RemoveGroup("Chat Rooms")
                Dim chatroomsUsers = Hideuserstable.AsEnumerable().Where(Function(r) (r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}Chat Rooms{TXTSEPARATOR}") AndAlso (r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}CU{TXTSEPARATOR}") OrElse r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}CU{TXTSEPARATOR}")))).ToArray()
                If chatroomsUsers.Length > 0 Then
                    chatroomsUsers.CopyToDataTable(userstable, LoadOption.Upsert)
                    chatroomsUsers.ToList().ForEach(Sub(r) r.Delete())
                End If
                Hideuserstable.AcceptChanges()


                'Expand AI Assistant users
                HideGroupHelper.RemoveGroup("AI Assistants")
                Dim aiassistantUsers = Hideuserstable.AsEnumerable().Where(Function(r) (r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}AI Assistants{TXTSEPARATOR}") AndAlso (r.Field(Of String)("cellgrid").Contains($"{TXTSEPARATOR}AIU{TXTSEPARATOR}")))).ToArray()
                If aiassistantUsers.Length > 0 Then
                    aiassistantUsers.CopyToDataTable(userstable, LoadOption.Upsert)
                    aiassistantUsers.ToList().ForEach(Sub(r) r.Delete())
                End If
            End If
            ' Saves the HideGroupHelper changes made by every RemoveGroup call above, whichever
            ' branch ran.
            SaveHideGroupSettings()
            Hideuserstable.AcceptChanges()
            userstable.AcceptChanges()
            ChangeGridRowCount()
            SortGrid()
            Try
                ' Scrolls back only to a positive index that is not beyond the new row count. This
                ' has its own Try, so a failed scroll is logged without going to the outer
                ' handler.
                If firstDisplayedRowIndex > 0 AndAlso userstable.Rows.Count >= firstDisplayedRowIndex Then
                    dgvUsers.FirstDisplayedScrollingRowIndex = firstDisplayedRowIndex
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
        Catch ex As Exception
            LogData(ex)
        Finally
            ' Runs on success and on failure, so the SuspendLayout at the start is always matched.
            dgvUsers.ResumeLayout()
            dgvUsers.Invalidate()
        End Try
    End Sub


    ''' <summary>
    ''' Collapses one group, so it mirrors ShowUserRow. The group argument is the displayed group
    ''' name, or the "Online Users"/"Online UsersF" header.
    ''' </summary>
    Private Function HideUserRow(ByVal dgv As DataGridView, ByVal group As String)
        Dim rowPosition As Integer = 0
        Dim hidesettings = New List(Of Settings)
        Try
            ' With the filter grid hidden, hiding is done on the data tables by
            ' HideUserInDataTable. The grid rows are not touched here.
            If dgvFilterUsers.Visible = False Then
                If group.Equals("Offline Users") Then
                    _hideofflineusers = True
                End If
                ' Names are trimmed before being stored, and "Offline Users" is never stored
                ' because it uses _hideofflineusers.
                If Not HideGroupHelper.CheckGroupExists(group.Trim()) AndAlso Not group.Equals("Offline Users") Then
                    HideGroupHelper.AddGroup(group.Trim())
                    SaveHideGroupSettings()
                End If
                HideUserInDataTable(group)
            Else
                ' The online headers hide every user row tagged "U", whatever its group name.
                If group = "Online Users" OrElse group = "Online UsersF" Then
                    For Each row As DataGridViewRow In dgv.Rows
                        ' rowPosition is a row index kept in step with the For Each. It is
                        ' increased at the end of every pass, so dgv(0, rowPosition) is the
                        ' current row's first cell.
                        Dim cell As TextAndImageCell = dgv(0, rowPosition)
                        If cell.Tag = "U" AndAlso cell.User = True Then
                            dgv.Rows(rowPosition).Visible = False
                            If Not HideGroupHelper.CheckGroupExists(group) AndAlso Not group.Equals("Offline Users") Then
                                HideGroupHelper.AddGroup(group)
                                SaveHideGroupSettings()
                            End If
                            cell.Expand = False
                        End If
                        rowPosition = rowPosition + 1
                    Next
                Else
                    For Each row As DataGridViewRow In dgv.Rows
                        Dim cell As TextAndImageCell = dgv(0, rowPosition)
                        Dim gname As String = cell.GroupName
                        ' On the favourites view, rows with a custom group id are matched by their
                        ' custom group name instead of their regular group.
                        If SHOW_FAVOURITE_USERS AndAlso dgvFilterUsers.Visible = False AndAlso RECENT_TAB_SELECTED = False AndAlso ALL_USERS_TAB_SELECTED = False AndAlso Not cell.CustomGroupId.Equals("") Then
                            gname = cell.CustomChatGroupName
                        End If
                        If gname = group AndAlso cell.User Then
                            dgv.Rows(rowPosition).Visible = False
                            If Not HideGroupHelper.CheckGroupExists(group) AndAlso Not group.Equals("Offline Users") Then
                                HideGroupHelper.AddGroup(group)
                                SaveHideGroupSettings()
                            End If
                            cell.Expand = False
                        End If

                        rowPosition = rowPosition + 1
                    Next
                End If
            End If
            ' Runs after either path so the row count reflects the rows just hidden.
            ChangeGridRowCount()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Expands one group. With the filter grid hidden it uses ExpandUserInDataTable; otherwise it
    ''' sets grid rows visible, and it removes the group from HideGroupHelper.
    ''' </summary>
    Private Function ShowUserRow(ByVal dgv As DataGridView, ByVal group As String)

        Dim rowPosition As Integer = 0
        Dim hidesettings = New List(Of Settings)
        Try
            If dgvFilterUsers.Visible = False Then
                If group.Equals("Offline Users") Then
                    _hideofflineusers = False
                End If
                ' Uses Trim the same way HideUserRow did when it stored the name, so the lookup
                ' finds it.
                If HideGroupHelper.CheckGroupExists(group.Trim) AndAlso Not group.Equals("Offline Users") Then
                    HideGroupHelper.RemoveGroup(group.Trim)
                    SaveHideGroupSettings()
                End If
                ExpandUserInDataTable(group)
                Exit Function
            Else
                If group = "Online Users" OrElse group = "Online UsersF" Then
                    For Each row As DataGridViewRow In dgv.Rows
                        Dim cell As TextAndImageCell = dgv(0, rowPosition)
                        If cell.Tag = "U" AndAlso cell.User = True Then
                            'Expand online users
                            Dim user As LUser
                            ' Users missing from UserCollection are skipped. rowPosition is
                            ' increased before Continue For because the increase at the end of the
                            ' loop is then bypassed.
                            user = UserCollection.GetUser(cell.UserId)
                            If user Is Nothing Then
                                rowPosition = rowPosition + 1
                                Continue For
                            End If
                            ' A row is shown when it is the signed-in user, or when
                            ' Actions.CheckHideUser returns False for that user and group.
                            If ExClient.Client().UserId = user.UserId OrElse Actions.CheckHideUser(CInt(user.UserId), user.Groupname) = False Then
                                dgv.Rows(rowPosition).Visible = True
                                cell.Expand = True
                                If HideGroupHelper.CheckGroupExists(group) AndAlso Not group.Equals("Offline Users") Then
                                    HideGroupHelper.RemoveGroup(group)
                                    SaveHideGroupSettings()
                                End If
                            End If
                        End If
                        rowPosition = rowPosition + 1
                    Next
                    Exit Function
                End If
                ' On the favourites view hideFavorite is True, which sends every row to the Else
                ' branch below. There, rows are shown by tag and custom group name, without the
                ' UserCollection lookup.
                Dim hideFavorite As Boolean = False
                If SHOW_FAVOURITE_USERS AndAlso dgvFilterUsers.Visible = False AndAlso RECENT_TAB_SELECTED = False AndAlso ALL_USERS_TAB_SELECTED = False Then
                    hideFavorite = True
                End If
                For Each row As DataGridViewRow In dgv.Rows
                    Dim cell As TextAndImageCell = dgv(0, rowPosition)
                    Dim gname As String = cell.GroupName
                    If hideFavorite AndAlso cell.CustomGroupId <> "" Then
                        gname = cell.CustomChatGroupName
                    End If
                    If gname.Trim().Equals(group) AndAlso cell.User AndAlso hideFavorite = False Then
                        Dim user As LUser
                        user = UserCollection.GetUser(cell.UserId)
                        If user Is Nothing Then
                            ' Rows with no LUser that belong to Chat Rooms, Groups, Departments or
                            ' AI Assistants are still shown. The index is increased here since
                            ' Continue For skips the end of the loop.
                            If cell.GroupName.Equals("Chat Rooms") OrElse cell.GroupName.Equals("Groups") OrElse cell.GroupName.Equals("Departments") OrElse cell.GroupName.Equals("AI Assistants") Then
                                dgv.Rows(rowPosition).Visible = True
                                cell.Expand = True
                                rowPosition = rowPosition + 1
                                If HideGroupHelper.CheckGroupExists(group) AndAlso Not group.Equals("Offline Users") Then
                                    HideGroupHelper.RemoveGroup(group)
                                    SaveHideGroupSettings()
                                End If
                                Continue For
                            End If
                        End If
                        If user Is Nothing Then
                            rowPosition = rowPosition + 1
                            Continue For
                        End If
                        If ExClient.Client().UserId = user.UserId OrElse Actions.CheckHideUser(CInt(user.UserId), user.Groupname) = False Then
                            dgv.Rows(rowPosition).Visible = True
                            ' On the favourites view the cell text is rebuilt from the live user:
                            ' name, status, personal message and key, each followed by
                            ' TEXT_SEPARATOR.
                            If SHOW_FAVOURITE_USERS AndAlso RECENT_TAB_SELECTED = False AndAlso ALL_USERS_TAB_SELECTED = False Then
                                cell.status = user.UserStatus
                                cell.Value = user.Name & TEXT_SEPARATOR & user.UserStatus.ToString & TEXT_SEPARATOR & user.PersonalMessage & TEXT_SEPARATOR & user.Key & TEXT_SEPARATOR
                            End If
                            cell.Expand = True
                            If HideGroupHelper.CheckGroupExists(group) AndAlso Not group.Equals("Offline Users") Then
                                HideGroupHelper.RemoveGroup(group)
                                SaveHideGroupSettings()
                            End If
                        End If
                    Else
                        ' The group is removed from the hidden list for each row reaching this
                        ' branch, whether or not that row matches.
                        If HideGroupHelper.CheckGroupExists(group) AndAlso Not group.Equals("Offline Users") Then
                            HideGroupHelper.RemoveGroup(group)
                            SaveHideGroupSettings()
                        End If

                        ' OU and U rows match on group name, while CU rows match on their custom
                        ' group name. Any other row whose custom group name equals the group is
                        ' also shown and marked expanded.
                        If gname.Trim().Equals(group) AndAlso cell.User AndAlso (cell.Tag = "OU" OrElse cell.Tag = "U") Then
                            dgv.Rows(rowPosition).Visible = True
                        ElseIf cell.User = True AndAlso cell.Tag = "CU" AndAlso cell.CustomChatGroupName.Equals(group) Then
                            dgv.Rows(rowPosition).Visible = True
                        Else
                            If cell.CustomChatGroupName.Equals(group) Then
                                dgv.Rows(rowPosition).Visible = True
                                cell.Expand = True
                            End If
                        End If
                    End If
                    rowPosition = rowPosition + 1
                Next
            End If
            ' Expanding a group clears the collapsed flag of the tab in use: Favorites when on the
            ' favourites view, All Users when the All tab is selected.
            If FAVORITE_USERS_TAB_COLLLAPSE AndAlso SHOW_FAVOURITE_USERS AndAlso RECENT_TAB_SELECTED = False AndAlso ALL_USERS_TAB_SELECTED = False Then
                FAVORITE_USERS_TAB_COLLLAPSE = False
            End If
            If ALL_USERS_TAB_COLLLAPSE AndAlso RECENT_TAB_SELECTED = False AndAlso ALL_USERS_TAB_SELECTED Then
                ALL_USERS_TAB_COLLLAPSE = False
            End If
            ChangeGridRowCount()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the menu with one checkable entry per custom group, each wired to AddToMyGroup. An
    ''' entry is checked when the given userID, or else the chatroomKey, already belongs to that
    ''' group.
    ''' </summary>
    Private Sub LoadMyGroupMenus(menu As ToolStripMenuItem, Optional userID As Long = 0, Optional chatroomKey As String = "")
        Try
            menu.DropDownItems.Clear()
            Dim customGroups As List(Of CustomGroup)

            ' With a chat room key only the default custom group is listed; otherwise all custom
            ' groups are.
            If Not String.IsNullOrEmpty(chatroomKey) Then
                customGroups = OMDB.GetDefaultCustomGroup()
            Else
                customGroups = OMDB.GetAllCustomGroups()
            End If

            If customGroups IsNot Nothing Then
                ' When the list has no default group, a "Favorites" entry with id 0 is added. That
                ' entry appears even when the list is empty and the method returns just below.
                If customGroups.Where(Function(g) g.IsDefault).Count = 0 Then
                    menu.DropDownItems.Add(New GroupToolStripMenuItem(0, ChangeLanguageForText("Favorites"), False, AddressOf AddToMyGroup, "", ""))
                End If
            End If

            If customGroups Is Nothing OrElse customGroups.Count = 0 Then Return

            Dim allGroupUsers As List(Of CustomGroupUser) = OMDB.GetCustomGroupUsers()
            Dim group As OM.OMDB.DTO.CustomGroup
            Dim groupUsers As List(Of CustomGroupUser)
            Dim containUser As Boolean
            Dim userCount As Integer = 0

            For Each group In customGroups
                containUser = False
                ' Only top-level members count, meaning those with no ParentServerCustomGroupId.
                groupUsers = allGroupUsers.Where(Function(gu) gu.ServerCustomGroupId = group.ServerCustomGroupID AndAlso
                                                     gu.ParentServerCustomGroupId Is Nothing).ToList()
                ' A positive userID selects matching by user; otherwise membership is decided by
                ' the chatroomKey.
                If userID > 0 Then
                    containUser = groupUsers.Where(Function(u) u.ServerUserID = userID).Count > 0

                Else
                    containUser = groupUsers.Where(Function(c) c.ChatroomKey = chatroomKey).Count > 0
                End If

                If group.CustomGroupName.ToString = "Favorites" Then
                    For Each gu As CustomGroupUser In groupUsers
                        ' Favorites leaves out user entries (no chat room key, positive user id)
                        ' that UserCollection no longer knows. For example, 5 members with 2
                        ' unknown users gives "Favorites (3)".
                        If gu.ChatroomKey.Equals("") AndAlso gu.ServerUserID > 0 AndAlso UserCollection.GetUser(gu.ServerUserID) Is Nothing Then
                            userCount += 1
                        End If
                    Next
                    menu.DropDownItems.Add(New GroupToolStripMenuItem(group.ServerCustomGroupID, group.CustomGroupName + " (" & groupUsers.Count - userCount & ")", containUser, AddressOf AddToMyGroup, "", ""))
                Else
                    menu.DropDownItems.Add(New GroupToolStripMenuItem(group.ServerCustomGroupID, group.CustomGroupName + " (" & groupUsers.Count & ")", containUser, AddressOf AddToMyGroup, "", ""))
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
