' Edits a chat room's name and membership in a form with two grids: all company users on the left
' and the room's members on the right. On load, every company user is listed, and then the room's
' stored members are moved across with their roles. The label clicks move the selected rows
' between the grids. The context menu switches members between member "M" and admin "A". OK
' validates the room, saves it and its member list through gLS, and then sends the room key and
' the keys of dropped members to WebAPIClient.UpdateChatRoom. Both grids draw their own cells
' (icon plus name) and are kept sorted by ListViewSorter.
Imports OM
Imports OM.CommonEnum
Imports OM.OMLSDB.DTO
Public Class frmChatRoom
    Public Class ListViewSorter
        Implements IComparer
        ''' <summary>
        ''' Orders grid rows by the lower-cased value of the first cell. The grids' Sort(IComparer)
        ''' calls it with DataGridViewRow objects. For example, "alice" against "Bob" compares
        ''' "alice" with "bob" and gives -1, so letter case never splits names apart.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim intResult As Integer
            Dim rowA As DataGridViewRow
            Dim rowB As DataGridViewRow
            Dim nameA As String
            Dim nameB As String

            rowA = DirectCast(x, DataGridViewRow)
            rowB = DirectCast(y, DataGridViewRow)
            nameA = DirectCast(rowA.Cells(0), TextAndImageCell).Value.ToString().ToLower()
            nameB = DirectCast(rowB.Cells(0), TextAndImageCell).Value.ToString().ToLower()

            If nameA = nameB Then
                intResult = 0
            ElseIf nameA > nameB Then
                intResult = 1
            ElseIf nameA < nameB Then
                intResult = -1
            End If

            Return intResult
        End Function
    End Class

    Private _usersColumn As TextAndImageColumn
    Private _membersColumn As TextAndImageColumn
    ''' <summary>
    ''' Set on save to the member row count, through an implicit Integer-to-String conversion.
    ''' </summary>
    Public CHAT_ROOM_USER_COUNT As String
    ''' <summary>
    ''' True after a save when at least one member has role "O" or "A".
    ''' </summary>
    Public OWNER_AVAILABLE As Boolean
    ''' <summary>
    ''' Room key used by the last save; btnOk_Click passes it to WebAPIClient.
    ''' </summary>
    Private _roomKey As String
    ''' <summary>
    ''' Comma-joined user keys of stored members missing from the grid at save time, or empty.
    ''' </summary>
    Private _removingUser As String

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' ORs an extra extended-window-style bit into the base creation parameters whenever
            ' the form's handle is created.
            Dim paras As CreateParams = MyBase.CreateParams
            paras.ExStyle = paras.ExStyle Or 33554432 '&H2000000
            Return paras
        End Get
    End Property

    Private Sub frmChatRoom_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ControlDoubleBuffered(dgvGUsers, True)
        ControlDoubleBuffered(dgvGroupusers, True)

        With dgvGUsers
            .CellBorderStyle = DataGridViewCellBorderStyle.None
            .ShowCellToolTips = False
            .AllowUserToAddRows = False
        End With
        _usersColumn = New TextAndImageColumn
        With _usersColumn
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            .ReadOnly = True
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End With
        ' Column 0 must be a TextAndImageColumn, because every other method casts cell 0 to
        ' TextAndImageCell.
        dgvGUsers.Columns.Insert(0, _usersColumn)

        With dgvGroupusers
            .CellBorderStyle = DataGridViewCellBorderStyle.None
            .ShowCellToolTips = False
            .AllowUserToAddRows = False
        End With

        _membersColumn = New TextAndImageColumn
        With _membersColumn
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            .ReadOnly = True
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End With
        dgvGroupusers.Columns.Insert(0, _membersColumn)

        Try
            ' The left grid is filled with every company user first, because LoadChatRoom finds
            ' members by scanning these rows and takes their gender and key from them.
            Dim uList As OMLSDB.DTO.User() = gLS.GetUserList(COMPANY_ID)
            For Each item As OMLSDB.DTO.User In uList
                Dim rowIndex As Integer = Me.dgvGUsers.Rows.Count
                Dim userCell As TextAndImageCell
                dgvGUsers.Rows.Add(item.DisplayName)
                Me.dgvGUsers.Rows(rowIndex).Height = 20
                Me.dgvGUsers.RowTemplate.Height = 20
                dgvGUsers(0, rowIndex).ReadOnly = True
                userCell = DirectCast(dgvGUsers(0, rowIndex), TextAndImageCell)

                userCell.Image = GetGenderImage(item.Gender)
                userCell.UserId = CInt(item.UserID)
                userCell.UserKey = item.UserKey
                ' A user without a stored key gets a placeholder made from the ID and "@ ", so the
                ' "id|key|role" string built on save always has a key field.
                If String.IsNullOrEmpty(userCell.UserKey) Then
                    userCell.UserKey = $"{item.UserID}@ "
                End If
                userCell.Gender = item.Gender
            Next

            ' Sorting happens after LoadChatRoom so that both grids end in alphabetical order once
            ' members have moved across.
            LoadChatRoom()
            dgvGUsers.Sort(New ListViewSorter)
            dgvGroupusers.Sort(New ListViewSorter)
            txtCusGroup.Select()
        Catch ex As Exception
            AppendFile(NameOf(frmChatRoom_Load), ex)
        End Try
    End Sub

    Public Sub LoadChatRoom()
        Try
            Dim gid As Integer
            ' A missing or non-numeric Tag leaves the ID at 0.
            Integer.TryParse(Me.Tag, gid)
            Dim chatRoom As OMLSDB.DTO.ChatRoom = gLS.GetChatRoomByRoomID(gid)
            If chatRoom IsNot Nothing Then
                txtCusGroup.Text = chatRoom.RoomName
            End If
            Dim chatRoomUsers As List(Of OMLSDB.DTO.ChatRoomUser)
            Dim user As OMLSDB.DTO.ChatRoomUser = Nothing
            chatRoomUsers = chatRoom.ChatRoomUserList

            If chatRoomUsers Is Nothing Then Exit Sub
            Dim userCell As TextAndImageCell
            ' Walks backward because RemoveAt shifts every later row up one index, so a forward
            ' loop would skip the row after each removal.
            For rowIndex As Integer = Me.dgvGUsers.Rows.Count - 1 To 0 Step -1
                userCell = DirectCast(dgvGUsers(0, rowIndex), TextAndImageCell)
                Dim newRowIndex As Integer

                user = chatRoomUsers.Where(Function(u) u.UserID = userCell.UserId).FirstOrDefault()

                If user IsNot Nothing Then
                    Me.dgvGUsers.Rows.RemoveAt(rowIndex)
                    newRowIndex = Me.dgvGroupusers.Rows.Count
                    ' The member row takes its name from gLS rather than the left cell, and keeps
                    ' the stored role. Gender and key still come from the left-grid cell.
                    Me.dgvGroupusers.Rows.Add(gLS.GetUserDisplayName(user.UserID.Value))
                    Me.dgvGroupusers.Rows(newRowIndex).Height = 20
                    Me.dgvGroupusers.RowTemplate.Height = 20
                    dgvGroupusers(0, newRowIndex).ReadOnly = True
                    With DirectCast(dgvGroupusers(0, newRowIndex), TextAndImageCell)
                        .Image = GetRoleImage(user.Role, userCell.Gender)
                        .UserId = CInt(user.UserID.Value)
                        .UserKey = userCell.UserKey
                        .Role = user.Role
                    End With
                End If
            Next

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when AddChatRoomToDB saves; every validation failure leaves through
    ''' Exit Try and returns the default False.
    ''' </summary>
    Private Function SaveChatRoom() As Boolean
        ' Validation runs in order (name present, name unused by another room, at least one
        ' member) and stops at the first failure.
        Try
            Dim cGrpID As Integer
            Integer.TryParse(Me.Tag, cGrpID)

            If txtCusGroup.Text.Trim.Equals("") Then
                MsgBox("Please enter chat room name", , "PrivoRio")
                txtCusGroup.Focus()
                Exit Try
            End If

            ' The current room ID is passed so that renaming a room to its own name is not
            ' reported as a duplicate.
            If ChatRoomExists(txtCusGroup.Text, cGrpID) Then
                MsgBox("Chat Room already exists", , "PrivoRio")
                txtCusGroup.Focus()
                Exit Try
            End If

            If dgvGroupusers.Rows.Count = 0 Then
                MsgBox("Please select users", , "PrivoRio")
                Exit Try
            End If

            ''Add group
            Return AddChatRoomToDB(cGrpID)

        Catch
        End Try
    End Function

    Private Function AddChatRoomToDB(chatRoomID As Integer) As Boolean
        Try
            Dim room As OMLSDB.DTO.ChatRoom = New OMLSDB.DTO.ChatRoom
            Dim sb As New System.Text.StringBuilder()
            Dim sbUI, sbNames As System.Text.StringBuilder
            Dim name As String
            Dim newRoom As Boolean
            Dim u As TextAndImageCell

            _removingUser = String.Empty

            ' An existing room keeps its stored key; only a new room (ID 0 or less) gets a
            ' generated key and marks newRoom.
            If chatRoomID > 0 Then
                name = gLS.GetChatRoomByRoomID(chatRoomID).RoomKey
            Else
                name = CreateRoomKey()
                newRoom = True
            End If
            _roomKey = name
            room = New OMLSDB.DTO.ChatRoom() With {.ChatRoomID = chatRoomID, .RoomName = txtCusGroup.Text.Trim, .RoomKey = name, .UpdatedDate = Now, .CompanyID = COMPANY_ID}
            ' Takes the ID from the room that AddChatRoom returns and writes it into Tag, so
            ' saving again from the same form updates this room instead of creating another.
            room = gLS.AddChatRoom(room)
            chatRoomID = CInt(room.ChatRoomID)
            Me.Tag = room.ChatRoomID
            sbUI = New System.Text.StringBuilder
            sbNames = New System.Text.StringBuilder
            OWNER_AVAILABLE = False
            ' Builds one "id|key|role;" record per member and a comma list of IDs. For example,
            ' members 5 (owner) and 7 (member) give "5|k5|O;7|k7|M" once the trailing ";" is cut,
            ' and "5,7".
            For Each k As DataGridViewRow In Me.dgvGroupusers.Rows
                u = dgvGroupusers(0, k.Index)
                If u.Role = "O" OrElse u.Role = "A" Then OWNER_AVAILABLE = True
                sb.AppendFormat("{0}|{1}|{2};", u.UserId, u.UserKey, u.Role)
                sbNames.AppendFormat("{0}, ", u.Value)
                sbUI.AppendFormat("{0},", u.UserId)
            Next
            CHAT_ROOM_USER_COUNT = dgvGroupusers.Rows.Count

            If sb.Length > 1 Then sb.Remove(sb.Length - 1, 1)
            If sbUI.Length > 1 Then
                sbUI.Remove(sbUI.Length - 1, 1)
                ' Removed members are worked out only for existing rooms and before
                ' AddChatRoomUser, while gLS still returns the previous membership. Any stored
                ' user whose ID text is missing from the new ID list has its key collected.
                If Not newRoom Then
                    Dim storedUsers As List(Of OMLSDB.DTO.ChatRoomUser) = gLS.GetChatRoomUser(name)
                    Dim memberIds As String() = sbUI.ToString.Split(","c)
                    Dim removedKeys As New System.Text.StringBuilder

                    For Each k As OMLSDB.DTO.ChatRoomUser In storedUsers
                        If Not memberIds.Contains(CStr(k.UserID.Value)) Then
                            removedKeys.AppendFormat("{0},", k.UserKey)
                        End If
                    Next
                    If removedKeys.Length > 1 Then
                        removedKeys.Remove(removedKeys.Length - 1, 1)
                        _removingUser = removedKeys.ToString
                    End If
                End If
            End If
            ' Sends the whole member list at once; the trailing separators of sb and sbNames were
            ' already trimmed.
            gLS.AddChatRoomUser(chatRoomID, sb.ToString)
            If sbNames.Length > 2 Then
                sbNames.Remove(sbNames.Length - 2, 2)
            End If
            Return True
        Catch ex As Exception
            ' Any failure is shown to the user and returns the default False, so btnOk_Click keeps
            ' the form open.
            MsgBox(ex.Message, , "PrivoRio")
        End Try
    End Function

    Private Shared Sub RemoveRemainingUser(roomKey As String, users As String)
        Dim storedUsers As List(Of OMLSDB.DTO.ChatRoomUser) = gLS.GetChatRoomUser(roomKey)
        Dim memberIds As String() = users.ToString.Split(","c)

        Try
            For Each k As OMLSDB.DTO.ChatRoomUser In storedUsers
                Dim isMember As Boolean = memberIds.Contains(CStr(k.UserID.Value))
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub MoveItemsToGroupUsers()
        Try
            For Each itm As DataGridViewRow In Me.dgvGUsers.SelectedRows
                ' A DataGridViewRow can belong to only one grid, so it leaves the source grid
                ' before being added to the target.
                ' Deselected while still in its grid: Mono refuses Selected on a detached row.
                itm.Selected = False
                dgvGUsers.Rows.Remove(itm)
                dgvGroupusers.Rows.Add(itm)
                ' After Add, itm.Index is the row's index in the member grid, so every newly added
                ' user starts as member "M".
                SetRoleToListItem(itm.Index, "M")
            Next
            dgvGroupusers.ClearSelection()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub MoveItemsToUsers()
        Try
            For Each itm As DataGridViewRow In dgvGroupusers.SelectedRows
                dgvGroupusers.Rows.RemoveAt(itm.Index)
                dgvGUsers.Rows.Add(itm)
                ' Rows going back to the left grid are reset to "M", which also swaps any manager
                ' icon for the plain one.
                SetRoleToListItem(dgvGUsers, itm.Index, "M")
            Next
            dgvGroupusers.ClearSelection()
        Catch ex As Exception

        End Try
    End Sub

    Private Function GetGenderImage(ByVal gender As String) As Image
        Return ListViewSmallImageList.Images($"MALE")
    End Function

    ''' <summary>
    ''' Owners and admins get the "_MANAGER" variant of the image key; every other role gets the
    ''' base image.
    ''' </summary>
    Private Function GetRoleImage(role As String, gender As String) As Image
        Dim prefix = "MALE"

        Select Case role
            Case "O", "A"
                Return ListViewSmallImageList.Images($"{prefix}_MANAGER")
            Case Else
                Return ListViewSmallImageList.Images($"{prefix}")
        End Select
    End Function

    Private Function ChatRoomExists(gname As String, Optional gid As Integer = -1) As Boolean
        ' Collapses the result of gLS.CheckChatRoom, which checks the name against rooms other
        ' than gid, into a plain Boolean.
        Return If(gLS.CheckChatRoom(gid, gname), True, False)
    End Function

    ''' <summary>
    ''' Returns the first item whose Text matches str exactly and with the same case. When nothing
    ''' matches, it returns the function's default, Nothing.
    ''' </summary>
    Private Function FinditemInListview(lsv As ListView, str As String) As ListViewItem
        Try
            For Each itm As ListViewItem In lsv.Items
                If itm.Text.Equals(str) Then
                    Return itm
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function CreateRoomKey() As String
        ' The key is the current local time to the second as 14 digits, followed by a fixed domain
        ' suffix.
        Return $"{Now.ToString("yyyyMMddHHmmss")}@conference.com"
    End Function

    Private Sub SetRoleToListItem(row As Integer, role As String)
        SetRoleToListItem(dgvGroupusers, row, role)
    End Sub

    ''' <summary>
    ''' Role and icon change together. Refresh is needed because the custom painting reads
    ''' userCell.Image and would not otherwise redraw straight away.
    ''' </summary>
    Private Sub SetRoleToListItem(dGrid As DataGridView, row As Integer, role As String)
        Dim userCell = DirectCast(dGrid(0, row), TextAndImageCell)
        userCell.Image = GetRoleImage(role, userCell.Gender)
        userCell.Role = role
        dGrid.Refresh()
    End Sub

    Private Sub dgvGroupusers_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvGroupusers.CellMouseDown
        ' A row index of -1 is the header row, which gets no menu.
        If e.Button = Windows.Forms.MouseButtons.Right AndAlso e.RowIndex >= 0 Then
            Dim cellRect = dgvGroupusers.GetCellDisplayRectangle(0, e.RowIndex, True)
            If Not DirectCast(dgvGroupusers(0, e.RowIndex), TextAndImageCell).Value.ToString.Equals("") Then
                ' Admins and owners are offered only the remove-admin item and members only the
                ' make-admin item; any other role gets no menu. The menu handlers act on
                ' SelectedRows, not on the clicked row.
                Select Case DirectCast(dgvGroupusers(0, e.RowIndex), TextAndImageCell).Role
                    Case "A", "O"
                        mnuAdmin.Visible = False
                        mnuremoveadmin.Visible = True
                        mnuSetAdmin.Show(dgvGroupusers, cellRect.Left + 40, cellRect.Top)
                    Case "M"
                        mnuAdmin.Visible = True
                        mnuremoveadmin.Visible = False
                        mnuSetAdmin.Show(dgvGroupusers, cellRect.Left + 40, cellRect.Top)
                End Select
            End If
        End If
    End Sub

    Private Sub RenderCellText(color1 As Color, color2 As Color, e As DataGridViewCellPaintingEventArgs, dgv As DataGridView, search As Boolean)
        Dim sText As String
        Dim userCell As TextAndImageCell
        Dim dimg As Drawing.Image

        ' Draws the icon unscaled at the cell's top-left with a small inset, then the text 16
        ' pixels to the right. The text colour depends only on selection (white when selected,
        ' black otherwise) and always uses dgvGUsers' font.
        sText = e.FormattedValue.ToString()
        userCell = DirectCast(dgv(e.ColumnIndex, e.RowIndex), TextAndImageCell)
        dimg = userCell.Image
        e.Graphics.DrawImageUnscaled(dimg, e.CellBounds.X + 2, e.CellBounds.Y + 1)

        Dim pt As Point = New Point(e.CellBounds.X + 16, e.CellBounds.Y + 2)
        Dim clr As Drawing.Color
        If userCell.Selected = True Then
            clr = Color.White
        Else
            clr = Color.Black
        End If

        TextRenderer.DrawText(e.Graphics, sText, Me.dgvGUsers.Font, pt, clr)
    End Sub

    Private Sub dgvGroupusers_CellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs) Handles dgvGroupusers.CellPainting
        ' Paints the background, border and selection but leaves out the content, which
        ' RenderCellText then draws. Handled = True keeps the grid from painting its default text
        ' over it.
        e.Paint(e.CellBounds, DataGridViewPaintParts.All And Not DataGridViewPaintParts.ContentForeground)
        Try
            RenderCellText(Color.Black, Color.Gray, e, sender, False)
            ' If RenderCellText throws (for example on the header row, where dgv(column, -1) is
            ' out of range), Handled stays False and the grid paints the cell normally.
            e.Handled = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub dgvGUsers_CellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs) Handles dgvGUsers.CellPainting
        e.Paint(e.CellBounds, DataGridViewPaintParts.All And Not DataGridViewPaintParts.ContentForeground)
        Try
            RenderCellText(Color.Black, Color.Gray, e, sender, False)
            e.Handled = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub dgvGUsers_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvGUsers.KeyDown
        Try
            ' Type-to-find: any key except Ctrl clears the selection and selects the first row
            ' whose name starts with the key's letter. Pressing A (KeyCode 65) gives "A", so the
            ' grid jumps to the first name beginning with a or A in sorted order. With no match,
            ' nothing stays selected.
            If e.KeyCode <> Keys.ControlKey Then
                dgvGUsers.ClearSelection()
                Dim rw As DataGridViewRow = dgvGUsers.Rows.Cast(Of DataGridViewRow)().Where(Function(r) r.Cells(0).Value.ToString().StartsWith(UCase(Chr(e.KeyCode)), StringComparison.OrdinalIgnoreCase)).FirstOrDefault()
                If rw Is Nothing Then Exit Sub
                rw.Selected = True
                dgvGUsers.FirstDisplayedScrollingRowIndex = rw.Index
                dgvGUsers.Refresh()
            End If
        Catch ex As Exception
            AppendFile(NameOf(dgvGUsers_KeyDown), ex)
        End Try
    End Sub

    Private Sub mnuAdmin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAdmin.Click
        For Each k As DataGridViewRow In dgvGroupusers.SelectedRows
            SetRoleToListItem(k.Index, "A")
        Next
    End Sub

    Private Sub mnuremoveadmin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuremoveadmin.Click
        For Each k As DataGridViewRow In dgvGroupusers.SelectedRows
            SetRoleToListItem(k.Index, "M")
        Next
    End Sub

    Private Sub lblAdd_Click(sender As Object, e As EventArgs) Handles lblAdd.Click
        MoveItemsToGroupUsers()
        ' Re-sorts because moved rows are appended at the bottom of the target grid.
        dgvGroupusers.Sort(New ListViewSorter)
    End Sub

    Private Sub lblRemove_Click(sender As Object, e As EventArgs) Handles lblRemove.Click
        MoveItemsToUsers()
        dgvGUsers.Sort(New ListViewSorter)
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs)
        MoveItemsToGroupUsers()
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs)
        MoveItemsToUsers()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        Cursor = Cursors.WaitCursor
        If SaveChatRoom() Then
            ' WebAPIClient is called only after a successful save, with the key and removed-user
            ' list that AddChatRoomToDB recorded.
            WebAPIClient.UpdateChatRoom(_roomKey, _removingUser)
            Cursor = Cursors.Default
            DialogResult = DialogResult.OK
            Close()
        Else
            ' The cursor is restored on both paths; on failure the form stays open so the user can
            ' correct the input.
            Cursor = Cursors.Default
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
