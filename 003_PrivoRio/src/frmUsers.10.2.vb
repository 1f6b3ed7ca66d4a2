' Collapses and expands contact groups in the users grid by moving rows between a visible data
' table and a hidden-rows table, or by toggling grid row visibility, and builds the menu for
' adding a contact or chat room to custom groups. Rows are identified by their "cellgrid" string,
' which embeds the group name and a row tag between TXTSEPARATOR delimiters, and the hide and
' expand logic filters on those tokens. Collapsed group names are kept in HideGroupHelper and
' saved by SaveHideGroupSettings, while the offline group is tracked by the _hideofflineusers flag
' instead. Behaviour depends on which tab is selected (the favorites view versus the all-users or
' recent tab) and on whether the filter grid dgvFilterUsers is visible. On success the hide, show
' and expand-all paths end with ChangeGridRowCount, and the expand-all path also re-sorts and
' restores the scroll position.
Imports OM.Common
Imports OM.Common.Func
Imports OM.OMDB.DTO
Imports OM.User


Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Expands every collapsed group at once: it picks hidden rows from Hideuserstable by the
    ''' tokens in their cellgrid string, upserts them into userstable, then deletes them from the
    ''' hidden table. In the favorites view it restores Favorites, each custom group and AI
    ''' Assistants; on the other tabs it restores every server group plus Offline Users, Chat Rooms
    ''' and AI Assistants.
    ''' </summary>
    Private Sub ExpandAllUserInDataTable()

        Try
            ' Layout stays suspended during the bulk table changes and is resumed in the Finally
            ' block, so it is resumed even when an exception is logged.
            dgvUsers.SuspendLayout()


            ' Remembered so the view can be scrolled back after the rows are re-sorted.
            Dim firstrowindex = dgvUsers.FirstDisplayedScrollingRowIndex

            ' LoadOption.Upsert needs a primary key to match incoming rows to existing ones;
            ' without a key, copied rows would be appended instead of updating the row with the
            ' same cellgrid value.
            If userstable.PrimaryKey.Length = 0 Then
                ' Both tables are keyed the same way, but only userstable is checked.
                userstable.PrimaryKey = New DataColumn() {userstable.Columns("cellgrid")}
                Hideuserstable.PrimaryKey = New DataColumn() {Hideuserstable.Columns("cellgrid")}
            End If
            ' Neither the all-users tab nor the recent tab is selected, which this code treats as
            ' the favorites view.
            If ALL_USERS_TAB_SELECTED = False AndAlso RECENT_TAB_SELECTED = False Then
                HideGroupHelper.RemoveGroup("Favorites")
                ' ToArray materializes the matches before any row is deleted, so the deletes
                ' cannot disturb the query. Only member rows tagged OU, U or CU are chosen. For
                ' example, a cellgrid that contains both TXTSEPARATOR + "Favorites" + TXTSEPARATOR
                ' and TXTSEPARATOR + "U" + TXTSEPARATOR qualifies.
                Dim selectefvrows = (From r In Hideuserstable
                                     Where r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + "Favorites" + TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + "OU" + TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + "U" + TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + "CU" + TXTSEPARATOR))).ToArray
                If selectefvrows.Length > 0 Then
                    selectefvrows.CopyToDataTable(userstable, LoadOption.Upsert)
                    ' Delete only marks the rows; the AcceptChanges calls that follow remove them
                    ' from Hideuserstable for good.
                    selectefvrows.ToList.ForEach(Sub(r) r.Delete())
                End If
                userstable.AcceptChanges()
                Hideuserstable.AcceptChanges()
                ' Custom groups come from the local database; each one is un-hidden and its rows
                ' tagged CU are restored.
                Dim groups = OMDB.GetCustomGroups()
                If groups.Count > 0 Then
                    For Each group In groups

                        Dim CustomGroup = group
                        HideGroupHelper.RemoveGroup(CustomGroup.CustomGroupName)
                        Dim selectefvrowstemp = (From r In Hideuserstable
                                                   Where r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + CustomGroup.CustomGroupName + TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + "CU" + TXTSEPARATOR))).ToArray
                        If selectefvrowstemp.Length > 0 Then
                            selectefvrowstemp.CopyToDataTable(userstable, LoadOption.Upsert)
                            selectefvrowstemp.ToList.ForEach(Sub(r) r.Delete())
                            userstable.AcceptChanges()
                            Hideuserstable.AcceptChanges()
                        End If
                    Next
                End If

                HideGroupHelper.RemoveGroup("AI Assistants")

                ' AI Assistant rows are matched by the AIU tag.
                Dim selectrows = (From r In Hideuserstable
                        Where r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + "AI Assistants" + TXTSEPARATOR) AndAlso r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + "AIU" + TXTSEPARATOR)).ToArray
                If selectrows.Length > 0 Then
                    selectrows.CopyToDataTable(userstable, LoadOption.Upsert)
                    selectrows.ToList.ForEach(Sub(r) r.Delete())
                    userstable.AcceptChanges()
                    Hideuserstable.AcceptChanges()
                End If
            Else
                ' On the all-users or recent tab the groups come from UserServices, and every
                ' hidden row whose cellgrid carries the group name is restored, whatever its tag.
                Dim grouplist = UserServices.GetGroupList()
                For Each group In grouplist
                    Dim groupinfo = group
                    ' Offline Users is never stored in HideGroupHelper; its collapsed state lives
                    ' in _hideofflineusers, which is cleared below.
                    If Not groupinfo.Groupname.Equals("Offline Users") Then
                        HideGroupHelper.RemoveGroup(groupinfo.Groupname)
                    End If

                    Dim selectefvrowstemp = (From r In Hideuserstable
                                            Where r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + groupinfo.Groupname + TXTSEPARATOR)).ToArray
                    If selectefvrowstemp.Length > 0 Then
                        selectefvrowstemp.CopyToDataTable(userstable, LoadOption.Upsert)
                        selectefvrowstemp.ToList.ForEach(Sub(r) r.Delete())
                        ' Changes to userstable in this loop are accepted once, at the end of the
                        ' method.
                        Hideuserstable.AcceptChanges()

                    End If
                Next
                _hideofflineusers = False
                ' Offline rows are matched by the OU tag.
                Dim selectefvoftemp = (From r In Hideuserstable
                                       Where r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + "Offline Users" + TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + "OU" + TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + "OU" + TXTSEPARATOR))).ToArray
                If selectefvoftemp.Length > 0 Then
                    selectefvoftemp.CopyToDataTable(userstable, LoadOption.Upsert)
                    selectefvoftemp.ToList().ForEach(Sub(r) r.Delete())
                End If
                Hideuserstable.AcceptChanges()
                HideGroupHelper.RemoveGroup("Chat Rooms")
                ' Chat room rows are matched by the CU tag.
                Dim selectefvcrtemp = (From r In Hideuserstable
                                       Where r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + "Chat Rooms" + TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + "CU" + TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + "CU" + TXTSEPARATOR))).ToArray
                If selectefvcrtemp.Length > 0 Then
                    selectefvcrtemp.CopyToDataTable(userstable, LoadOption.Upsert)
                    selectefvcrtemp.ToList().ForEach(Sub(r) r.Delete())
                End If
                Hideuserstable.AcceptChanges()
                HideGroupHelper.RemoveGroup("AI Assistants")

                Dim selectrows = (From r In Hideuserstable
                        Where r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + "AI Assistants" + TXTSEPARATOR) AndAlso r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR + "AIU" + TXTSEPARATOR)).ToArray
                If selectrows.Length > 0 Then
                    selectrows.CopyToDataTable(userstable, LoadOption.Upsert)
                    selectrows.ToList.ForEach(Sub(r) r.Delete())
                End If
            End If
            ' Saves the now smaller HideGroupHelper list.
            SaveHideGroupSettings()
            Hideuserstable.AcceptChanges()
            userstable.AcceptChanges()
            ChangeGridRowCount()
            SortGrid()
            Try
                ' Restores the scroll position only if it was past the top row and is still within
                ' the table's row count. A failure here is only logged, and the table changes
                ' above are already accepted.
                If firstrowindex > 0 AndAlso userstable.Rows.Count >= firstrowindex Then
                    dgvUsers.FirstDisplayedScrollingRowIndex = firstrowindex
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
        Catch ex As Exception
            LogData(ex)
        Finally
            dgvUsers.ResumeLayout()
            dgvUsers.Invalidate()
        End Try


    End Sub
        ''' <summary>
        ''' Collapses one group. With the filter grid hidden, it records the group (or, for Offline
        ''' Users, sets the _hideofflineusers flag) and HideUserInDataTable moves the group's rows
        ''' out of the data table. With the filter grid shown, matching rows of the passed grid are
        ''' set invisible and marked not expanded. The function returns no value.
        ''' </summary>
        Private Function HideUserRow(dgv As DataGridView, ByVal group As String)
        Dim i As Integer = 0
        Dim settings As New List(Of Settings)
        Try
                If dgvFilterUsers.Visible = False Then
                    If group.Equals("Offline Users") Then
                        _hideofflineusers = True
                    End If
                    ' The name is trimmed before the check and the add, so a padded label is
                    ' stored in its trimmed form.
                    If HideGroupHelper.CheckGroupExists(group.Trim) = False AndAlso Not group.Equals("Offline Users") Then
                        HideGroupHelper.AddGroup(group.Trim)
                        SaveHideGroupSettings()
                    End If

                    HideUserInDataTable(group)
                    ' Jumps past the grid loops to the row-count refresh.
                    GoTo outside
                End If


                ' The online group is matched by tag: every user cell tagged "U" is hidden,
                ' whatever its group name.
                If group = "Online Users" OrElse group = "Online UsersF" Then
                    For Each row As DataGridViewRow In dgv.Rows
                        ' i tracks the row index alongside the For Each, because the cell is read
                        ' through the grid's column-0 indexer.
                        Dim cell As TextAndImageCell = dgv(0, i)
                        If cell.Tag = "U" AndAlso cell.User = True Then
                            dgv.Rows(i).Visible = False
                            ' The group is recorded on the first matching row; later rows find it
                            ' already present.
                            If HideGroupHelper.CheckGroupExists(group) = False AndAlso Not group.Equals("Offline Users") Then
                                HideGroupHelper.AddGroup(group)
                                SaveHideGroupSettings()
                            End If
                            cell.Expand = False
                        End If
                        i += 1
                    Next
                Else
                    For Each row As DataGridViewRow In dgv.Rows
                        Dim cell As TextAndImageCell = dgv(0, i)
                        Dim cellgroup As String = cell.GroupName
                        ' In the favorites view, a cell that belongs to a custom group is matched
                        ' by its custom chat group name instead of its server group name.
                        If SHOW_FAVOURITE_USERS = True AndAlso dgvFilterUsers.Visible = False AndAlso RECENT_TAB_SELECTED = False AndAlso ALL_USERS_TAB_SELECTED = False AndAlso cell.CustomGroupId.Equals("") = False Then
                            cellgroup = cell.CustomChatGroupName
                        End If
                        If cellgroup = group AndAlso cell.User = True Then
                            dgv.Rows(i).Visible = False
                            If HideGroupHelper.CheckGroupExists(group) = False AndAlso Not group.Equals("Offline Users") Then
                                HideGroupHelper.AddGroup(group)
                                SaveHideGroupSettings()
                            End If
                            cell.Expand = False
                        End If
                        i += 1
                    Next
                End If
outside:
            ChangeGridRowCount()
        Catch ex As Exception
            LogData(ex)
        End Try


    End Function

    ''' <summary>
    ''' Expands one group, the inverse of HideUserRow. With the filter grid hidden, it removes the
    ''' group from HideGroupHelper (or clears _hideofflineusers) and ExpandUserInDataTable restores
    ''' the group's rows. Otherwise, matching rows of the passed grid are made visible.
    ''' </summary>
    Private Function ShowUserRow(dgv As DataGridView, ByVal group As String)

        Dim i As Integer = 0
        Dim settings As New List(Of Settings)
        Try
            If dgvFilterUsers.Visible = False Then
                If group.Equals("Offline Users") Then
                    _hideofflineusers = False
                End If
                If HideGroupHelper.CheckGroupExists(group.Trim) AndAlso Not group.Equals("Offline Users") Then
                    HideGroupHelper.RemoveGroup(group.Trim)
                    SaveHideGroupSettings()
                End If
                ExpandUserInDataTable(group)
                GoTo outside
            End If
            If group = "Online Users" OrElse group = "Online UsersF" Then
                For Each row As DataGridViewRow In dgv.Rows
                    Dim cell As TextAndImageCell = dgv(0, i)
                    If cell.Tag = "U" AndAlso cell.User = True Then
                        Dim user = UserCollection.GetUser(CInt(cell.UserId))
                        ' i must be advanced before Continue For, because skipping bypasses the
                        ' increment at the end of the loop and the index would fall behind the row
                        ' being enumerated.
                        If user Is Nothing Then i += 1 : Continue For
                        ' The signed-in user's own row is always shown; any other user is shown
                        ' only when CheckHideUser returns False for that user id and group.
                        If ExClient.Client.UserId = user.UserId OrElse CheckHideUser(user.UserId, user.Groupname) = False Then
                            dgv.Rows(i).Visible = True
                            cell.Expand = True
                            If HideGroupHelper.CheckGroupExists(group) AndAlso Not group.Equals("Offline Users") Then
                                HideGroupHelper.RemoveGroup(group)
                                SaveHideGroupSettings()
                            End If

                        End If
                    End If
                    i += 1
                Next
            Else
                Dim favouritescheckboxchecked = False

                If SHOW_FAVOURITE_USERS = True AndAlso dgvFilterUsers.Visible = False AndAlso RECENT_TAB_SELECTED = False AndAlso ALL_USERS_TAB_SELECTED = False Then
                    favouritescheckboxchecked = True
                End If
                For Each row As DataGridViewRow In dgv.Rows
                    Dim cell As TextAndImageCell = dgv(0, i)
                    Dim cellgroup As String = cell.GroupName
                    If favouritescheckboxchecked = True AndAlso cell.CustomGroupId.Equals("") = False Then
                        cellgroup = cell.CustomChatGroupName
                    End If
                    If cellgroup.Trim = group AndAlso cell.User = True AndAlso favouritescheckboxchecked = False Then

                        Dim user = UserCollection.GetUser(CInt(cell.UserId))
                        If user Is Nothing Then
                            ' A row with no entry in UserCollection is still shown if its group is
                            ' Chat Rooms, Groups, Departments or AI Assistants; for other groups
                            ' the row is skipped below.
                            If cell.GroupName.Equals("Chat Rooms") OrElse cell.GroupName.Equals("Groups") OrElse cell.GroupName.Equals("Departments") OrElse cell.GroupName.Equals("AI Assistants") Then
                                dgv.Rows(i).Visible = True
                                cell.Expand = True
                                ' Advanced here for the same reason as above, since Continue For
                                ' follows.
                                i += 1
                                If HideGroupHelper.CheckGroupExists(group) AndAlso Not group.Equals("Offline Users") Then
                                    HideGroupHelper.RemoveGroup(group)
                                    SaveHideGroupSettings()
                                End If
                                Continue For
                            End If
                        End If
                        If user Is Nothing Then i += 1 : Continue For
                        If ExClient.Client.UserId = user.UserId OrElse CheckHideUser(user.UserId, user.Groupname) = False Then
                            dgv.Rows(i).Visible = True
                            ' In the favorites view, the cell's status and text are rebuilt from
                            ' current user data: name, status, personal message and key, each
                            ' followed by TEXT_SEPARATOR.
                            If SHOW_FAVOURITE_USERS = True AndAlso RECENT_TAB_SELECTED = False AndAlso ALL_USERS_TAB_SELECTED = False Then
                                cell.status = user.UserStatus
                                cell.Value = user.Name + TEXT_SEPARATOR + user.UserStatus.ToString + TEXT_SEPARATOR + user.PersonalMessage + TEXT_SEPARATOR + user.Key + TEXT_SEPARATOR
                            End If
                            cell.Expand = True
                            If HideGroupHelper.CheckGroupExists(group) AndAlso Not group.Equals("Offline Users") Then
                                HideGroupHelper.RemoveGroup(group)
                                SaveHideGroupSettings()
                            End If

                        End If
                    Else
                        ' This runs for every non-matching row, but only the first call finds the
                        ' group and saves the settings.
                        If HideGroupHelper.CheckGroupExists(group) AndAlso Not group.Equals("Offline Users") Then
                            HideGroupHelper.RemoveGroup(group)
                            SaveHideGroupSettings()
                        End If
                        ' Rows shown here are member rows tagged OU or U of the group, CU rows
                        ' whose custom chat group name equals the group, and any other row with
                        ' that custom chat group name, which is also marked expanded.
                        If cellgroup.Trim = group AndAlso cell.User = True AndAlso (cell.Tag = "OU" Or cell.Tag = "U") Then
                            dgv.Rows(i).Visible = True
                        ElseIf cell.User = True AndAlso cell.Tag = "CU" AndAlso cell.CustomChatGroupName.Equals(group) = True Then

                            dgv.Rows(i).Visible = True
                        ElseIf cell.CustomChatGroupName.Equals(group) = True Then

                            dgv.Rows(i).Visible = True
                            cell.Expand = True
                        End If
                    End If
                    i += 1
                Next

            End If
