' Fills the shared lstView list on the main form with API keys, groups or users, depending on
' which section button is pressed. It also handles adding, editing and deleting those records
' through dialog forms and the gLS object. Each Load routine clears and rebuilds the list's
' columns, sets lstView.Tag to the section name and attaches that section's context menu, so one
' control serves all three sections. Item Tags hold record ids, which the edit and delete handlers
' read back from the selected rows. The API section also hosts a PluginList form inside a tab
' page, created once on the first visit, and the user section pages its results with first,
' previous, next and last links.
Imports OM
Imports OM.OMLS
Imports OM.OMLSDB
Imports OM.OMLSDB.DTO
Imports System.Text
Imports System.Linq


Partial Public Class Main
    Inherits Form

#Region "API"

    ''' <summary>
    ''' Rebuilds the list for the API section with Name and API Key columns and one row per key
    ''' returned for COMPANY_ID. Each row's Tag is its ApikeyID, which edit and delete read back.
    ''' The edit and delete menu items start disabled.
    ''' </summary>
    Private Sub LoadAPI()
        Dim api As OMLSDB.DTO.API
        Try
            Cursor.Current = Cursors.WaitCursor
            mnuAPINew.Enabled = True
            mnuAPIEdit.Enabled = False
            mnuAPIDelete.Enabled = False
            ResetTBButtons()
            ' Layout is suspended while columns and rows are rebuilt. ResumeLayout sits after the
            ' Try block, so it runs even when loading fails.
            lstView.SuspendLayout()
            lstView.Items.Clear()
            lstView.Columns.Clear()
            lstView.Sorting = SortOrder.None
            lstView.Tag = "API"
            lstView.ContextMenuStrip = cmsAPI
            lstView.Columns.Add("Name", 300, HorizontalAlignment.Left)
            lstView.Columns.Add("API Key", 400, HorizontalAlignment.Left)

            ' ChangeAPIToCompany runs for the same COMPANY_ID before GetAPIList is called.
            gLS.ChangeAPIToCompany(COMPANY_ID)
            Dim apis = gLS.GetAPIList(COMPANY_ID)
            For Each api In apis
                Dim l = lstView.Items.Add(api.Name, "API")
                l.Tag = api.ApikeyID
                l.SubItems.Add(api.Apikey)
            Next
            DispCount()
            Cursor.Current = Cursors.Default
        Catch exp As Exception
            Cursor.Current = Cursors.Default
            MsgBox(exp.Message)
        End Try
        lstView.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Embeds a new PluginList form as a child control filling pnlPluginlist. TopLevel must be
    ''' False before a Form can be added to another control's Controls collection, or WinForms
    ''' throws.
    ''' </summary>
    Private Sub LoadPlugin()
        Try
            Cursor.Current = Cursors.WaitCursor

            If pnlPluginlist.Visible = False Then
                pnlPluginlist.Visible = True
            End If
            Dim plugin As New PluginList()
            plugin.TopLevel = False
            plugin.Dock = DockStyle.Fill
            pnlPluginlist.Controls.Add(plugin)
            plugin.Show()


            Cursor.Current = Cursors.Default
        Catch exp As Exception
            Cursor.Current = Cursors.Default
            MsgBox(exp.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Disposes each PluginList form hosted in pnlPluginlist, and any error raised during disposal
    ''' is ignored.
    ''' </summary>
    Private Sub DisposePluginListControls()
        Try
            If pnlPluginlist.Controls.Count > 0 Then
                For Each ctl As Control In pnlPluginlist.Controls
                    If ctl.GetType.Equals(GetType(PluginList)) Then
                        ctl.Dispose()
                    End If
                Next
            End If
        Catch exp As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the API section and reloads the API list on each click. Adding the shared lstView to
    ''' the second tab page moves it there, because a WinForms control has only one parent.
    ''' </summary>
    Private Sub btnAPI_Click(sender As Object, e As EventArgs) Handles btnAPI.Click
        Try
            resetButtons()
            lstView.MultiSelect = True
            btnAPI.Image = My.Resources.API_W
            lblbtnAPI.ForeColor = Color.White

            If TabAPI.Visible = False Then
                TabAPI.Visible = True
            End If
            TabAPI.TabPages(1).Controls.Add(lstView)


            If lstView.Visible = False Then
                lstView.Visible = True
            End If
            If pnlUsers.Visible = False Then
                pnlUsers.Visible = True
            End If
            LoadAPI()
            ' TabPages(0).Tag acts as a once-only flag. On the first click it is Nothing, so the
            ' plugin list is created, pnlPluginlist is moved from Panel1 into the first tab page,
            ' and the Tag is set to "1". Later clicks return here right after reloading the API
            ' list.
            If Not TabAPI.TabPages(0).Tag Is Nothing Then
                Exit Sub
            End If
            LoadPlugin()
            Panel1.Controls.Remove(pnlPluginlist)
            TabAPI.TabPages(0).Controls.Add(pnlPluginlist)
            TabAPI.TabPages(0).Tag = "1"

        Catch exp As Exception
            ' Errors are written through Func.AppendFile rather than shown in a message box.
            Func.AppendFile("btnAPI_Click", exp)
        End Try
    End Sub

    ''' <summary>
    ''' Opens frmAPI in add mode (Tag 0) and, when the dialog returns OK, appends a row from the
    ''' dialog's name and key fields. The row's Tag is read from the dialog's Tag after it closes,
    ''' so whatever value the dialog stores there becomes the row's key.
    ''' </summary>
    Private Sub mnuAPINew_Click(sender As Object, e As EventArgs) Handles mnuAPINew.Click
        Dim AddAPI As New ServerManager.frmAPI
        Dim API As ServerManager.frmAPI
        Try
            Cursor = Cursors.WaitCursor
            API = AddAPI
            With API
                .Tag = 0
                .Text = "Add New API"

                If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    Dim it As ListViewItem
                    it = lstView.Items.Add(.txtName.Text, "API")
                    it.Tag = .Tag
                    it.SubItems.Add(.txtAPIkey.Text)
                    DispCount()

                End If
            End With

        Catch exp As Exception
            MsgBox(exp.Message)
        End Try
        Cursor = Cursors.Default

        ' The dialog is disposed after the cursor is restored, including when an exception was
        ' caught.
        AddAPI.Dispose()
    End Sub

    ''' <summary>
    ''' Passes the first selected row's ApikeyID to frmAPI through its Tag. After OK, only the row's
    ''' Name text is refreshed from the dialog.
    ''' </summary>
    Private Sub mnuEditApi_Click(sender As Object, e As EventArgs) Handles mnuAPIEdit.Click
        Dim EditAPI As New ServerManager.frmAPI
        Dim API As ServerManager.frmAPI

        If Not HaveSelectedItems() Then Exit Sub
        Try
            Cursor = Cursors.WaitCursor
            API = EditAPI
            With API
                .Tag = lstView.SelectedItems(0).Tag
                .Text = "Edit API"

                If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    lstView.SelectedItems(0).Text = .txtName.Text
                End If
            End With

        Catch exp As Exception
            MsgBox(exp.Message)
        End Try
        Cursor = Cursors.Default
        EditAPI.Dispose()
    End Sub

    ''' <summary>
    ''' Deletes the selected keys after one confirmation. Each row leaves the list only when
    ''' DeleteAPI returns True, so rows whose delete fails stay visible.
    ''' </summary>
    Private Sub mnuAPIDelete_Click(sender As Object, e As EventArgs) Handles mnuAPIDelete.Click
        Dim I As ListViewItem
        Dim lngId As Long

        If lstView.Items.Count = 0 OrElse lstView.SelectedItems.Count = 0 Then Exit Sub

        Try
            If MsgBox("Are you sure to delete this item(s) ?", MsgBoxStyle.YesNo, "API") = MsgBoxResult.Yes Then
                For Each I In lstView.SelectedItems
                    ' A Tag that does not parse leaves lngId at 0, and that 0 is then passed to
                    ' the gLS calls.
                    Long.TryParse(I.Tag, lngId)
                    gLS.GetAPIByID(lngId)
                    If gLS.DeleteAPI(lngId) Then

                        I.Remove()
                        DispCount()
                    End If
                Next
            End If

        Catch exp As Exception
            MsgBox(exp.Message, vbOKOnly, "Group")
        End Try
    End Sub

    Private Sub PluginTabPage_Click(sender As Object, e As EventArgs) Handles TabAPI.Click

    End Sub

#End Region

#Region "GROUPS"

    ''' <summary>
    ''' Rebuilds the list for the group section with a name column and a restrictions column. Each
    ''' row's Tag is the GroupID that edit and delete read back.
    ''' </summary>
    Private Sub LoadGroups()
        Try
            Cursor.Current = Cursors.WaitCursor
            mnuGroupNew.Enabled = True
            mnuGroupEdit.Enabled = False
            mnuGroupDelete.Enabled = False
            ResetTBButtons()
            lstView.Items.Clear()
            lstView.Columns.Clear()
            lstView.Sorting = SortOrder.None
            lstView.Tag = "GROUP"
            lstView.ContextMenuStrip = cmsGroup
            lstView.Columns.Add("Group Name", 200, HorizontalAlignment.Left)
            lstView.Columns.Add("Restrictions", 350, HorizontalAlignment.Left)

            Dim restrictions As String
            Dim its As ListViewItem
            For Each grp In gLS.GetGroupList(COMPANY_ID)
                its = lstView.Items.Add(grp.GroupName, "GROUP")
                its.Tag = grp.GroupID
                restrictions = String.Empty
                ' Restriction names are joined only when the group has a filter type. For example,
                ' FilterType "DG" with restrictions named Sales and HR gives "Deny: Sales, HR". An
                ' empty filter type, or one with no restriction groups, gives an empty cell.
                If (Not String.IsNullOrEmpty(grp.FilterType)) Then
                    restrictions = String.Join(", ", grp.RestrictionGroups.Select(Function(r) r.DisplayName).ToArray)
                End If
                If restrictions.Length > 0 Then
                    its.SubItems.Add(getFilterCaption(grp.FilterType) & restrictions)
                Else
                    its.SubItems.Add("")
                End If
            Next
            DispCount()
            Cursor.Current = Cursors.Default
        Catch exp As Exception
            Cursor.Current = Cursors.Default
            MsgBox(exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens frmGroup in add mode (Tag 0, then LoadData) and appends a row on OK. The restrictions
    ''' cell is the dialog's filter caption plus its RESTRICTIONGROUPS text, or stays empty when
    ''' that text is empty.
    ''' </summary>
    Private Sub mnuGroupNew_Click(sender As Object, e As EventArgs) Handles mnuGroupNew.Click
        Dim AddGroup As New ServerManager.frmGroup
        Dim groupForm As ServerManager.frmGroup
        Try
            Cursor = Cursors.WaitCursor
            groupForm = AddGroup
            With groupForm
                .Tag = 0
                .LoadData()
                If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    Dim it As ListViewItem
                    it = lstView.Items.Add(.txtGroupName.Text, "GROUP")
                    it.Tag = .Tag
                    If Not String.IsNullOrEmpty(.RESTRICTIONGROUPS) Then
                        it.SubItems.Add(getFilterCaption(.GetFilterType) & .RESTRICTIONGROUPS)
                    Else
                        it.SubItems.Add("")
                    End If
                    DispCount()
                End If
            End With
        Catch exp As Exception
            MsgBox(exp.Message)
        End Try
        Cursor = Cursors.Default
        AddGroup.Dispose()
    End Sub

    ''' <summary>
    ''' The selected row's GroupID is put in the dialog's Tag before LoadData runs. On OK, that
    ''' row's name and restrictions cell are rewritten in place instead of reloading the list.
    ''' </summary>
    Private Sub mnuGroupEdit_Click(sender As Object, e As EventArgs) Handles mnuGroupEdit.Click
        Dim EditGroup As New ServerManager.frmGroup
        Dim groupForm As ServerManager.frmGroup

        If Not HaveSelectedItems() Then Exit Sub
        Try
            Cursor = Cursors.WaitCursor
            groupForm = EditGroup
            With groupForm
                .Tag = lstView.SelectedItems(0).Tag
                .LoadData()
                If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    With lstView.SelectedItems(0)
                        .Text = groupForm.txtGroupName.Text
                        If Not String.IsNullOrEmpty(groupForm.RESTRICTIONGROUPS) Then
                            .SubItems(1).Text = getFilterCaption(groupForm.GetFilterType) & groupForm.RESTRICTIONGROUPS
                        Else
                            .SubItems(1).Text = ""
                        End If
                    End With
                End If
            End With
        Catch exp As Exception
            MsgBox(exp.Message)
        End Try
        Cursor = Cursors.Default
        EditGroup.Dispose()
    End Sub

    ''' <summary>
    ''' Only the first selected group is deleted, even when several rows are selected. Its Tag goes
    ''' through CInt, so a non-numeric Tag throws and the message box shows the error.
    ''' </summary>
    Private Sub mnuGroupDelete_Click(sender As Object, e As EventArgs) Handles mnuGroupDelete.Click
        If Not HaveSelectedItems() Then Exit Sub
        Try
            If MsgBox("Are you sure to delete this item ?", MsgBoxStyle.YesNo, "Group") = MsgBoxResult.Yes Then
                If gLS.DeleteGroup(COMPANY_ID, CInt(lstView.SelectedItems(0).Tag)) Then
                    lstView.SelectedItems(0).Remove()
                    DispCount()
                End If
            End If
        Catch exp As Exception
            MsgBox(exp.Message, vbOKOnly, "Group")
        End Try
    End Sub

    ''' <summary>
    ''' Switches to the group section and reloads the list. Unlike the API button, it does not move
    ''' lstView into the tab control.
    ''' </summary>
    Private Sub btnGroups_Click(sender As Object, e As EventArgs) Handles btnGroups.Click
        resetButtons()
        btnGroups.Image = My.Resources.groups
        lblBtnGroups.ForeColor = Color.White
        If lstView.Visible = False Then
            lstView.Visible = True
        End If
        If pnlUsers.Visible = False Then
            pnlUsers.Visible = True
        End If
        LoadGroups()
    End Sub

    ''' <summary>
    ''' Shows the group list first, so the row added by the new-group dialog lands in a list that
    ''' has the group columns.
    ''' </summary>
    Private Sub mnuFileNewGroup_Click(sender As Object, e As EventArgs) Handles mnuFileNewGroup.Click
        btnGroups_Click(Nothing, Nothing)
        mnuGroupNew_Click(Nothing, Nothing)
    End Sub

#End Region

#Region "Users"

    ''' <summary>
    ''' Maps a filter type code to the prefix shown before restriction names. "GG" gives "Grant: ",
    ''' "DG" gives "Deny: ", and any other value, Nothing included, gives an empty string.
    ''' </summary>
    Private Function getFilterCaption(f As String) As String
        Select Case f
            Case "GG"
                Return "Grant: "
            Case "DG"
                Return "Deny: "
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Joins the display names of the restrictions whose GroupID matches, separated by semicolons,
    ''' then trims the trailing separator. For example, matches "A" and "B" build "A;B;" and return
    ''' "A;B", and no matches return an empty string.
    ''' </summary>
    Private Function getFilters(pUserRestriction() As GroupRestriction, groupID As Long) As String
        Dim rests = pUserRestriction.Where(Function(r) r.GroupID = groupID).ToArray
        Dim result As New StringBuilder

        For Each rest In rests
            result.Append(rest.DisplayName & ";")
        Next
        If result.Length > 0 Then result.Remove(result.Length - 1, 1)

        Return result.ToString
    End Function

    ''' <summary>
    ''' Rebuilds the user list for one page. Page size comes from cboUserRows, and page index and
    ''' sort come from _UsersPageIndex, _UserSortName and _UserSortOrder. The filters are the
    ''' selected group and the display-name text box.
    ''' </summary>
    Private Sub LoadUsers()
        Dim it As ListViewItem
        Dim outRows As Integer
        Dim rows As Integer
        Try
            Cursor.Current = Cursors.WaitCursor
            mnuUserNew.Enabled = True
            mnuUserEdit.Enabled = False
            mnuUserDelete.Enabled = False
            mnuUserLog.Enabled = False
            ResetTBButtons()
            lstView.Items.Clear()
            lstView.Columns.Clear()
            lstView.Sorting = SortOrder.None
            lstView.Tag = "USER"
            lstView.ContextMenuStrip = cmsUser
            lstView.Columns.Add("Display Name", 200, HorizontalAlignment.Left)
            lstView.Columns.Add("Login Name", 180, HorizontalAlignment.Left)
            lstView.Columns.Add("Group", 130, HorizontalAlignment.Left)
            lstView.Columns.Add("Phone", 130, HorizontalAlignment.Left)

            ' If the rows box does not hold a number, rows stays 0, which SetPagingLinks treats as
            ' zero pages.
            Int32.TryParse(cboUserRows.Text, rows)
            ' The paging links are first reset as if there were no rows. They are recomputed after
            ' the fetch from outRows, which is passed to GetUserList.
            SetPagingLinks(0, rows)
            lstView.Items.Clear()
            Dim userList = gLS.GetUserList(COMPANY_ID, _UsersPageIndex, rows, _UserSortName, _UserSortOrder, outRows, cboGroupName.SelectedValue, txtUserDisplayName.Text)
            For Each usr In userList
                it = lstView.Items.Add(usr.DisplayName, GetGenderKey(usr.Gender, usr.Role))
                it.Tag = usr.UserID
                it.SubItems.Add(usr.LoginName)
                it.SubItems.Add(usr.GroupName)
                it.SubItems.Add(usr.MobilePhone)
                ' Only inactive users are recoloured here, so active rows keep the list's default
                ' text colour.
                If Not usr.Active Then
                    UpdateUserActiveBackColor(it, usr.Active)
                End If
            Next
            SetPagingLinks(outRows, rows)
            DispCount()
        Catch exp As Exception
            MsgBox(exp.Message)
        End Try
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Works out the page count by ceiling division and enables the navigation pictures that fit
    ''' the current page. For example, 45 rows with page size 20 gives 45 \ 20 = 2, plus one for the
    ''' remainder 5, so 3 pages. A page size of 0 gives 0 pages, disables all links and empties the
    ''' page label.
    ''' </summary>
    Private Sub SetPagingLinks(totalRows As Integer, pageSize As Integer)
        If pageSize > 0 Then _UsersTotalPages = totalRows \ pageSize Else _UsersTotalPages = 0
        If pageSize > 0 AndAlso totalRows Mod pageSize > 0 Then _UsersTotalPages = _UsersTotalPages + 1
        ' All four pictures start with their disabled images, and the branches below swap in the
        ' active image only for the links they enable.
        picNext.Image = My.Resources.disable_next
        picFirst.Image = My.Resources.disable_first
        picPrevious.Image = My.Resources.disable_previous
        picLast.Image = My.Resources.disable_last

        ' With one page or none, every link is disabled. When the index matches no branch, for
        ' example 0 or past the last page, the Enabled states are left as they were.
        If _UsersTotalPages > 1 Then
            If _UsersPageIndex = 1 Then
                picFirst.Enabled = False
                picPrevious.Enabled = False
                picNext.Enabled = True : picNext.Image = My.Resources._next
                picLast.Enabled = True : picLast.Image = My.Resources.last

            ElseIf _UsersPageIndex > 1 And _UsersPageIndex <> _UsersTotalPages Then
                picFirst.Enabled = True : picFirst.Image = My.Resources.first
                picPrevious.Enabled = True : picPrevious.Image = My.Resources.previous
                picNext.Enabled = True : picNext.Image = My.Resources._next
                picLast.Enabled = True : picLast.Image = My.Resources.last

            ElseIf _UsersPageIndex = _UsersTotalPages Then
                picFirst.Enabled = True : picFirst.Image = My.Resources.first
                picPrevious.Enabled = True : picPrevious.Image = My.Resources.previous
                picNext.Enabled = False
                picLast.Enabled = False
            End If
        Else
            picFirst.Enabled = False
            picPrevious.Enabled = False
            picNext.Enabled = False
            picLast.Enabled = False
        End If

        If _UsersTotalPages > 0 Then
            lblUsersPage.Text = "Page " & _UsersPageIndex.ToString & " of " & _UsersTotalPages.ToString
        Else
            lblUsersPage.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Picks the list image key from the role. "A" gives "ADMIN", "M" gives "MALE_MANAGER", and any
    ''' other role gives "MALE".
    ''' </summary>
    Private Function GetGenderKey(gender As String, role As String) As Object
        Dim imageKey As String = "MALE"
        Select Case role
            Case "A"
                imageKey = "ADMIN"
            Case "M"
                imageKey = String.Format("{0}_MANAGER", imageKey)
        End Select

        Return imageKey
    End Function

    ''' <summary>
    ''' Sets the text colour of the first three cells (display name, login and group) to gray for
    ''' inactive users and black for active ones, leaving the phone cell unchanged. Errors are
    ''' logged rather than shown.
    ''' </summary>
    Private Sub UpdateUserActiveBackColor(lvItem As ListViewItem, isActive As Boolean)
        Try
            Dim forecolor = Color.Black
            If Not isActive Then forecolor = Color.Gray

            lvItem.SubItems(0).ForeColor = forecolor
            lvItem.SubItems(1).ForeColor = forecolor
            lvItem.SubItems(2).ForeColor = forecolor
        Catch exp As Exception
            Func.AppendFile("UpdateActiveBackColor", exp)
        End Try
    End Sub

    ''' <summary>
    ''' Opens frmUser in add mode and builds the new row from the dialog's fields on OK. A checked
    ''' manager box maps to role "M" and an unchecked one to "U", and that role picks the image
    ''' through GetGenderKey.
    ''' </summary>
    Private Sub mnuUserNew_Click(sender As Object, e As EventArgs) Handles mnuUserNew.Click
        Dim AddUser As New ServerManager.frmUser
        Dim user As ServerManager.frmUser
        Try
            Cursor = Cursors.WaitCursor
            user = AddUser
            With user
                .Tag = 0
                .Text = "Add New User"
                .LoadData()
                If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    Dim it As ListViewItem
                    it = lstView.Items.Add(.txtDisplayName.Text,
                                           GetGenderKey(IIf(.optMale.Checked, "M", "F"),
                                                        IIf(.chkManager.Checked, "M", "U")))

                    it.Tag = .Tag
                    it.SubItems.Add(.txtLoginname.Text)
                    ' The group cell is left empty when the combo's selected value is 0 or less.
                    it.SubItems.Add(IIf(.cboGroup.SelectedValue > 0, .cboGroup.Text, ""))
                    it.SubItems.Add(.txtMobilePhone.Text)

                    ' Called for active users too, so the colour is set explicitly either way.
                    UpdateUserActiveBackColor(it, .chkActive.Checked)

                    DispCount()
                End If
            End With
        Catch exp As Exception
            MsgBox(exp.Message)
        End Try
        Cursor = Cursors.Default
        AddUser.Dispose()
    End Sub

    ''' <summary>
    ''' Loads the selected user into frmUser through its Tag. On OK, that row's text, image, cells
    ''' and colour are rewritten in place.
    ''' </summary>
    Private Sub mnuUserEdit_Click(sender As Object, e As EventArgs) Handles mnuUserEdit.Click
        Dim EditUser As New ServerManager.frmUser
        Dim user As ServerManager.frmUser

        If Not HaveSelectedItems() Then Exit Sub
        Try
            Cursor = Cursors.WaitCursor
            user = EditUser
            With user
                .Tag = lstView.SelectedItems(0).Tag
                .Text = "Edit User"
                .LoadData()
                If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    With lstView
                        With .SelectedItems(0)
                            .Text = user.txtDisplayName.Text
                            ' A disabled manager check box maps to role "A", which gives the
                            ' "ADMIN" image. Otherwise, checked gives "MALE_MANAGER" and unchecked
                            ' gives "MALE".
                            .ImageKey = GetGenderKey(
                                                    IIf(user.optMale.Checked, "M", "F"),
                                                    IIf(user.chkManager.Enabled, IIf(user.chkManager.Checked, "M", "U"), "A"))
                            .SubItems(1).Text = user.txtLoginname.Text
                            .SubItems(2).Text = IIf(user.cboGroup.SelectedValue > 0, user.cboGroup.Text, "")
                            .SubItems(3).Text = user.txtMobilePhone.Text
                            UpdateUserActiveBackColor(lstView.SelectedItems(0), user.chkActive.Checked)
                        End With
                    End With
                End If
            End With
        Catch exp As Exception
            MsgBox(exp.Message)
        End Try
        Cursor = Cursors.Default
        EditUser.Dispose()
    End Sub

#End Region

End Class
