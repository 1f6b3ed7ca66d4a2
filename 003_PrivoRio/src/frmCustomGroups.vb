' Edits a chat room's or a custom group's members, or picks people for an existing group chat, as
' chosen by the constructor's two mode flags. Rows move between the available grid dgvGUsers and
' the selected grid dgvGroupusers as the same DataGridViewRow objects; their
' GroupsTextAndImageCell holds UserId, status, role and a "U"/"G" Tag read by sorting, painting
' and saving. A group save sends a "|"-joined list and finishes in
' AddCustomGroupResponseFromServer; a room save sends a presence, then a configuration IQ, then
' writes the database and photo. In picker mode usersList holds removed names until the Ok label
' applies them.
Imports System.IO
Imports System.Text
Imports OM.Client
Imports OM.Common
Imports OM.File
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.client.IqType
Imports OM.Packet.protocol.x
Imports OM.Plugin
Imports OM.User
Imports OM.User.UserStatus

''' <summary>
''' The mode flags _cgroups and _chattroom are set once in the constructor; Load, saving, moving and
''' painting branch on them, and with both False the form acts as a picker for the group chat named
''' by _chattkey.
''' </summary>
Public Class frmCustomGroups
    Inherits CustomGroupMaster

    ''' <summary>
    ''' chatrooms True selects room mode, customgroup True selects group mode, and both False
    ''' selects picker mode. EditRoomName non-blank makes Load call EditChatRoom for chatroomid (0
    ''' means a new room); addofflineusergc False keeps offline users out of the picker's available
    ''' list, and removeuser is the starting permission to move picker members back.
    ''' </summary>
    Sub New(ByVal customgroup As Boolean, ByVal chatrooms As Boolean, Optional chatkey As String = "", Optional ByVal EditRoomName As String = "", Optional ByVal chatroomid As Integer = 0, Optional ByVal mnuchatroom As Boolean = False, Optional ByVal addofflineusergc As Boolean = True,
                   Optional removeuser As Boolean = False,
                   Optional role As String = "")

        ' This call is required by the designer.
        InitializeComponent()
        Me.DoubleBuffered = True

        ' Add any initialization after the InitializeComponent() call.
        Call DoubleBufferedToAllControls(Me) 'set the form to double buffered to remove the flicker 
        Moddoublebuffer.DoubleBuffered(dgvGUsers)
        Moddoublebuffer.DoubleBuffered(dgvGroupusers)

        _removeuser = removeuser
        _cgroups = customgroup
        _chattroom = chatrooms

        ' Rooms keep the name row plus the photo row and the settings panel; other modes shrink
        ' the top panel to the name row, hide the room-only controls and take 50 pixels off the
        ' height.
        If chatrooms = False Then
            pnlTop.Height = pnlNameTop.Height
            Me.pnlPhotoTop.Visible = False
            pnlSettings.Visible = False
            Me.Height -= 50
        Else
            pnlSettings.Visible = True
            pnlTop.Height = pnlNameTop.Height + pnlPhotoTop.Height
        End If

        _chattkey = chatkey
        _editroomname = EditRoomName
        _mnuchatroom = mnuchatroom
        _chatroomid = chatroomid
        _addofflineuseringc = addofflineusergc

        ' Group-chat icon by default; room mode replaces it further down.
        Me.Icon = My.Resources.GCicon1

        ' The height is worked out in a local so the picker and non-room cuts stack. With a 500
        ' pixel form, a 30 pixel name row and a 130 pixel photo row, a custom group ends at
        ' 500-50-130 = 320, the picker at 500-50-30-130 = 290, and a room keeps 500.
        Dim formHeight As Short = Me.Height

        ' Picker mode hides the whole top panel, so pnlTop.Height (already set to the name row
        ' height) is removed and the save label is hidden; the cancel label becomes the Ok that
        ' applies the changes.
        If _cgroups = False AndAlso _chattroom = False Then
            lblTitle.Text = ChangeLanguageForText("Choose Users") & " - " & PRODUCT_NAME
            pnlTop.Visible = False
            lblSaveSettings.Visible = False
            lblCancelSettings.Text = ChangeLanguageForText("Ok")
            lblTitle.Size = New Size(160, 26)
            txtCusGroup.Location = New Point(180, 5)
            formHeight -= pnlTop.Height
        End If

        If _chattroom = False Then
            formHeight -= pnlPhotoTop.Height
        End If

        Me.Height = formHeight

        ' Room windows show in the taskbar and swap the group-chat icon for the hash icon.
        If _chattroom = True Then
            lblOMicon.Image = My.Resources.hash_dark_18
            lblTitle.Text = ChangeLanguageForText("Chat Room") & " - " & PRODUCT_NAME
            lblGroupName.Text = ChangeLanguageForText("Chat Room:") & " "
            lblTitle.Size = New Size(90, 26)
            txtCusGroup.Size = New Size(292, 25)
            txtCusGroup.Location = New Point(106, 5)
            Me.ShowInTaskbar = True
            Me.Icon = My.Resources.hash_16
        End If

        If _cgroups = True Then
            lblGroupName.Text = ChangeLanguageForText("Group Name") & ": "
        End If

    End Sub

    ''' <summary>
    ''' Runs on Load after the constructor. The Groups title is set only for custom groups, so the
    ''' title the constructor set for the other modes stays. The other captions are translated only
    ''' when the language is not exactly "English".
    ''' </summary>
    Private Sub ChangeLanguage()
        Try

            If _cgroups AndAlso Not _chattroom Then Me.lblTitle.Text = Modcommon.ChangeLanguageForText("Groups") & " - " & PRODUCT_NAME

            If OM_LANGUAGE.Equals("English") Then Exit Sub

            Me.Label1.Text = Modcommon.ChangeLanguageForText("Available Users")
            Me.Label2.Text = Modcommon.ChangeLanguageForText("Selected Users")
            Me.lblSaveSettings.Text = Modcommon.ChangeLanguageForText("Save")
            Me.lbldispPhoto.Text = Modcommon.ChangeLanguageForText("Photo") & ":"
            Me.chkAdminOnlyChat.Text = Modcommon.ChangeLanguageForText("Only Admin can send messages")
            Me.chkLeaveRoom.Text = Modcommon.ChangeLanguageForText("Allow users to leave room")

            ' Picker mode keeps the Ok caption also set by the constructor; room and group modes
            ' get Cancel.
            If Not _cgroups AndAlso Not _chattroom Then
                Me.lblCancelSettings.Text = Modcommon.ChangeLanguageForText("Ok")
            Else
                Me.lblCancelSettings.Text = Modcommon.ChangeLanguageForText("Cancel")
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-sorts the available grid with the same group-first, then name, order used after moves.
    ''' </summary>
    Public Sub Sort()
        dgvGUsers.Sort(New ListViewSorter())
    End Sub

    ''' <summary>
    ''' Orders grid rows by the Tag on their first cell: "G" rows come before "U" rows, and rows
    ''' with the same Tag compare by lowercased display name, so "alice" against "Bob" gives -1
    ''' because "alice" &lt; "bob".
    ''' </summary>
    Public Class ListViewSorter
        Implements System.Collections.IComparer

        Private sortt As Boolean

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
            Implements System.Collections.IComparer.Compare

            Dim xItem, groupX, yItem, groupY As String

            Try

                Dim xtab1 As DataGridViewRow = CType(x, DataGridViewRow)
                Dim ytab1 As DataGridViewRow = CType(y, DataGridViewRow)

                ' A missing Tag counts as an empty string, so two untagged rows still compare by
                ' name.
                groupX = CType(xtab1.Cells(0), GroupsTextAndImageCell).Tag
                groupY = CType(ytab1.Cells(0), GroupsTextAndImageCell).Tag

                If groupX Is Nothing Then
                    groupX = String.Empty
                End If

                If groupY Is Nothing Then
                    groupY = String.Empty
                End If

                xItem = CType(xtab1.Cells(0), GroupsTextAndImageCell).Value.ToString.ToLower()
                yItem = CType(ytab1.Cells(0), GroupsTextAndImageCell).Value.ToString.ToLower()

                ' The lowercased strings are compared with VB's < and > under the file's Option
                ' Compare setting.
                If groupX.Equals(groupY) Then
                    If xItem = yItem Then
                        Return 0
                    ElseIf xItem > yItem Then
                        Return 1
                    ElseIf xItem < yItem Then
                        Return -1
                    End If
                Else
                    If groupX.Equals("G") Then
                        Return -1
                    ElseIf groupX.Equals("U") Then
                        Return 1
                    End If
                End If

            Catch ex As Exception
                LogData(ex)
            End Try

        End Function
    End Class

    ''' <summary>
    ''' GroupItem on the settings screen whose group is being edited; set by EditCusGroup and
    ''' compared in GroupsExists so an edited group does not clash with its own name.
    ''' </summary>
    Private _grpEdit As GroupItem
    Private _removeuser As Boolean

    ''' <summary>
    ''' Filled in Load from UserServices; the room code uses its Name, Key, UserId and status.
    ''' </summary>
    Dim _currentUser As UserInfo
    Private _lvwEdit As ListViewItem

    Private Sub frmCustomGroups_Deactivate(sender As Object, e As EventArgs) Handles MyBase.Deactivate

    End Sub

    ''' <summary>
    ''' In room mode the reference frmUsers keeps to this form is cleared before the form is
    ''' disposed, and the text box handlers attached in Load and AddHandlers are detached.
    ''' </summary>
    Private Sub frmCustomGroups_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            If _chattroom Then
                frmUsers.FrmCusgroup = Nothing
            End If
            RemoveHandlers()
            Me.Hide()
            Me.Dispose(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Escape closes the form; every key is then marked handled, whatever it was.
    ''' </summary>
    Private Sub frmCustomGroups_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown

        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If

        e.Handled = True

    End Sub

    ''' <summary>
    ''' Maps a user's status to its icon; statuses other than Online, Mobile and Offline use the
    ''' idle icon. RenderCellText draws Mobile icons scaled to 8x8 and the others unscaled.
    ''' </summary>
    Private Function GetStatusImage(ByVal guser As LUser) As Image

        Dim result As Image

        If guser.UserStatus = UserStatus.Online Then
            result = My.Resources.user_online_new
        ElseIf guser.UserStatus = UserStatus.Mobile Then
            result = GetMobileStatusImage()
        ElseIf guser.UserStatus = UserStatus.Offline Then
            result = My.Resources.useroffline1
        Else
            result = My.Resources.useridle2
        End If

        Return result

    End Function

    ''' <summary>
    ''' Room mode puts the current user into the selected grid as owner "O". It writes to row 0, so
    ''' it relies on the selected grid being empty; Load calls it before EditChatRoom adds the
    ''' stored members.
    ''' </summary>
    Private Sub LoadCurrentUserName()

        Try

            If _chattroom = False Then Exit Sub

            ' A one-element array becomes the row's single cell value.
            Dim val = {_currentUser.Name}

            dgvGroupusers.Rows.Add(val)
            dgvGroupusers.Rows(0).Height = 20
            dgvGroupusers.RowTemplate.Height = 20
            ' The row is made read-only, and it is deselected at the end so the grid starts with
            ' no highlight.
            dgvGroupusers.Item(0, 0).ReadOnly = True

            With CType(dgvGroupusers.Item(0, 0), GroupsTextAndImageCell)
                .Image = GetStatusImage(_currentUser)
                ' This UserId is what MoveItemsToUsers and MoveAllItemsToUsers compare with the
                ' client's UserId to keep the row in place.
                .UserId = Modcommon.UserID(_currentUser.Key)
                .status = _currentUser.UserStatus
                .role = "O"
                .Tag = "U"
            End With

            dgvGroupusers.Item(0, 0).Selected = False

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds both grid columns, fills the grids for the current mode and sets focus. Room mode
    ''' returns early, custom-group mode jumps to LabelOutOf404, and picker mode runs the remaining
    ''' block.
    ''' </summary>
    Private Sub frmCustomGroups_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            ChangeLanguage()

            pctPhoto.Size = New Size(120, 120)

            ' Escape in the name box closes the form; the handler goes on the inner TBox, which
            ' receives the keys, and RemoveHandlers detaches it on close.
            AddHandler txtCusGroup.TBox.KeyDown, AddressOf txtCusGroup_KeyDown

            dgvGUsers.CellBorderStyle = DataGridViewCellBorderStyle.None
            ' Picker-mode record of names moved out of the selected grid, applied as removals by
            ' the Ok label.
            usersList = New Collection

            dgvGUsers.ShowCellToolTips = False

            MouseWheelRedirector.Attach(dgvGUsers)
            dgvGUsers.AllowUserToAddRows = False

            ' The column is created in code with TextAndImageType.Groups, which is why cells
            ' throughout the form are cast to GroupsTextAndImageCell. Programmatic sort mode stops
            ' header clicks from sorting, leaving order to ListViewSorter.
            Dim col1 = New TextAndImageColumn(TextAndImageType.Groups)
            col1.Image = My.Resources.arrow_new_down2
            col1.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            col1.DefaultCellStyle.SelectionBackColor = Color.FromArgb(238, 244, 253)
            col1.DefaultCellStyle.SelectionForeColor = Color.FromArgb(31, 41, 55)
            col1.ReadOnly = True
            col1.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            col1.SortMode = DataGridViewColumnSortMode.Programmatic

            dgvGUsers.Columns.Insert(0, col1)

            dgvGroupusers.CellBorderStyle = DataGridViewCellBorderStyle.None
            dgvGroupusers.ShowCellToolTips = False

            MouseWheelRedirector.Attach(dgvGroupusers)
            dgvGroupusers.AllowUserToAddRows = False

            ' Same column settings for the selected grid, so moved rows find the same cell type on
            ' either side.
            Dim col2 = New TextAndImageColumn(TextAndImageType.Groups)
            col2.Image = My.Resources.arrow_new_down2
            col2.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            col2.DefaultCellStyle.SelectionBackColor = Color.FromArgb(238, 244, 253)
            col2.DefaultCellStyle.SelectionForeColor = Color.FromArgb(31, 41, 55)
            col2.ReadOnly = True
            col2.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            col2.SortMode = DataGridViewColumnSortMode.Programmatic

            dgvGroupusers.Columns.Insert(0, col2)

            ' Wires the two search boxes to filtering and to Down and Enter handling.
            AddHandlers()

            Dim users = UserCollection.GetUsers().ToList()
            Dim groups = GroupCollection.GetGroups().ToList()

            _currentUser = UserServices.GetCurrentUser()

            HideMinMaxButton()

            ' region chat rooms
            If _chattroom = True Then

                ' Room mode lists users that CheckHideUser does not hide, leaving out the client
                ' itself because LoadCurrentUserName adds it to the selected grid.
                For Each usr In users
                    If CheckHideUser(usr.UserId, usr.Groupname) OrElse ExClient.Client().UserId = usr.UserId Then
                        Continue For
                    End If

                    Dim lastIndex As Integer

                    ' The row count before Add is the index the new row receives, so the cell
                    ' set-up below targets that row.
                    lastIndex = dgvGUsers.Rows.Count
                    Dim val = {usr.Name}
                    dgvGUsers.Rows.Add(val)
                    dgvGUsers.Rows(lastIndex).Height = 20
                    dgvGUsers.RowTemplate.Height = 20
                    dgvGUsers.Item(0, lastIndex).ReadOnly = True

                    With CType(dgvGUsers.Item(0, lastIndex), GroupsTextAndImageCell)
                        .Image = GetStatusImage(usr)
                        .UserId = Modcommon.UserID(usr.Key)
                        .status = usr.UserStatus
                        .Tag = "U"
                    End With

                Next

                ' Called after the available rows are added and before EditChatRoom, so the
                ' current user takes row 0 of the selected grid.
                LoadCurrentUserName()

                ' A non-blank edit name means an existing room: its key is read first so
                ' EditChatRoom and the later presence and IQ address that room.
                If Not _editroomname Is Nothing AndAlso Not _editroomname.Trim.Equals("") Then
                    Dim cr = Modcommon.OMDB.GetChatRoom(_chatroomid)

                    If Not cr Is Nothing Then
                        _roomKey = cr.GetRoomKey
                    End If

                    EditChatRoom()
                End If

                ' Sorting happens after EditChatRoom so rows moved across by it are ordered too;
                ' the early Exit skips the focus code at LabelOutOf404.
                dgvGUsers.Sort(New ListViewSorter)
                dgvGroupusers.Sort(New ListViewSorter)

                txtCusGroup.Focus()

                Exit Sub

            End If

            ' region custom groups
            If _cgroups = True Then
                ' Custom groups hide the add-all and remove-all labels and put users into the
                ' available grid; EditCusGroup moves the members across later.
                lblAddAllUsers.Visible = False
                lblRemoveAllUsers.Visible = False

                For Each usr In users
                    ' The current user is excluded by UserId, before the hide check.
                    If _currentUser.UserId = usr.UserId OrElse CheckHideUser(usr.UserId, usr.Groupname) Then
                        Continue For
                    End If

                    Dim lastIndex As Integer

                    lastIndex = dgvGUsers.Rows.Count
                    Dim val = {usr.Name}
                    dgvGUsers.Rows.Add(val)
                    dgvGUsers.Rows(lastIndex).Height = 20

                    dgvGUsers.RowTemplate.Height = 20
                    dgvGUsers.Item(0, lastIndex).ReadOnly = True

                    With CType(dgvGUsers.Item(0, lastIndex), GroupsTextAndImageCell)
                        .Image = GetStatusImage(usr)
                        .UserId = Modcommon.UserID(usr.Key)
                        .status = usr.UserStatus
                        .Tag = "U"
                    End With

                Next

                ' Skips the picker block and joins the shared focus code.
                GoTo LabelOutOf404

            End If

            'region async messaging
            lblAddAllUsers.Visible = True
            lblRemoveAllUsers.Visible = True

            Dim fChat As ChatMaster
            Dim fExtend As ExtendsChatArgs

            ' Picker mode looks up the group chat form for _chattkey and its ExtendsChatArgs; both
            ' stay Nothing when no such form exists.
            If ICHAT_TABS.IsGroupChatFormExsits(_chattkey) Then
                fChat = ICHAT_TABS.GetGroupChatForm(_chattkey)
                fExtend = ICHAT_TABS.GetExtendsArg(fChat, _chattkey)
            End If

            ' Users that pass the hide check are sorted into the two grids by chat membership.
            For Each usr In users
                If CheckHideUser(usr.UserId, usr.Groupname) = True Then
                    Continue For
                End If

                Dim lastIndex As Integer
                Dim val As String()
                Dim dRow As GroupsTextAndImageCell

                ' A negative index means the user is not in the chat and belongs in the available
                ' grid; otherwise the user is a member and goes to the selected grid.
                Dim idx = ICHAT_TABS.FindGroupUserIndex(fChat, fExtend, usr.Name)

                ' Once HaveManagerRightsForAll returns True, _removeuser stays True for the
                ' remaining users and for the rest of the form's life, so members become
                ' removable.
                If HaveManagerRightsForAll(fExtend) Then
                    _removeuser = True
                End If

                If idx < 0 Then

                    ' With _addofflineuseringc False, non-members who are offline, or mobile while
                    ' DISPLAY_MOBILE_STATUS_ONLINE is False, are left out; members in the selected
                    ' grid are listed regardless of status.
                    If _addofflineuseringc = False AndAlso (usr.UserStatus = UserStatus.Offline OrElse (DISPLAY_MOBILE_STATUS_ONLINE = False AndAlso usr.UserStatus = UserStatus.Mobile)) Then
                        Continue For
                    End If

                    lastIndex = dgvGUsers.Rows.Count
                    val = {usr.Name}
                    dgvGUsers.Rows.Add(val)
                    dgvGUsers.Rows(lastIndex).Height = 20

                    dgvGUsers.RowTemplate.Height = 20
                    dgvGUsers.Item(0, lastIndex).ReadOnly = True

                    dRow = CType(dgvGUsers.Item(0, lastIndex), GroupsTextAndImageCell)
                    dRow.Image = GetStatusImage(usr)
                    dRow.UserId = Modcommon.UserID(usr.Key)
                    dRow.status = usr.UserStatus
                    dRow.Tag = "U"

                Else

                    lastIndex = dgvGroupusers.Rows.Count
                    val = {usr.Name}
                    dgvGroupusers.Rows.Add(val)
                    dgvGroupusers.Rows(lastIndex).Height = 20

                    dgvGroupusers.RowTemplate.Height = 20
                    dgvGroupusers.Item(0, lastIndex).ReadOnly = True

                    dRow = CType(dgvGroupusers.Item(0, lastIndex), GroupsTextAndImageCell)
                    dRow.Image = GetStatusImage(usr)
                    dRow.UserId = Modcommon.UserID(usr.Key)
                    dRow.status = usr.UserStatus
                    ' RemoveGCUser decides whether MoveItemsToUsers and MoveAllItemsToUsers may
                    ' move this member back, and whether RenderCellText greys it out.
                    dRow.RemoveGCUser = _removeuser

                    ' The client's own row is not removable, whatever _removeuser is.
                    If ExClient.Client().UserId = usr.UserId Then
                        dRow.RemoveGCUser = False
                    End If

                    ' Tag "U" marks a user row for ListViewSorter and RenderCellText.
                    dRow.Tag = "U"

                End If

            Next

            dgvGUsers.Sort(New ListViewSorter)
            dgvGroupusers.Sort(New ListViewSorter)
            txtCusGroup.Focus()

' Shared end for group and picker modes: the picker has its top panel hidden, so focus goes to the
' available-user search box instead of the name box.
LabelOutOf404:


            If pnlTop.Visible = False Then
                txtSearchAvailableUser.Focus()
            Else
                txtCusGroup.Focus()
            End If

            ' Clears the selection so no member starts highlighted.
            dgvGroupusers.ClearSelection()


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Connects both search boxes to filtering on text change and to key handlers that move into
    ''' the grids.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler txtSearchAvailableUser.TBox.TextChanged, AddressOf txtSearchAvailableUser_TextChanged
            AddHandler txtSearchSelectedUser.TBox.TextChanged, AddressOf txtSearchSelectedUser_TextChanged

            AddHandler txtSearchAvailableUser.TBox.KeyUp, AddressOf OnSearchUserKeyUp
            AddHandler txtSearchAvailableUser.TBox.KeyPress, AddressOf OnSearchUserKeyPress
            AddHandler txtSearchSelectedUser.TBox.KeyUp, AddressOf OnSearchUserKeyUp
            AddHandler txtSearchSelectedUser.TBox.KeyPress, AddressOf OnSearchUserKeyPress
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the name-box handler and the search handlers listed here before the form is
    ''' disposed.
    ''' </summary>
    Private Sub RemoveHandlers()
        Try

            RemoveHandler txtCusGroup.TBox.KeyDown, AddressOf txtCusGroup_KeyDown

            RemoveHandler txtSearchAvailableUser.TBox.TextChanged, AddressOf txtSearchAvailableUser_TextChanged
            RemoveHandler txtSearchSelectedUser.TBox.TextChanged, AddressOf txtSearchSelectedUser_TextChanged

            RemoveHandler txtSearchAvailableUser.TBox.KeyUp, AddressOf OnSearchUserKeyUp
            RemoveHandler txtSearchAvailableUser.TBox.KeyPress, AddressOf OnSearchUserKeyPress

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the selected available rows into the selected grid as the same row objects, so cell
    ''' data such as UserId and role travel with them.
    ''' </summary>
    Private Sub MoveItemsToGroupUsers()
        Try

            ' SelectedRows hands back a collection that the loop reads once, so removing rows
            ' inside the loop does not disturb it.
            For Each itm As DataGridViewRow In dgvGUsers.SelectedRows
                ' deselected while still in its grid (Mono refuses it on a removed row)
                itm.Selected = False
                dgvGUsers.Rows.Remove(itm)
                dgvGroupusers.Rows.Add(itm)

                ' In picker mode, adding a name back cancels a removal recorded earlier in
                ' usersList.
                If _cgroups = False AndAlso _chattroom = False Then
                    ' After Add, itm.Index refers to the row's position in the selected grid.
                    Dim gtic = CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell)
                    If usersList.Contains(gtic.Value) Then
                        usersList.Remove(gtic.Value)
                    End If
                End If

                ' New room members start as plain members, "M".
                If _chattroom Then
                    SetRoleToListItem(itm.Index, "M")
                End If
            Next

            ' Invalidate repaints the custom-drawn text and icons of the moved rows.
            dgvGroupusers.Invalidate()
            dgvGroupusers.ClearSelection()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves selected rows back to the available grid, subject to per-mode rules checked before the
    ''' row is removed.
    ''' </summary>
    Private Sub MoveItemsToUsers()
        Try

            For Each itm As DataGridViewRow In dgvGroupusers.SelectedRows

                ' Looked up through itm.Index while the row is still in the selected grid.
                Dim gtic = CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell)

                If _chattroom Then
                    ' The room's current user cannot be moved out; a message is shown and the row
                    ' stays.
                    If gtic.UserId = ExClient.Client().UserId Then
                        MsgBox(ChangeLanguageForText("Unable to move current user!"))
                        Continue For
                    End If
                End If

                ' In picker mode a row moves only when RemoveGCUser is True; rooms and custom
                ' groups move a row once it has passed the check above.
                If Not (_chattroom OrElse _cgroups OrElse gtic.RemoveGCUser) Then
                    Continue For
                End If
                ' The row is removed before Add because a DataGridViewRow can belong to one grid
                ' at a time.
                dgvGroupusers.Rows.RemoveAt(itm.Index)

                ' Picker mode records the name as a pending removal, keyed by the name itself so a
                ' second move does not add it twice.
                If _chattroom = False AndAlso _cgroups = False Then
                    If Not usersList.Contains(gtic.Value) Then
                        usersList.Add(gtic.Value, gtic.Value)
                    End If
                End If

                ' After Add, itm.Index is the row's position in the available grid, used for the
                ' role reset.
                dgvGUsers.Rows.Add(itm)

                ' Rows returning to the available grid are reset to "M", so adding them again
                ' later starts them as members.
                If _chattroom Then
                    SetRoleToListItem(dgvGUsers, itm.Index, "M")
                End If

            Next

            dgvGroupusers.ClearSelection()

            ' Room and group modes reselect the first remaining member so the keyboard handlers
            ' have a selected row.
            If dgvGroupusers.Rows.Count > 0 Then
                If _cgroups = True OrElse _chattroom = True Then
                    dgvGroupusers.Rows(0).Selected = True
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves visible rows of the selected grid back, walking from the last index to the first so
    ''' RemoveAt does not shift rows not yet visited.
    ''' </summary>
    Private Sub MoveAllItemsToUsers()

        Try

            For i As Integer = dgvGroupusers.Rows.Count - 1 To 0 Step -1
                ' Each row has its own Try, so a failing row is logged and the loop goes on to the
                ' next.
                Try

                    Dim gt = CType(dgvGroupusers.Item(0, i), GroupsTextAndImageCell)

                    ' Same rules as MoveItemsToUsers: the room's current user stays, and picker
                    ' rows need RemoveGCUser.
                    If _chattroom AndAlso gt.UserId = ExClient.Client().UserId Then
                        Continue For
                    End If

                    If _chattroom = False AndAlso _cgroups = False AndAlso gt.RemoveGCUser = False Then
                        Continue For
                    End If

                    ' The owning row object is moved, keeping its cell data.
                    Dim dRow As DataGridViewRow = dgvGroupusers.Item(0, i).OwningRow

                    ' Rows hidden by the search filter stay, so the label acts on the filtered
                    ' list.
                    If dRow.Visible = False Then Continue For

                    dgvGroupusers.Rows.RemoveAt(i)

                    If _chattroom = False AndAlso _cgroups = False Then
                        If Not usersList.Contains(gt.Value) Then
                            usersList.Add(gt.Value, gt.Value)
                        End If
                    End If

                    dgvGUsers.Rows.Add(dRow)

                    If _chattroom Then
                        SetRoleToListItem(dgvGUsers, dRow.Index, "M")
                    End If

                Catch ex As Exception
                    LogData("MoveAllItemsToUsers-Inner", ex)
                End Try
            Next

            dgvGroupusers.ClearSelection()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        MoveItemsToGroupUsers()
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        MoveItemsToUsers()
    End Sub

    ''' <summary>
    ''' True when GroupCollection has a group with this name, or when a GroupItem on the settings
    ''' screen has exactly this CustomGroupName and is not _grpEdit. Editing "Sales" and keeping the
    ''' name gives False from the settings loop, unless GroupCollection already holds "Sales".
    ''' </summary>
    Private Function GroupsExists(ByVal gname As String) As Boolean

        Dim fSetting As frmSettings = frmMain.GetSettingsScreen()

        Dim g As GroupInfo

        ' A group known to GroupCollection counts as existing even when it is the one being
        ' edited.
        g = GroupCollection.GetGroup(gname)

        If Not g Is Nothing Then
            Return True
        End If

        If Not fSetting Is Nothing Then

            For Each ctrl As Control In fSetting.flpCustomGroup.Controls
                If TypeOf ctrl Is GroupItem Then
                    Dim gitem = CType(ctrl, GroupItem)
                    If gitem.GroupData.CustomGroupName.Equals(gname) Then
                        If Not _grpEdit Is Nothing Then
                            If gitem.Equals(_grpEdit) Then
                                Return False
                            End If
                        End If
                        Return True
                    End If
                End If
            Next
        End If

        Return False

    End Function

    ''' <summary>
    ''' Delegates to OMDB.CheckChatRoom; gid is -1 for a new room and the room's own id when
    ''' editing.
    ''' </summary>
    Private Function ChatRoomExists(ByVal gname As String, Optional ByVal gid As Integer = -1) As Boolean

        Dim exists = Modcommon.OMDB.CheckChatRoom(gname, gid)

        If exists = True Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Checks run in this order: blank name, duplicate name, empty member list; the first failure
    ''' shows a message and stops. CreateRoom then finishes asynchronously through PresenceCallback
    ''' and SubmitChatRoomFormResult.
    ''' </summary>
    Private Sub SaveChatRoom()

        Try

            If txtCusGroup.TBox.Text.Trim().Equals("") Then
                MsgBox(Modcommon.ChangeLanguageForText("Please enter chat room name"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                txtCusGroup.Focus()
                Exit Sub
            End If

            ' A blank _editroomname means a new room, so the name is checked with no id; when
            ' editing, _chatroomid goes with it.
            If _editroomname.Trim.Equals("") Then
                If ChatRoomExists(txtCusGroup.TBox.Text) Then
                    MsgBox(Modcommon.ChangeLanguageForText("Chat Room already exists in server"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                    txtCusGroup.Focus()
                    Exit Sub
                End If

            Else
                If ChatRoomExists(txtCusGroup.TBox.Text, _chatroomid) Then
                    MsgBox(Modcommon.ChangeLanguageForText("Chat Room already exists in server"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                    txtCusGroup.Focus()
                    Exit Sub
                End If
            End If

            If dgvGroupusers.Rows.Count = 0 Then
                MsgBox(Modcommon.ChangeLanguageForText("Please select users"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                Exit Sub
            End If

            ' CreateRoom returns before the server answers; the form stays open until
            ' SubmitChatRoomFormResult closes it.
            CreateRoom()


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs after the room is saved, so _roomKey names a stored room. pctPhoto.Tag "1" means a new
    ''' photo was picked through frmPhoto and "2" means it was cleared.
    ''' </summary>
    Private Sub SaveChatRoomPhoto()

        Try

            Dim pKey As String

            ' A Nothing Tag means the photo was neither picked nor cleared, so the method does
            ' nothing.
            If Not pctPhoto.Tag Is Nothing Then
                If Not String.IsNullOrEmpty(pctPhoto.Tag) Then
                    ' The previous photo key is read before the database is updated, so
                    ' Actions.DeleteRoomPhoto at the end can remove the old files.
                    pKey = OMDB.GetChatRoomPhoto(_roomKey)

                    If Not pKey Is Nothing AndAlso Not pKey.Equals("") Then
                        Dim oldProfileFilePath = System.IO.Path.Combine(CHATROOM_PHOTO_PATH, pKey)
                        Dim oldBigFilePath = System.IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, pKey)

                    End If
                End If

                ' Temporary image written by OnSetImage; it is the source for the resized copies
                ' and is deleted at the end.
                Dim newFilePath = System.IO.Path.Combine(CHATROOM_PHOTO_PATH, "ChatroomPhoto.jpg")

                If pctPhoto.Tag = "1" Then
                    ' Example: user 42 saving on 5 March 2024 at 3:07:09 PM gives "C4220240305150709.jpg".
                    ' "HH" is the 24-hour clock.
                    Dim fileName = String.Format("C{0}{1}.jpg", ExClient.Client().UserId, Now.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture))
                    _photoKey = fileName

                    ' The chosen image is resized to PROFILE_BIG_SIZE into the big folder, then
                    ' that big copy is resized to PROFILE_SIZE into CHATROOM_PHOTO_PATH; files of
                    ' the same name are deleted first.
                    Dim FilePath = System.IO.Path.Combine(CHATROOM_PHOTO_BIG_PATH, fileName)
                    DeleteFile(FilePath)
                    OM.Common.ImageHelper.Resize(newFilePath, PROFILE_BIG_SIZE, PROFILE_BIG_SIZE, FilePath, False)

                    Dim smallPath = System.IO.Path.Combine(CHATROOM_PHOTO_PATH, fileName)
                    DeleteFile(smallPath)
                    OM.Common.ImageHelper.Resize(FilePath, PROFILE_SIZE, PROFILE_SIZE, smallPath, False)

                    ' RoomProfileHelper.SaveRoomSmallPhoto returns the image raised with
                    ' RaiseSetRoomPhoto, and the path combined here is passed alongside it.
                    Dim bigPath = System.IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, fileName)
                    DeleteFile(bigPath)
                    Dim simg As Image
                    simg = RoomProfileHelper.SaveRoomSmallPhoto(fileName)

                    ' The new file name becomes the room's photo key, then the change is announced
                    ' and the big copy is sent with SendProfileAsFile.
                    OMDB.UpdateChatRoomPhoto(_roomKey, fileName)
                    EventHandlers.RaiseSetRoomPhoto(_roomKey, simg, bigPath)

                    RoomProfileHelper.SendProfileAsFile(_roomKey, FilePath)

                ElseIf pctPhoto.Tag = "2" Then
                    Dim r = RecentCollection.GetRecent(_roomKey)
                    If Not r Is Nothing Then
                        r.cellImg = My.Resources.c_hash
                    End If

                    OMDB.UpdateChatRoomPhoto(_roomKey, String.Empty)
                    EventHandlers.RaiseSetRoomPhoto(_roomKey, Nothing, HtmlHelper.EmbedImageToSourcePath(My.Resources.c_hash, "c_hash.png"))
                End If

                ' The temporary ChatroomPhoto.jpg is deleted after either branch.
                DeleteFile(newFilePath)

                Actions.DeleteRoomPhoto(pKey)
            End If

        Catch ex As Exception
            LogData("SaveChatRoomPhoto", ex)
        End Try


    End Sub

    ''' <summary>
    ''' Save custom groups
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveGroup()

        Try

            Dim fSetting As frmSettings = frmMain.GetSettingsScreen()
            Dim uList As String

            ' The name must be non-blank and the selected grid non-empty before anything is sent.
            If txtCusGroup.TBox.Text.Trim().Equals("") Then
                MsgBox(Modcommon.ChangeLanguageForText("Please enter chat group name"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                txtCusGroup.Focus()
                Exit Sub
            End If

            If dgvGroupusers.Rows.Count = 0 Then
                MsgBox(Modcommon.ChangeLanguageForText("Please select users"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                Exit Sub
            End If

            ' Builds the member list: rows with UserId 0 contribute their trimmed name, other rows
            ' their numeric id, so ids 12 and 7 plus "Guest" give "12|7|Guest|".
            For Each itm As DataGridViewRow In dgvGroupusers.Rows
                'we have added non users with userid 0

                If CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell).UserId = 0 Then
                    uList = uList & CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell).Value.trim() & "|"
                Else
                    uList = uList & CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell).UserId & "|"
                End If

            Next

            ' Drops the trailing "|", turning "12|7|Guest|" into "12|7|Guest"; the row check above
            ' means the string is not empty here.
            uList = Mid(uList, 1, Len(uList) - 1)

            ' The save label stays disabled until AddCustomGroupResponseFromServer hides the
            ' spinner.
            ShowLoadPic()

            ' _editID is set by EditCusGroup; above 0 it edits that group, otherwise a new group
            ' is created.
            If _editID > 0 Then
                EditCustomGroupInDB(txtCusGroup.TBox.Text, uList, _editID)
            Else
                AddCustomGroupToDB(txtCusGroup.TBox.Text, uList)
            End If


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Linear search of a ListView for an item whose text equals str exactly; returns Nothing when
    ''' none matches or on an exception.
    ''' </summary>
    Private Function FinditemInListview(ByVal lsv As ListView, ByVal str As String) As ListViewItem

        Try

            For Each itm As ListViewItem In lsv.Items
                If itm.Text.Equals(str) Then
                    Return itm
                End If
            Next

            Return Nothing

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes the room to the local database and its members as "id|role;" pairs, current user
    ''' first. For user 5 as owner with members 9 (A) and 14 (M) the string becomes "5|O;9|A;14|M".
    ''' Returns the ChatRoom object passed to AddChatRoom.
    ''' </summary>
    Private Function AddChatRoomToDB(ByVal cgroupname As String) As OM.OMDB.DTO.ChatRoom

        Try

            Dim cr As New OM.OMDB.DTO.ChatRoom
            Dim sbRoom As New System.Text.StringBuilder
            Dim notify As Boolean = True
            Dim leaveroom As Boolean = True
            Dim adminonlychat As Boolean = False
            Dim pKey As String = String.Empty

            ' A new room (id 0) makes the current user owner; an existing room keeps the stored
            ' notification, leave and admin-only flags, the photo key and the current user's
            ' stored role, falling back to "O".
            If _chatroomid = 0 Then
                sbRoom.AppendFormat("{0}|{1};", _currentUser.UserId, "O")
            Else
                Dim ecr = Modcommon.OMDB.GetChatRoom(_chatroomid)
                Dim _cu As OM.OMDB.DTO.ChatRoomUser

                If Not ecr Is Nothing Then
                    notify = ecr.ChatRoomNotification
                    leaveroom = ecr.LeaveRoom
                    adminonlychat = ecr.AdminOnlyChat
                    pKey = ecr.PhotoKey
                End If

                _cu = Modcommon.OMDB.GetChatRoomUser(_chatroomid, _currentUser.UserId)
                sbRoom.AppendFormat("{0}|{1};", _currentUser.UserId, If(_cu Is Nothing, "O", _cu.Role))
            End If

            ' The check boxes override the stored flags, so the dialog's state is what gets saved.
            adminonlychat = chkAdminOnlyChat.Checked
            leaveroom = chkLeaveRoom.Checked

            ' ChatRoomKey and NewChatRoomKey both hold _roomKey, and both name fields hold the new
            ' name.
            cr = New OM.OMDB.DTO.ChatRoom With {.ChatRoomID = _chatroomid,
                                      .ChatRoomName = cgroupname,
                                      .ChatRoomKey = _roomKey,
                                      .NewChatRoomName = cgroupname,
                                      .NewChatRoomKey = _roomKey,
                                      .UpdatedDate = Now(),
                                      .ChatRoomNotification = notify,
                                      .LeaveRoom = leaveroom,
                                      .AdminOnlyChat = adminonlychat,
                                      .PhotoKey = pKey
            }

            ' AddChatRoom returns the room id, which replaces 0 for a new room; the grid updates
            ' in SubmitChatRoomFormResult use it.
            _chatroomid = Modcommon.OMDB.AddChatRoom(cr)

            For Each itm As DataGridViewRow In dgvGroupusers.Rows
                ' The current user is skipped by name because it was written first.
                If CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell).Value.Equals(_currentUser.Name) Then
                    Continue For
                End If

                sbRoom.AppendFormat("{0}|{1};", CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell).UserId, CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell).role)
            Next

            ' Removes the final ";" separator.
            If sbRoom.Length > 1 Then sbRoom.Remove(sbRoom.Length - 1, 1)

            ' The member string is stored under the room id returned above.
            Modcommon.OMDB.AddChatRoomUsers(_chatroomid, sbRoom.ToString, False)

            Return cr

        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Raised by SubmitChatRoomFormResult with the saved room id and name after a successful
    ''' configuration result.
    ''' </summary>
    Public Event ChatRoomSaved(ByVal roomId As Integer, ByVal roomName As String)
    ''' <summary>
    ''' Raised by AddCustomGroupResponseFromServer with the group read back by name, its member
    ''' count from the local database and whether _editID marked an edit.
    ''' </summary>
    Public Event GroupSaved(ByVal cGroup As OM.OMDB.DTO.CustomGroup, ByVal memberCount As Integer, ByVal isEdit As Boolean)
    Public Event GroupDeleted(ByVal groupID As Integer)

    ''' <summary>
    ''' Reply handler registered under the message id in AddCustomGroupToServer. An empty body means
    ''' success: the group is looked up by the name still in the text box, GroupSaved is raised,
    ''' favourites may refresh and the form closes. A non-empty body is shown as the error and the
    ''' form stays open.
    ''' </summary>
    Public Sub AddCustomGroupResponseFromServer(ByVal m As protocol.client.Message)
        Try

            ' The spinner is hidden first so the save label works again after an error.
            HideLoadPic()

            If String.IsNullOrEmpty(m.Body) Then

                Dim cgi = Modcommon.OMDB.GetCustomGroupByName(txtCusGroup.TBox.Text)

                If Not cgi Is Nothing Then
                    ' Members are counted from the local table filtered by the group's id.
                    Dim gMembers = Modcommon.OMDB.GetCustomGroupUsers().Where(Function(u) u.CustomGroupID = cgi.CustomGroupID)
                    Dim localMemberCount As Integer = gMembers.Count

                    Dim isEdit As Boolean = If(_editID > 0, True, False)

                    RaiseEvent GroupSaved(cgi, localMemberCount, isEdit)

                End If

                ' Favourite users are redrawn when they are shown and neither RECENT_TAB_SELECTED
                ' nor ALL_USERS_TAB_SELECTED is set.
                If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                    frmUsers.ShowFavouriteUsers(True)
                End If

                Me.Close()

            Else
                MessageBox.Show(Me, m.Body, PRODUCT_NAME)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Splits the "|" list into numeric server user ids and non-numeric local names, each side
    ''' joined by commas, so "12|7|Guest" becomes "12,7" and "Guest".
    ''' </summary>
    Private Sub AddCustomGroupToServer(ByVal serverCustomGroupID As Long, ByVal cGroupName As String, ByVal cUsers As String)

        Try

            Dim msgID As String = OM.Common.Func.GetUniqueAlphaNumericID()

            ToDoDelegateArgTask.Add(msgID, AddressOf AddCustomGroupResponseFromServer)

            Dim serverUsers As New StringBuilder
            Dim localUsers As New StringBuilder

            Dim users = cUsers.Split("|")

            Dim sortOrder As Integer = 0

            For Each usr In users
                ' IsNumeric decides the side: user ids are numeric, stored non-user names are not.
                If IsNumeric(usr) Then
                    serverUsers.AppendFormat("{0},", usr)
                Else
                    localUsers.AppendFormat("{0},", usr)
                End If
            Next

            ' Trailing commas are removed; an empty side stays an empty string.
            If serverUsers.Length > 0 Then serverUsers.Remove(serverUsers.Length - 1, 1)
            If localUsers.Length > 0 Then localUsers.Remove(localUsers.Length - 1, 1)

            ' Edits (server id above 0) keep the sort order captured in EditCusGroup; new groups
            ' send 0.
            If serverCustomGroupID > 0 Then
                sortOrder = sort_order
            End If

            CustomGroupHelper.AddCustomGroupToServer(msgID, serverCustomGroupID, cGroupName, False, serverUsers.ToString, localUsers.ToString, String.Empty, sortOrder)


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' New groups are sent with server id 0.
    ''' </summary>
    Private Sub AddCustomGroupToDB(ByVal cGroupName As String, ByVal cUsers As String)

        Try

            AddCustomGroupToServer(0, cGroupName, cUsers)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Maps the local group id to its server id before sending, so the server edits the existing
    ''' group.
    ''' </summary>
    Private Sub EditCustomGroupInDB(ByVal cGroupName As String, ByVal cUsers As String, ByVal cGroupID As Long)

        Try

            Dim serverCustomGroupID = Modcommon.OMDB.GetServerCustomGroupID(cGroupID)

            AddCustomGroupToServer(serverCustomGroupID, cGroupName, cUsers)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SaveGroup()
    End Sub

    ''' <summary>
    ''' Loads an existing room into the dialog: name, flags and photo, then moves stored members
    ''' from the available grid to the selected grid with their roles, and adds members missing from
    ''' the available grid straight to the selected one.
    ''' </summary>
    Public Sub EditChatRoom()

        Try

            Dim iList As List(Of Long)
            Dim room = Modcommon.OMDB.GetChatRoom(_chatroomid)

            If Not room Is Nothing Then

                ' Nullable locals accept the stored Boolean? flags before defaults are applied.
                Dim adminonlychat As New Boolean?(False)
                Dim leaveroom As New Boolean?(True)
                Dim rcp As String

                _roomKey = room.GetRoomKey
                ' The old name is kept for EditChatRoomsInGrid, which renames the room in the user
                ' list after saving.
                _oldchatroom = room.GetRoomName
                Me.txtCusGroup.TBox.Text = OM.Common.Func.HttpHtmlDecode(room.GetRoomName)

                _isNotificationEnabled = room.ChatRoomNotification

                ' Missing stored flags default to admin-only off, leaving allowed and notification
                ' on.
                adminonlychat = room.AdminOnlyChat
                leaveroom = room.LeaveRoom

                If Not adminonlychat.HasValue Then adminonlychat = New Boolean?(False)
                If Not leaveroom.HasValue Then leaveroom = New Boolean?(True)

                chkAdminOnlyChat.Checked = adminonlychat
                chkLeaveRoom.Checked = leaveroom

                If Not _isNotificationEnabled.HasValue Then _isNotificationEnabled = New Boolean?(True)

                ' The photo shows only when its file exists under CHATROOM_PHOTO_PATH; then
                ' _photoKey is set so pctPhoto_Click can open it.
                rcp = System.IO.Path.Combine(CHATROOM_PHOTO_PATH, room.PhotoKey)
                If IO.File.Exists(rcp) Then
                    _photoKey = room.PhotoKey
                    Me.pctPhoto.Image = OM.Common.Modcommon.ImageFromFile(rcp, False, False)
                End If

            End If

            ' Stored members of the room, matched against the available rows by ServerUserID.
            Dim _cu = Modcommon.OMDB.GetChatRoomUsers(_chatroomid)
            Dim ctr As DataGridViewRow
            Dim croomuser As OM.OMDB.DTO.ChatRoomUser
            iList = New List(Of Long)

            ' Walks backwards so removing row i does not shift rows still to check. A failed
            ' lookup leaves croomuser Nothing, because it is reset after each use, so that row
            ' stays available.
            For i As Integer = dgvGUsers.Rows.Count - 1 To 0 Step -1

                Try
                    croomuser = _cu.Where(Function(u) u.ServerUserID = CType(dgvGUsers.Item(0, i), GroupsTextAndImageCell).UserId).FirstOrDefault()
                Catch ex As Exception
                End Try

                If Not croomuser Is Nothing Then

                    iList.Add(croomuser.ServerUserID)

                    ctr = dgvGUsers.Rows.Item(i)
                    dgvGUsers.Rows.RemoveAt(i)
                    dgvGroupusers.Rows.Add(ctr)

                    ' The stored role is applied after the move, at the row's new index in the
                    ' selected grid.
                    SetRoleToListItem(ctr.Index, croomuser.Role)

                    croomuser = Nothing
                End If

            Next

            ' added non available users
            If iList.Count <> _cu.Count Then
                Dim cru = _cu.Where(Function(u) iList.Contains(u.ServerUserID) = False).ToList()
                Dim lastIndex As Integer

                If Not cru Is Nothing Then

                    For Each usr In cru

                        If usr.ServerUserID = ExClient.Client().UserId Then
                            Continue For
                        End If

                        ' lastIndex is taken before the Add, giving the new row's index.
                        lastIndex = dgvGroupusers.Rows.Count
                        Dim uu = UserCollection.GetUser(usr.ServerUserID)

                        If Not uu Is Nothing Then
                            Dim val = {uu.Name}
                            dgvGroupusers.Rows.Add(val)
                            dgvGroupusers.Rows(lastIndex).Height = 20

                            dgvGroupusers.RowTemplate.Height = 20
                            dgvGroupusers.Item(0, lastIndex).ReadOnly = True

                            With CType(dgvGroupusers.Item(0, lastIndex), GroupsTextAndImageCell)
                                .Image = GetStatusImage(uu)
                                .UserId = Modcommon.UserID(uu.Key)
                                .status = uu.UserStatus
                                .Tag = "U"
                            End With

                            SetRoleToListItem(lastIndex, usr.Role)
                        End If

                    Next


                End If

            End If

            Me.BringToFront()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Forwards the edit request raised on this form to the main EditCusGroup overload.
    ''' </summary>
    Private Sub frmCustomGroups_OnEditCusGroup(ByVal customGroupId As Long, ByVal customGroupName As String, ByVal sortorder As Integer) Handles Me.OnEditCusGroup
        Try
            EditCusGroup(customGroupId, customGroupName, sortorder)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Edits the group held in _grpEdit, if set, with sort order 0.
    ''' </summary>
    Public Sub EditCusGroup()
        Try
            If Not _grpEdit Is Nothing Then
                Me._editID = _grpEdit.GroupData.CustomGroupID
                EditCusGroup(Me._editID, _grpEdit.GroupData.CustomGroupName, 0)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Fetches the group's name from the database and edits it with sort order 0.
    ''' </summary>
    Public Sub EditCusGroup(ByVal customGroupId As Long)

        Try

            Dim cus = Modcommon.OMDB.GetCustomGroup(customGroupId)

            EditCusGroup(customGroupId, cus.CustomGroupName, 0)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Finds the settings screen's GroupItem for the id, records the id and name, then moves the
    ''' group's stored members from the available grid to the selected grid.
    ''' </summary>
    Public Sub EditCusGroup(ByVal customGroupId As Long, ByVal customGroupName As String, Optional sortorder As Integer = 0)

        Dim fSetting As frmSettings = frmMain.GetSettingsScreen()

        Try

            Dim uList, uName As String
            Dim cGroupUsers As List(Of OM.OMDB.DTO.CustomGroupUser)

            'this is needed to show who created the group
            If Not fSetting Is Nothing Then

                ' Cleared first so a group not found on the settings screen leaves _grpEdit
                ' Nothing.
                _grpEdit = Nothing

                For Each ctrl As Control In fSetting.flpCustomGroup.Controls
                    If TypeOf ctrl Is GroupItem Then
                        Dim gitem = CType(ctrl, GroupItem)
                        If gitem.GroupData.CustomGroupID = customGroupId Then
                            _grpEdit = gitem
                            Exit For
                        End If
                    End If
                Next
            End If

            Me._editID = customGroupId
            Me.txtCusGroup.TBox.Text = customGroupName

            cGroupUsers = Modcommon.OMDB.GetCustomGroupUsers(CInt(customGroupId))

            ' Members with a GroupName are non-users stored by name; the rest are stored by server
            ' user id.
            For Each usr In cGroupUsers
                If String.IsNullOrEmpty(usr.GroupName) Then
                    uList = uList & usr.ServerUserID & "|"
                Else
                    uList = uList & usr.GroupName & "|"
                End If
            Next

            ' Kept so AddCustomGroupToServer resends the same order when this group is saved.
            sort_order = sortorder

            ' Wrapping in "|" lets every entry be matched as "|entry|". Members 12, 7 and "Guest"
            ' give "|12|7|Guest||", which the Replace turns into "|12|7|Guest|".
            uName = String.Format("|{0}|", uList)
            uName = uName.Replace("||", "|")

            ' Walks backwards because rows are removed as they match; a row matches on its UserId
            ' or its trimmed display name.
            Dim counter As Short = dgvGUsers.Rows.Count - 1

            For i As Short = counter To 0 Step -1
                If uName.Contains(String.Format("|{0}|", CType(dgvGUsers.Item(0, i), GroupsTextAndImageCell).UserId)) OrElse uName.Contains(String.Format("|{0}|", CType(dgvGUsers.Item(0, i), GroupsTextAndImageCell).Value.trim())) Then

                    Dim itm As DataGridViewRow = dgvGUsers.Rows.Item(i)

                    dgvGUsers.Rows.RemoveAt(i)
                    dgvGroupusers.Rows.Add(itm)

                End If
            Next

            ' Only the selected grid is re-sorted; removing rows leaves the available grid in
            ' order.
            dgvGroupusers.Sort(New ListViewSorter)
            Me.BringToFront()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub lblSaveSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSaveSettings.Click
        ' Room mode saves a room; otherwise SaveGroup runs.
        If _chattroom Then
            SaveChatRoom()
        Else
            SaveGroup()
        End If
    End Sub

    ''' <summary>
    ''' In picker mode this label is Ok: selected rows not yet in the chat are invited, then names
    ''' in usersList are removed. The form closes whether or not this succeeds, since exceptions
    ''' here are swallowed.
    ''' </summary>
    Private Sub lblCancelSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCancelSettings.Click

        Dim fChat As ChatMaster
        Dim fExtend As ExtendsChatArgs

        Try

            If _cgroups = False AndAlso _chattroom = False Then

                fChat = ICHAT_TABS.GetGroupChatForm(_chattkey)
                fExtend = ICHAT_TABS.GetExtendsArg(fChat, _chattkey)

                For Each itm As DataGridViewRow In dgvGroupusers.Rows
                    ' its important otherwise when adding non users everytime cancel is clicked extra users gets added
                    Dim uu = UserCollection.GetUser(CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell).UserId)

                    ' Users already in the chat, found by name, are not invited again.
                    Dim index = ICHAT_TABS.FindGroupUserIndex(fChat, fExtend, uu.Name)
                    If index < 0 Then
                        ExtendsGroupChat.InviteUser(fChat, fExtend, UserCollection.GetUser(CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell).UserId).JKey, False)
                    End If


                Next

                If usersList.Count > 0 Then
                    ' VB Collection indexes start at 1, so the loop runs from Count down to 1.
                    For i As Integer = usersList.Count To 1 Step -1
                        ExtendsGroupChat.RemoveUser(fChat, fExtend, usersList.Item(i).ToString)
                    Next
                End If

            End If

        Catch ex As Exception
        End Try


        Me.Close()

    End Sub

    ''' <summary>
    ''' Promotes the selected room members to admin "A"; SubmitChatRoomForm lists them under room
    ''' admins.
    ''' </summary>
    Private Sub mnuAdmin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAdmin.Click


        For Each itm As DataGridViewRow In dgvGroupusers.SelectedRows
            SetRoleToListItem(itm.Index, "A")
        Next

    End Sub

    ''' <summary>
    ''' Sets the role on the row's cell and refreshes the grid so RenderCellText redraws it, bold
    ''' for roles other than "M" in room mode.
    ''' </summary>
    Private Sub SetRoleToListItem(ByVal dgv As DataGridView, ByVal row As Integer, ByVal role As String)

        CType(dgv.Item(0, row), GroupsTextAndImageCell).role = role
        dgv.Refresh()

    End Sub

    Private Sub SetRoleToListItem(ByVal row As Integer, ByVal role As String)
        SetRoleToListItem(dgvGroupusers, row, role)
    End Sub

    ''' <summary>
    ''' Sets selected rows to member "M", an owner row included, since the menu offering this is
    ''' shown for "O" as well.
    ''' </summary>
    Private Sub mnuremoveadmin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuremoveadmin.Click

        For Each itm As DataGridViewRow In dgvGroupusers.SelectedRows
            SetRoleToListItem(itm.Index, "M")
        Next

    End Sub

    Private Sub lblAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAdd.Click
        Try
            MoveSelectedUsers(dgvGUsers)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sorting after the move keeps group rows first and names in order.
    ''' </summary>
    Private Sub MoveSelectedUsersToSelectedList()

        Try

            MoveItemsToGroupUsers()
            dgvGroupusers.Sort(New ListViewSorter)
            dgvGroupusers.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the selected rows of dgView to the other grid and reselects a row near the first one
    ''' moved. With 5 rows and row 4 selected, 4 rows remain, so idx 4 drops to 3 and the new last
    ''' row is selected; with no selection idx stays 0.
    ''' </summary>
    Private Sub MoveSelectedUsers(ByVal dgView As DataGridView)
        Try

            Dim idx As Integer

            If dgView.SelectedRows.Count > 0 Then
                idx = dgView.SelectedRows(0).Index
            End If

            ' The two grids are told apart by Name.
            If dgView.Name = dgvGroupusers.Name Then
                MoveSelectedUsersToUnSelectedList()
            Else
                MoveSelectedUsersToSelectedList()
            End If

            ' An index past the new end moves back one; a negative one becomes 0.
            If idx >= dgView.RowCount Then
                idx -= 1
            End If

            If idx < 0 Then idx = 0

            ' An emptied grid gets no selection.
            If idx < dgView.RowCount Then
                dgView.ClearSelection()
                dgView.Item(0, idx).Selected = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub MoveSelectedUsersToUnSelectedList()

        Try

            MoveItemsToUsers()
            dgvGUsers.Sort(New ListViewSorter)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves visible user rows to the selected grid, walking backwards so removals do not shift
    ''' rows still to visit.
    ''' </summary>
    Private Sub MoveAllItemsToGroupUsers()

        Try

            Dim dRow As DataGridViewRow

            For i As Integer = dgvGUsers.Rows.Count - 1 To 0 Step -1
                Dim gt = CType(dgvGUsers.Item(0, i), GroupsTextAndImageCell)
                ' Rows tagged "G" are group rows and stay in the available grid.
                If gt.Tag = "G" Then Continue For

                dRow = dgvGUsers.Item(0, i).OwningRow
                ' Rows hidden by the search filter stay, so the label acts on the filtered list.
                If dRow.Visible = False Then Continue For
                ' deselected while still in its grid (Mono refuses it on a removed row)
                dRow.Selected = False
                dgvGUsers.Rows.Remove(dRow)
                dgvGroupusers.Rows.Add(dRow)

                If _cgroups = False AndAlso _chattroom = False Then
                    If usersList.Contains(gt.Value) Then
                        usersList.Remove(gt.Value)
                    End If
                End If

                If _chattroom Then
                    SetRoleToListItem(dRow.Index, "M")
                End If
            Next

            dgvGroupusers.Invalidate()
            dgvGroupusers.ClearSelection()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblRemove.Click
        Try
            MoveSelectedUsers(dgvGroupusers)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Joins or creates the room by sending a presence to its address. An existing room uses the
    ''' stored key; a new one gets a key from CreateRoomKey, whose bare form is stored in _roomKey.
    ''' The resource is the client's display name.
    ''' </summary>
    Private Sub CreateRoom()

        Try

            Dim p As Presence
            Dim rJid As Jid
            p = New Presence()
            ' A fresh id lets PresenceGrabber route the reply.
            p.Id = Id.GetNextId()

            If _chatroomid > 0 Then
                rJid = New Jid(_roomKey)
            Else
                rJid = CreateRoomKey()
                _roomKey = rJid.Bare
            End If

            rJid.Resource = ExClient.Client().Displayname

            p.To = rJid
            ' The chatroom and chatroomname attributes and the MUC x child go with the presence;
            ' the name is the text box value.
            p.SetAttribute("chatroom", "1")
            p.SetAttribute("chatroomname", txtCusGroup.TBox.Text)
            p.AddChild(New OM.Packet.protocol.Element("x") With {.Namespace = "http://jabber.org/protocol/muc"})

            ShowLoadPic()

            ' The callback is registered under the presence id before sending, so the reply is
            ' routed to PresenceCallback.
            ExClient.Client().PresenceGrabber.Add(p.Id, AddressOf PresenceCallback, Nothing)
            ExClient.Client().Send(p)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Handles the room presence reply. An error element is reported as a duplicate room and the
    ''' spinner is hidden; otherwise the configuration form is submitted.
    ''' </summary>
    Private Sub PresenceCallback(ByVal sender As Object, ByVal pres As protocol.client.Presence, ByVal data As Object)

        Try

            ' Replies can arrive off the form's thread; BeginInvoke re-enters this method on it
            ' and the first call returns.
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() PresenceCallback(sender, pres, data)))
                Exit Sub
            End If
            pres.SetAttribute("received", "1")
            ' The grabber entry is removed so later presences with this id are not routed here.
            ExClient.Client().PresenceGrabber.Remove(pres.Id)

            Dim err As protocol.Element

            err = pres.SelectSingleElement("error")

            If Not err Is Nothing Then
                HideLoadPic()
                MessageBox.Show(Me, Modcommon.ChangeLanguageForText("Chat Room already exists in server"), PRODUCT_NAME)
            Else
                SubmitChatRoomForm()
            End If


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Signature used to re-invoke SubmitChatRoomFormResult on the form's thread.
    ''' </summary>
    Public Delegate Sub DelegateSubmitChatRoomForm(ByVal sender As Object, ByVal pres As protocol.client.IQ, ByVal data As Object)

    ''' <summary>
    ''' Handles the configuration IQ reply on the form's thread. On a result it saves the room
    ''' locally, updates frmUsers, raises ChatRoomSaved, saves the photo and closes; other reply
    ''' types leave the form open with the spinner hidden.
    ''' </summary>
    Private Sub SubmitChatRoomFormResult(ByVal sender As Object, ByVal iq As protocol.client.IQ, ByVal data As Object)
        Dim cr As OM.OMDB.DTO.ChatRoom
        Try

            If Me.InvokeRequired Then
                Me.BeginInvoke(New DelegateSubmitChatRoomForm(AddressOf SubmitChatRoomFormResult), New Object() {sender, iq, data})
                Exit Sub
            End If

            ' The settings screen, when open, refreshes its item for this room id.
            Dim fSetting As frmSettings = frmMain.GetSettingsScreen()

            If Not fSetting Is Nothing Then
                fSetting.RefreshChatRoomItem(_chatroomid)
            End If

            HideLoadPic()

            If iq.Type = IqType.result Then

                ' _chatroomid above 0 is an edit: the user-list entry is renamed from
                ' _oldchatroom, with the current user's stored role.
                If _chatroomid > 0 Then
                    cr = AddChatRoomToDB(txtCusGroup.TBox.Text)
                    ChatRoom.SetAdminOnlyChatToXArg(_roomKey, cr.AdminOnlyChat)

                    Dim cr1 = OMDB.GetChatRoomUser(_chatroomid, _currentUser.UserId)
                    Dim role As String

                    If Not cr1 Is Nothing Then
                        role = cr1.Role
                    End If

                    ' The member count shown is the selected grid's row count, which includes the
                    ' current user.
                    frmUsers.EditChatRoomsInGrid(_roomKey, _oldchatroom, txtCusGroup.TBox.Text, role, dgvGroupusers.Rows.Count.ToString(), True, cr.LeaveRoom, cr.AdminOnlyChat, cr.PhotoKey)
                    frmUsers.UpdateCellValue(_roomKey)

                    ChatRoom.UpdateChatRoomWindow(_roomKey, Nothing)
                Else

                    ' A new room is saved first so _chatroomid holds the new id before
                    ' AddChatRoomsToGrid adds it with owner role "O". The "Chat Rooms" group is
                    ' added to the list when it holds no users yet.
                    cr = AddChatRoomToDB(txtCusGroup.TBox.Text)
                    ChatRoom.SetAdminOnlyChatToXArg(_roomKey, cr.AdminOnlyChat)

                    If GroupCollection.GetGroup("Chat Rooms").UsersListCount = 0 Then
                        frmUsers.AddChatRoomGroup()
                    End If

                    frmUsers.AddChatRoomsToGrid(_roomKey, txtCusGroup.TBox.Text, _chatroomid, "O", dgvGroupusers.Rows.Count.ToString(), True, True, cr.LeaveRoom, False, cr.PhotoKey)
                End If

                RaiseEvent ChatRoomSaved(_chatroomid, txtCusGroup.TBox.Text)

                ' The photo is saved after the room rows exist, because it updates the room found
                ' by _roomKey.
                SaveChatRoomPhoto()

                ChatRoom.ClearChatRoomsInMemory()
                Me.Close()

            End If


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sends a MUC owner configuration form to the room with its name, owner, admins and members,
    ''' and the room flags as attributes.
    ''' </summary>
    Private Sub SubmitChatRoomForm()
        Dim iq As protocol.client.IQ
        Dim x As OM.Packet.protocol.x.Data
        Dim f As Field

        Try

            iq = New protocol.client.IQ

            iq.Id = Id.GetNextId()
            iq.From = Me._currentUser.JKey
            iq.To = New Jid(_roomKey)
            iq.Type = IqType.[set]
            ' The timestamp in UTC format and the three flags travel as attributes; a cleared
            ' photo (Tag "2") also sends an empty pkey.
            iq.SetAttribute("dt", StringHelper.UTCFormatDate(Now()))
            iq.SetAttribute("notify", CBit(_isNotificationEnabled))
            iq.SetAttribute("adminonlychat", CBit(chkAdminOnlyChat.Checked))
            iq.SetAttribute("leaveroom", CBit(chkLeaveRoom.Checked))

            If pctPhoto.Tag = "2" Then
                iq.SetAttribute("pkey", "")
            End If

            ' The query uses the MUC owner namespace and carries a submitted data form whose
            ' FORM_TYPE is the room-config type.
            iq.Query = New protocol.Element("query") With {.Namespace = "http://jabber.org/protocol/muc#owner"}
            x = New OM.Packet.protocol.x.Data

            x.Type = XDataFormType.submit

            f = New Field
            f.Var = "FORM_TYPE"
            f.AddValue("http://jabber.org/protocol/muc#roomconfig")
            x.AddField(f)

            f = New Field
            f.Var = "muc#roomconfig_roomname"
            f.AddValue(txtCusGroup.TBox.Text)
            x.AddField(f)

            Dim uu As LUser
            Dim cr1 = OMDB.GetChatRoomUser(_chatroomid, _currentUser.UserId)
            Dim rowner As Long

            ' The owner is the stored owner of an existing room; a new room, or a 0 result, falls
            ' back to the client's own id.
            If _chatroomid > 0 Then
                rowner = Modcommon.OMDB.GetChatRoomOwnerUser(_chatroomid)
            End If

            If rowner = 0 Then rowner = ExClient.Client().UserId

            ' An owner unknown to UserCollection leaves the owners field out.
            uu = UserCollection.GetUser(rowner)

            If Not uu Is Nothing Then
                f = New Field
                f.Var = "muc#roomconfig_roomowners"
                f.AddValue(uu.Key)
                x.AddField(f)
            End If

            f = New Field
            f.Var = "muc#roomconfig_roomadmins"

            ' Rows with role "A", except the row whose name equals the current user's, become
            ' admins; the current user is added from its stored role in cr1 instead.
            For Each itm As DataGridViewRow In dgvGroupusers.Rows
                If CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell).Value.Equals(_currentUser.Name) Then Continue For

                If CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell).role.Equals("A") Then
                    uu = UserCollection.GetUser(CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell).UserId)
                    If Not uu Is Nothing Then
                        f.AddValue(uu.Key)
                    End If
                End If
            Next

            If Not cr1 Is Nothing Then
                If cr1.Role = "A" Then
                    f.AddValue(UserCollection.GetUser(cr1.ServerUserID).Key)
                End If
            End If

            x.AddField(f)

            f = New Field
            f.Var = "muc#roomconfig_roommembers"

            ' Members are collected the same way from rows with role "M"; rows with role "O"
            ' appear in neither list.
            For Each itm As DataGridViewRow In dgvGroupusers.Rows
                If CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell).Value.Equals(_currentUser.Name) Then Continue For

                If CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell).role.Equals("M") Then
                    uu = UserCollection.GetUser(CType(dgvGroupusers.Item(0, itm.Index), GroupsTextAndImageCell).UserId)
                    If Not uu Is Nothing Then
                        f.AddValue(uu.Key)
                    End If
                End If
            Next

            If Not cr1 Is Nothing Then
                If cr1.Role = "M" Then
                    f.AddValue(UserCollection.GetUser(cr1.ServerUserID).Key)
                End If
            End If

            x.AddField(f)
            iq.Query.AddChild(x)
            ' The reply is routed to SubmitChatRoomFormResult.
            ExClient.Client().IqGrabber.SendIq(iq, AddressOf SubmitChatRoomFormResult, Nothing)

        Catch ex As Exception

            LogData("SubmitChatRoomForm", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Disables saving and shows the spinner while a server reply is pending, so a second click
    ''' cannot send again.
    ''' </summary>
    Private Sub ShowLoadPic()
        Me.lblSaveSettings.Enabled = False
        Me.picLoad.Visible = True
    End Sub

    ''' <summary>
    ''' Re-enables saving once a reply has been handled.
    ''' </summary>
    Private Sub HideLoadPic()
        Me.lblSaveSettings.Enabled = True
        Me.picLoad.Visible = False
    End Sub

    ''' <summary>
    ''' Double-click moves selected members back and re-sorts the available grid.
    ''' </summary>
    Private Sub dgvGroupusers_CellMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvGroupusers.CellMouseDoubleClick
        MoveItemsToUsers()
        dgvGUsers.Sort(New ListViewSorter)
    End Sub

    ''' <summary>
    ''' Right-click in room mode shows the role menu beside the cell: admins and owners get the
    ''' remove-admin item, members get the make-admin item; rows with empty text get no menu.
    ''' </summary>
    Private Sub dgvGroupusers_CellMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvGroupusers.CellMouseDown

        If e.Button = MouseButtons.Right AndAlso _chattroom = True Then

            ' The menu opens 40 pixels right of the cell's left edge, at its top.
            Dim r As Rectangle = dgvGroupusers.GetCellDisplayRectangle(0, e.RowIndex, True)

            If CType(dgvGroupusers.Item(0, e.RowIndex), GroupsTextAndImageCell).Value.ToString.Equals("") Then
            Else

                Select Case CType(dgvGroupusers.Item(0, e.RowIndex), GroupsTextAndImageCell).role
                    Case "A", "O"
                        mnuAdmin.Visible = False
                        mnuremoveadmin.Visible = True
                        mnuSetAdmin.Show(dgvGroupusers, r.Left + 40, r.Top)
                    Case "M"
                        mnuAdmin.Visible = True
                        mnuremoveadmin.Visible = False
                        mnuSetAdmin.Show(dgvGroupusers, r.Left + 40, r.Top)
                End Select

            End If

        End If

    End Sub

    ''' <summary>
    ''' Draws a row's status icon and text by hand. Custom groups draw group rows with a 16x16 image
    ''' and text at X+17, the picker greys non-removable members in the selected grid, and rooms
    ''' draw roles other than "M" in bold.
    ''' </summary>
    Private Sub RenderCellText(ByVal color1 As Color, ByVal color2 As Color, ByVal e As DataGridViewCellPaintingEventArgs, ByVal dgv As DataGridView, ByVal search As Boolean)

        Try

            Dim strv As String = e.FormattedValue.ToString()
            Dim _len = strv.Length
            Dim textColor = color1
            Dim p As Point

            Try

                ' The bold font is created per paint and disposed by Using.
                Using bf As New Font(Me.dgvGUsers.Font, FontStyle.Bold)

                Dim cell = CType(dgv.Item(e.ColumnIndex, e.RowIndex), GroupsTextAndImageCell)

                ' Non-group rows get the status icon, scaled to 8x8 for mobile and unscaled
                ' otherwise.
                If Not cell.Tag = "G" Then

                    If cell.status = UserStatus.Mobile Then
                        e.Graphics.DrawImage(cell.Image, e.CellBounds.X + 3, e.CellBounds.Y + 5, 8, 8)
                    Else
                        e.Graphics.DrawImageUnscaled(cell.Image, e.CellBounds.X + 4, e.CellBounds.Y + 7)
                    End If

                End If

                ' Default text origin: 12 pixels in from the cell's left edge and 2 down; later
                ' branches may move it.
                p = New Point((e.CellBounds.X) + 12, e.CellBounds.Y + 2)

                If _cgroups Then

                    If cell.Tag = "G" Then

                        p = New Point((e.CellBounds.X) + 17, e.CellBounds.Y + 4)
                        e.Graphics.DrawImage(cell.Image, e.CellBounds.X + 4, e.CellBounds.Y + 3, 16, 16)
                        TextRenderer.DrawText(e.Graphics, strv, Me.dgvGUsers.Font, p, textColor)

                    Else
                        p = New Point((e.CellBounds.X) + 12, e.CellBounds.Y + 4)
                        TextRenderer.DrawText(e.Graphics, strv, Me.dgvGUsers.Font, p, textColor)
                    End If

                ElseIf _chattroom = False Then

                    ' The grid is identified by its lowercased name.
                    If dgv.Name.ToLower.Equals("dgvgroupusers") AndAlso cell.RemoveGCUser = False Then
                        TextRenderer.DrawText(e.Graphics, strv, Me.dgvGUsers.Font, p, Color.Gray)
                    Else
                        TextRenderer.DrawText(e.Graphics, strv, Me.dgvGUsers.Font, p, textColor)
                    End If

                    Exit Sub
                Else
                    Try
                        Dim val = cell.role

                        ' In room mode, roles "A" and "O" are drawn bold; "M" and empty roles use
                        ' the normal font.
                        If Not String.IsNullOrEmpty(val) Then
                            If Not val.Equals("M") Then

                                TextRenderer.DrawText(e.Graphics, strv, bf, p, textColor)
                                Exit Sub
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    TextRenderer.DrawText(e.Graphics, strv, Me.dgvGUsers.Font, p, textColor)
                End If
                End Using

            Catch ex As Exception
                LogData("RenderCellText1", ex)
            End Try
        Catch ex As Exception
            LogData("RenderCellText", ex)
        End Try

    End Sub

    Private Sub dgvGroupusers_CellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs) Handles dgvGroupusers.CellPainting

        ' Background, border, selection and focus are painted by the grid but not content, so
        ' RenderCellText draws the text; e.Handled stops the default painting.
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
        Try
            RenderCellText(Color.Black, Color.Gray, e, sender, False)
            e.Handled = True
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Double-click moves the selected available rows in, then sorts and repaints the selected
    ''' grid.
    ''' </summary>
    Private Sub dgvGUsers_CellMouseDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles dgvGUsers.CellMouseDoubleClick

        MoveItemsToGroupUsers()
        dgvGroupusers.Sort(New ListViewSorter)
        dgvGroupusers.Refresh()

    End Sub

    Private Sub dgvGUsers_CellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs) Handles dgvGUsers.CellPainting

        ' Same painting as the selected grid.
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
        Try
            RenderCellText(Color.Black, Color.Gray, e, sender, False)
            e.Handled = True
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Types a grid key into a search box: the lowercased character replaces the box text, the
    ''' caret goes to the end and the box gets focus, and TextChanged then filters the grid through
    ''' SelectList.
    ''' </summary>
    Private Sub SetSearchValueAndSearchUser(ByVal fBox As OM.Common.FlatRoundedTextBox, ByVal sVal As String)

        Try

            fBox.TBox.Text = sVal.ToLower()
            fBox.TBox.SelectionStart = fBox.TBox.Text.Length
            fBox.TBox.Focus()

        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Anchor row for Shift-click range selection; one value serves both grids, since the handler
    ''' below handles both.
    ''' </summary>
    Private lastSelectedIndex As Integer = -1

    ''' <summary>
    ''' Shift-click with an anchor selects the rows between the anchor and the clicked row; a plain
    ''' click sets the anchor. Clicking row 2, then Shift-clicking row 5, selects rows 2 to 5.
    ''' </summary>
    Private Sub dgvGUsers_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvGUsers.CellMouseDown, dgvGroupusers.CellMouseDown

        Try

            Dim dgv As DataGridView = sender

            ' Header clicks give RowIndex -1 and are ignored.
            If e.RowIndex < 0 Then Exit Sub

            If My.Computer.Keyboard.ShiftKeyDown AndAlso lastSelectedIndex <> -1 Then

                ' Determine the range of rows to select
                Dim min As Integer = Math.Min(lastSelectedIndex, e.RowIndex)
                Dim max As Integer = Math.Max(lastSelectedIndex, e.RowIndex)

                ' Clear any existing selection
                dgv.ClearSelection()

                ' Select the range of rows
                For i As Integer = min To max
                    dgv.Rows(i).Selected = True
                Next
            Else
                ' If the Shift key was not down, treat this as a regular mouse click
                lastSelectedIndex = e.RowIndex
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keyboard navigation in the available grid: Escape closes, Up and Down move a single
    ''' selection and scroll it into view, and other keys jump to the first row whose name starts
    ''' with that key. Exceptions, such as Up or Down with nothing selected, are ignored by the
    ''' empty Catch.
    ''' </summary>
    Private Sub dgvGUsers_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvGUsers.KeyDown

        Dim _eidx As Integer

        Try

            If Not e.KeyCode = Keys.ControlKey Then
                Select Case e.KeyCode
                    Case Keys.Escape
                        Me.Close()
                    Case Keys.Down
                        If dgvGUsers.SelectedRows(0).Index < dgvGUsers.RowCount - 1 Then
                            _eidx = dgvGUsers.SelectedRows(0).Index
                            dgvGUsers.Item(0, _eidx + 1).Selected = True
                            dgvGUsers.Item(0, _eidx).Selected = False
                        End If

                        If dgvGUsers.Item(0, _eidx + 1).Displayed = False Then
                            dgvGUsers.FirstDisplayedScrollingRowIndex = _eidx
                            dgvGUsers.Refresh()
                        End If

                        e.Handled = True
                    Case Keys.Up
                        If dgvGUsers.SelectedRows(0).Index > 0 Then
                            _eidx = dgvGUsers.SelectedRows(0).Index
                            dgvGUsers.Item(0, _eidx - 1).Selected = True
                            dgvGUsers.Item(0, _eidx).Selected = False
                        End If

                        If dgvGUsers.Item(0, _eidx - 1).Displayed = False Then
                            dgvGUsers.FirstDisplayedScrollingRowIndex = _eidx - 1
                            dgvGUsers.Refresh()
                        End If

                        e.Handled = True
                    Case Else
                        dgvGUsers.Focus()
                        dgvGUsers.ClearSelection()
                        ' Chr of a letter key's code is the capital letter, since Keys.A is 65;
                        ' pressing B finds the first name starting with "b" or "B".
                        Dim slct = (From drow As DataGridViewRow In dgvGUsers.Rows.Cast(Of DataGridViewRow)()
                                Where drow.Cells(0).Value.ToString().StartsWith(UCase(Chr(e.KeyCode)), StringComparison.OrdinalIgnoreCase)).FirstOrDefault()

                        ' No matching name leaves the grid with its selection cleared.
                        If slct Is Nothing Then Exit Sub

                        slct.Selected = True
                        dgvGUsers.FirstDisplayedScrollingRowIndex = slct.Index
                        dgvGUsers.Refresh()
                End Select
            End If

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Shared by both grids. After Up or Down it scrolls when the newly selected row is off screen,
    ''' and letter or digit keys go to the grid's search box.
    ''' </summary>
    Private Sub dgvGUsers_KeyUp(sender As Object, e As KeyEventArgs) Handles dgvGUsers.KeyUp, dgvGroupusers.KeyUp
        Dim dgv As DataGridView, _eidx As Integer
        Try

            dgv = sender

            Select Case e.KeyCode
                Case Keys.Down
                    If dgv.SelectedRows.Count > 0 Then
                        _eidx = dgv.SelectedRows(0).Index - 1
                    End If

                    If _eidx > 0 Then
                        If dgv.Item(0, _eidx + 1).Displayed = False AndAlso dgv.Item(0, _eidx + 1).Visible = True Then
                            dgv.FirstDisplayedScrollingRowIndex = _eidx
                            dgv.Refresh()
                        End If
                    End If

                    e.Handled = True
                Case Keys.Up
                    If dgv.SelectedRows.Count > 0 Then
                        _eidx = dgv.SelectedRows(0).Index + 1
                    End If

                    If _eidx > 0 Then
                        If dgv.Item(0, _eidx - 1).Displayed = False AndAlso dgv.Item(0, _eidx - 1).Visible = True Then
                            dgv.FirstDisplayedScrollingRowIndex = _eidx - 1
                            dgv.Refresh()
                        End If
                    End If

                    e.Handled = True
                ' The character goes into the search box belonging to the grid that received the
                ' key.
                Case Keys.A To Keys.Z, Keys.D0 To Keys.D9
                    If dgv.Name = dgvGroupusers.Name Then
                        SetSearchValueAndSearchUser(Me.txtSearchSelectedUser, Chr(e.KeyCode))
                    Else
                        SetSearchValueAndSearchUser(Me.txtSearchAvailableUser, Chr(e.KeyCode))
                    End If

            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enter moves the grid's selected rows to the other grid through MoveSelectedUsers.
    ''' </summary>
    Private Sub dgvGUsers_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles dgvGUsers.KeyPress, dgvGroupusers.KeyPress
        Dim dgv As DataGridView, c As Integer
        Try
            dgv = sender
            c = Asc(e.KeyChar)

            Select Case c
                ' Asc 13 is Enter.
                Case 13
                    If dgv.SelectedRows.Count > 0 Then
                        MoveSelectedUsers(dgv)
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keyboard navigation in the selected grid, like dgvGUsers_KeyDown; when no name starts with
    ''' the pressed key, slct is Nothing and the empty Catch ends the handler.
    ''' </summary>
    Private Sub dgvGroupusers_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgvGroupusers.KeyDown

        Try

            If Not e.KeyCode = Keys.ControlKey Then
                Dim _idx As Integer
                Select Case e.KeyCode
                    Case Keys.Down
                        If dgvGroupusers.SelectedRows(0).Index < dgvGroupusers.RowCount - 1 Then
                            _idx = dgvGroupusers.SelectedRows(0).Index
                            dgvGroupusers.Item(0, _idx + 1).Selected = True
                            dgvGroupusers.Item(0, _idx).Selected = False
                        End If

                        e.Handled = True
                    Case Keys.Up
                        If dgvGroupusers.CurrentRow.Index > 0 Then
                            _idx = dgvGroupusers.SelectedRows(0).Index
                            dgvGroupusers.Item(0, _idx - 1).Selected = True
                            dgvGroupusers.Item(0, _idx).Selected = False
                        End If

                        e.Handled = True
                    Case Else
                        If e.KeyCode = Keys.Escape Then
                            Me.Close()
                        End If

                        dgvGroupusers.Focus()
                        dgvGroupusers.ClearSelection()
                        Dim slct = (From drow As DataGridViewRow In dgvGroupusers.Rows.Cast(Of DataGridViewRow)()
                                    Where drow.Cells(0).Value.ToString().StartsWith(UCase(Chr(e.KeyCode)), StringComparison.OrdinalIgnoreCase)).FirstOrDefault()

                        slct.Selected = True
                        dgvGroupusers.FirstDisplayedScrollingRowIndex = slct.Index
                        dgvGroupusers.Refresh()
                End Select
            End If

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Attached in Load to the inner text box of the name field.
    ''' </summary>
    Private Sub txtCusGroup_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Adds the visible available users, then sorts the selected grid.
    ''' </summary>
    Private Sub lblAddAllUsers_Click(sender As Object, e As EventArgs) Handles lblAddAllUsers.Click
        MoveAllItemsToGroupUsers()
        dgvGroupusers.Sort(New ListViewSorter)
        dgvGroupusers.Refresh()
    End Sub

    ''' <summary>
    ''' Removes the visible movable members, then sorts the available grid.
    ''' </summary>
    Private Sub lblRemoveAllUsers_Click(sender As Object, e As EventArgs) Handles lblRemoveAllUsers.Click
        MoveAllItemsToUsers()
        dgvGUsers.Sort(New ListViewSorter)
        dgvGroupusers.Refresh()
    End Sub

    Private Sub lblCancelSettings_CursorChanged(sender As Object, e As EventArgs) Handles lblCancelSettings.CursorChanged
    End Sub

    ''' <summary>
    ''' Shows or hides every row of a grid.
    ''' </summary>
    Private Sub ResetVisibleRows(ByVal dgv As DataGridView, val As Boolean)
        Try
            For i As Integer = 0 To dgv.Rows.Count - 1
                dgv.Rows(i).Visible = val
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Filters a grid to names that start with the text or contain it after a space, selecting the
    ''' first match: "jo" shows "John Smith" and "Mary Jones" but hides "Bjorn". Empty text matches
    ''' every name, which shows the whole grid again.
    ''' </summary>
    Private Sub SelectList(ByVal dgv As DataGridView, ByVal matched As String)

        Try

            Dim selectedName As String
            Dim first As Boolean
            Dim mBoth As String

            ' Rows are hidden first, then matches are shown again.
            ResetVisibleRows(dgv, False)

            matched = LCase(matched)
            ' The leading space lets a match count at the start of a later word.
            mBoth = " " & matched

            For i As Integer = 0 To dgv.Rows.Count - 1
                selectedName = dgv.Item(0, i).Value.ToString.ToLower()
                dgv.Rows(i).Selected = False

                If selectedName.StartsWith(matched) OrElse selectedName.Contains(mBoth) Then
                    If Not first Then
                        first = True
                        dgv.Rows(i).Selected = True
                    End If
                    dgv.Rows(i).Visible = True
                End If

            Next

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The watermark is ignored so the placeholder does not filter the grid.
    ''' </summary>
    Private Sub txtSearchAvailableUser_TextChanged(sender As Object, e As EventArgs)

        Try
            If txtSearchAvailableUser.TBox.Text = txtSearchAvailableUser.WaterMarkText Then Exit Sub
            SelectList(dgvGUsers, txtSearchAvailableUser.TBox.Text)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub txtSearchSelectedUser_TextChanged(sender As Object, e As EventArgs)

        Try
            If txtSearchSelectedUser.TBox.Text = txtSearchSelectedUser.WaterMarkText Then Exit Sub
            SelectList(dgvGroupusers, txtSearchSelectedUser.TBox.Text)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Down in a search box selects the first row of its grid and focuses it. The box is found by
    ''' the name of the wrapper two parents above the inner TextBox.
    ''' </summary>
    Private Sub OnSearchUserKeyUp(sender As Object, e As KeyEventArgs)
        Dim tbox As TextBox
        Dim dgv As DataGridView

        Try
            tbox = sender
            Select Case e.KeyCode
                Case Keys.Down
                    dgv = dgvGUsers
                    If tbox.Parent.Parent.Name = txtSearchSelectedUser.Name Then dgv = dgvGroupusers
                    If dgv.RowCount > 0 Then
                        dgv.Item(0, 0).Selected = True
                        dgv.Focus()
                    End If

                    e.Handled = True
            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enter in a search box acts like Enter in its grid, moving the selected rows.
    ''' </summary>
    Private Sub OnSearchUserKeyPress(sender As Object, e As KeyPressEventArgs)
        Dim tbox As TextBox, c As Integer

        Try
            tbox = sender
            c = Asc(e.KeyChar)
            Select Case c
                Case 13
                    If tbox.Parent.Parent.Name = txtSearchSelectedUser.Name Then
                        dgvGUsers_KeyPress(dgvGroupusers, e)
                    Else
                        dgvGUsers_KeyPress(dgvGUsers, e)
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A cancel leaves Tag as it was, so an earlier pick or clear still applies, and
    ''' only OK marks it "1".
    ''' </summary>
    Private Sub lblChangePhoto_Click(sender As Object, e As EventArgs) Handles lblChangePhoto.Click

        Try

            With ofdPhoto
                .FileName = String.Empty
                .Filter = "Image files (*.jpg, *.jpeg, *.jpe, *.jfif, *.png) | *.jpg; *.jpeg; *.jpe; *.jfif; *.png"
                .Title = "Select Photo"
                ' RestoreDirectory puts the process's current directory back after the dialog
                ' closes.
                .RestoreDirectory = True
                Dim dr As DialogResult = .ShowDialog()

                If dr = Windows.Forms.DialogResult.OK Then
                    pctPhoto.Tag = "1"

                    ' The picked image is resized to 413x423 for frmPhoto and centred in its
                    ' panel: a 500 pixel wide panel gives (500-413)/2 = 43.5, which CType rounds
                    ' to the even 44.
                    Dim newWidth As Integer = 413
                    Dim newHeight As Integer = 423

                    Dim oimg = OM.Common.Modcommon.ImageFromFile(.FileName, False, False)
                    Dim nimg = frmPhoto.ResizeImage(.FileName, oimg, New Size(newWidth, newHeight), True, False)

                    frmPhoto.picSelectPhoto.Width = newWidth
                    frmPhoto.picSelectPhoto.Height = newHeight
                    frmPhoto.picSelectPhoto.Image = nimg
                    frmPhoto.picSelectPhoto.Location = New Point(CType((frmPhoto.pnlPhoto.Width - frmPhoto.picSelectPhoto.Width) / 2, Integer), CType((frmPhoto.pnlPhoto.Height - frmPhoto.picSelectPhoto.Height) / 2, Integer))

                    ' Handlers go on before the modal dialog and come off in OnRemovePhotoHandler
                    ' when it closes, so repeated picks do not stack subscriptions.
                    AddHandler frmPhoto.SetImage, AddressOf OnSetImage
                    AddHandler frmPhoto.FormClosed, AddressOf OnRemovePhotoHandler

                    frmPhoto.ShowDialog()
                    frmPhoto.BringToFront()

                End If

            End With

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Receives the edited bitmap from frmPhoto, shows it and writes it to ChatroomPhoto.jpg in
    ''' CHATROOM_PHOTO_PATH, the temporary file SaveChatRoomPhoto resizes and deletes.
    ''' </summary>
    Private Sub OnSetImage(bmap As Bitmap)

        Try
            pctPhoto.Image = bmap
            ' _photoKey points at the temporary name until SaveChatRoomPhoto assigns the final
            ' one.
            _photoKey = "ChatroomPhoto.jpg"

            Dim rPath = System.IO.Path.Combine(CHATROOM_PHOTO_PATH, _photoKey)
            ' An earlier temporary file of that name is deleted before the new image is saved.
            DeleteFile(rPath)
            pctPhoto.Image.Save(rPath)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub OnRemovePhotoHandler(sender As Object, e As FormClosedEventArgs)

        Try
            RemoveHandler frmPhoto.SetImage, AddressOf OnSetImage
            RemoveHandler frmPhoto.FormClosed, AddressOf OnRemovePhotoHandler
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Marks the photo as cleared with Tag "2", which SubmitChatRoomForm and SaveChatRoomPhoto act
    ''' on at save time; no file is touched here.
    ''' </summary>
    Private Sub lblClearPhoto_Click(sender As Object, e As EventArgs) Handles lblClearPhoto.Click

        Try
            pctPhoto.Tag = "2"
            pctPhoto.Image = Nothing
            _photoKey = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Hover colouring for the four move labels.
    ''' </summary>
    Private Sub lblAddAllUsers_MouseHover(sender As Object, e As EventArgs) Handles lblAddAllUsers.MouseHover, lblRemoveAllUsers.MouseHover, lblAdd.MouseHover, lblRemove.MouseHover
        CType(sender, Label).ForeColor = Color.Blue
    End Sub

    Private Sub lblAddAllUsers_MouseLeave(sender As Object, e As EventArgs) Handles lblAddAllUsers.MouseLeave, lblRemoveAllUsers.MouseLeave, lblAdd.MouseLeave, lblRemove.MouseLeave
        CType(sender, Label).ForeColor = Color.Black
    End Sub

    ''' <summary>
    ''' Opens the large photo if present, else the copy in CHATROOM_PHOTO_PATH; with no _photoKey
    ''' nothing happens.
    ''' </summary>
    Private Sub pctPhoto_Click(sender As Object, e As EventArgs) Handles pctPhoto.Click

        Try
            If String.IsNullOrEmpty(_photoKey) Then Exit Sub
            Dim bfile = System.IO.Path.Combine(CHATROOM_PHOTO_BIG_PATH, _photoKey)

            If Not IO.File.Exists(bfile) Then
                bfile = System.IO.Path.Combine(CHATROOM_PHOTO_PATH, _photoKey)
            End If

            If IO.File.Exists(bfile) Then
                HtmlHelper.OpenUserProfile(bfile)
            End If

        Catch ex As Exception
            LogData(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Mode flags set by the constructor: custom-group mode and room mode; both False is picker
    ''' mode.
    ''' </summary>
    Private _cgroups As Boolean = False
    Private _chattroom As Boolean = False
    Private _mnuchatroom As Boolean = False
    ''' <summary>
    ''' Key of the group chat the picker edits, used to find its form and arguments.
    ''' </summary>
    Private _chattkey As String
    ''' <summary>
    ''' Non-blank when an existing room is being edited.
    ''' </summary>
    Private _editroomname As String = String.Empty
    ''' <summary>
    ''' Local room id; 0 until AddChatRoomToDB stores a new room.
    ''' </summary>
    Private _chatroomid As Integer = 0
    ''' <summary>
    ''' Local id of the custom group being edited; 0 for a new group.
    ''' </summary>
    Private _editID As Long
    ''' <summary>
    ''' Room address used for the presence, the IQ and photo updates.
    ''' </summary>
    Private _roomKey As String
    Private _oldchatroom As String
    ''' <summary>
    ''' Notification flag sent with the configuration IQ; starts True and is replaced by the stored
    ''' value when editing.
    ''' </summary>
    Private _isNotificationEnabled As New Boolean?(True)
    ''' <summary>
    ''' False keeps offline non-members, and mobile ones depending on DISPLAY_MOBILE_STATUS_ONLINE,
    ''' out of the picker's available list.
    ''' </summary>
    Private _addofflineuseringc As Boolean = False
    Private usersList As Collection
    ''' <summary>
    ''' Photo file name opened by pctPhoto_Click; ChatroomPhoto.jpg while a picked photo is unsaved,
    ''' empty after clearing.
    ''' </summary>
    Private _photoKey As String
    ''' <summary>
    ''' Server sort order kept from EditCusGroup for resending on save.
    ''' </summary>
    Private sort_order As Integer = 0

End Class