outside:
            ' Expanding a group clears the whole-tab collapsed flag for the favorites view or the
            ' all-users tab.
            If FAVORITE_USERS_TAB_COLLLAPSE = True AndAlso SHOW_FAVOURITE_USERS = True AndAlso RECENT_TAB_SELECTED = False AndAlso ALL_USERS_TAB_SELECTED = False Then
                FAVORITE_USERS_TAB_COLLLAPSE = False
            End If
            If ALL_USERS_TAB_COLLLAPSE = True AndAlso RECENT_TAB_SELECTED = False AndAlso ALL_USERS_TAB_SELECTED = True Then
                ALL_USERS_TAB_COLLLAPSE = False
            End If
            ChangeGridRowCount()
        Catch ex As Exception
            LogData(ex)
        End Try


    End Function

    ''' <summary>
    ''' Rebuilds a group menu with one item per custom group, each labelled with its member count
    ''' and given a flag for whether the given user or chat room is already a member, all wired to
    ''' AddToMyGroup. When a chat room key is passed, only the default custom group is offered.
    ''' </summary>
    Private Sub LoadMyGroupMenus(menu As ToolStripMenuItem, Optional userID As Long = 0, Optional chatroomKey As String = "")
        Try
            menu.DropDownItems.Clear()
            Dim customgroups As List(Of CustomGroup)
            If String.IsNullOrEmpty(chatroomKey) = False Then
                customgroups = OMDB.GetDefaultCustomGroup()
            Else
                customgroups = OMDB.GetAllCustomGroups()
            End If


            If customgroups IsNot Nothing Then
                ' A Favorites item with id 0 is offered when no default group exists. An empty
                ' list still gets this item before the return below, while a Nothing list gets no
                ' items.
                If customgroups.Where(Function(g) g.IsDefault = True).Count = 0 Then
                    menu.DropDownItems.Add(New GroupToolStripMenuItem(0, ChangeLanguageForText("Favorites"), False, New EventHandler(AddressOf AddToMyGroup), "", ""))
                End If
            End If


            If customgroups Is Nothing OrElse customgroups.Count = 0 Then
                Return
            End If
            ' Fetched once, then filtered for each group by ServerCustomGroupID.
            Dim customgroupusers = OMDB.GetCustomGroupUsers()


            Dim isdefault = False
            Dim deletedfavouriters As Integer = 0

            For Each customgroup In customgroups
                isdefault = False
                Dim selectedcustomgroupusers = customgroupusers.Where(Function(u) u.CustomGroupID = customgroup.ServerCustomGroupID).ToList


                ' Membership is tested by server user id when one is given, otherwise by chatroom
                ' key.
                If userID > 0 Then
                    isdefault = selectedcustomgroupusers.Where(Function(u) u.ServerUserID = userID).Count > 0
                Else
                    isdefault = selectedcustomgroupusers.Where(Function(u) u.ChatroomKey = chatroomKey).Count > 0
                End If

                If customgroup.CustomGroupName.ToString = "Favorites" Then
                    For Each user In selectedcustomgroupusers
                        ' The Favorites count leaves out user entries (no chatroom key, positive
                        ' id) whose user is not in UserCollection. For example, 5 members with 2
                        ' such missing users gives "Favorites (3)".
                        If user.ChatroomKey.Equals("") AndAlso user.ServerUserID > 0 AndAlso UserCollection.GetUser(user.ServerUserID) Is Nothing Then
                            deletedfavouriters += 1
                        End If
                    Next
                    menu.DropDownItems.Add(New GroupToolStripMenuItem(customgroup.ServerCustomGroupID, customgroup.CustomGroupName + " (" & selectedcustomgroupusers.Count - deletedfavouriters & ")", isdefault, New EventHandler(AddressOf AddToMyGroup), "", ""))

                Else
                    menu.DropDownItems.Add(New GroupToolStripMenuItem(customgroup.ServerCustomGroupID, customgroup.CustomGroupName + " (" & selectedcustomgroupusers.Count & ")", isdefault, New EventHandler(AddressOf AddToMyGroup), "", ""))

                End If
            Next

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
