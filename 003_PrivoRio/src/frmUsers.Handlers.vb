Imports OM.Common
Imports OM.User
Imports OM.Packet

''' <summary>
''' The contact list's mouse, tab and menu handlers: a click opens the chat of a row, a right
''' click shows the menu for the kind of row (contact, department, custom group, chat room,
''' assistant), and the menu items open the screens they name.
''' </summary>
Partial Public Class frmUsers

#Region "Grid mouse"

    ''' <summary>The row of a click; its kind is in the cell's Tag (U, OU, G, O, CG, C, CU, AI, AIU, A...).</summary>
    Private Function GetCell(dgv As DataGridView, rowIndex As Integer) As TextAndImageCell
        If rowIndex < 0 OrElse rowIndex >= dgv.RowCount Then Return Nothing
        Return TryCast(dgv.Item(0, rowIndex), TextAndImageCell)
    End Function

    Private Function GetSelectedCell() As TextAndImageCell
        Return GetCell(GetDataGridVisible(), SelIndex)
    End Function

    Private Shared Function IsHeaderRow(cell As TextAndImageCell) As Boolean
        Dim kind As String = CStr(cell.Tag)
        Return kind = "G" OrElse kind = "O" OrElse kind = "CG" OrElse kind = "C" OrElse kind = "AI"
    End Function

    ''' <summary>Marks the row under the mouse (SelIndex); Ctrl adds contacts to the multi-selection; a right click shows the menu.</summary>
    Private Sub dgvUsers_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvUsers.CellMouseDown, dgvFilterUsers.CellMouseDown
        Try
            Dim dgv = DirectCast(sender, DataGridView)
            Dim cell = GetCell(dgv, e.RowIndex)
            If cell Is Nothing Then Exit Sub
            _ctrlkeyheld = (Control.ModifierKeys And Keys.Control) = Keys.Control
            _rightbutton = e.Button = MouseButtons.Right
            If Not _ctrlkeyheld Then
                For Each i In _ctrlSelectedUsers.Keys
                    Dim c = GetCell(dgv, CInt(i))
                    If c IsNot Nothing Then c.mrow = False
                Next
                _ctrlSelectedUsers.Clear()
                Dim old = GetCell(dgv, SelIndex)
                If old IsNot Nothing AndAlso SelIndex <> e.RowIndex Then old.mrow = False
            ElseIf cell.User AndAlso cell.UserId > 0 Then
                If _ctrlSelectedUsers.ContainsKey(e.RowIndex) Then _ctrlSelectedUsers.Remove(e.RowIndex) Else _ctrlSelectedUsers.Add(e.RowIndex, cell.ckey)
            End If
            SelIndex = e.RowIndex
            Selrowkey = cell.ckey
            cell.mrow = True
            userInitiatedSelection = True
            dgv.Invalidate()
            If _rightbutton Then
                Dim p = dgv.PointToClient(Control.MousePosition)
                ShowMenuInUserlist(dgv, e.RowIndex, p.X, p.Y)
            End If
        Catch ex As Exception
            LogData("dgvUsers_CellMouseDown", ex)
        End Try
    End Sub

    ''' <summary>
    ''' A left click on a header opens or closes its group; on a contact, chat room or assistant it
    ''' opens the chat (with "single click to chat" at once, else on the second click, which may come as a double click).
    ''' </summary>
    Private Sub dgvUsers_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvUsers.CellMouseClick, dgvFilterUsers.CellMouseClick, dgvUsers.CellMouseDoubleClick, dgvFilterUsers.CellMouseDoubleClick
        Try
            If e.Button <> MouseButtons.Left OrElse _ctrlkeyheld Then Exit Sub
            Dim dgv = DirectCast(sender, DataGridView)
            Dim cell = GetCell(dgv, e.RowIndex)
            If cell Is Nothing Then Exit Sub
            If IsHeaderRow(cell) Then
                ' once the grid has finished its click: the group's rows change the row count
                If dgv Is dgvUsers Then BeginInvoke(New MethodInvoker(Sub() ExpandHideGroups(dgv, e.RowIndex, cell.GroupName, cell.Tag)))
                Exit Sub
            End If
            Dim isDoubleClick = Now.Subtract(_doubleClickTime).TotalMilliseconds <= SystemInformation.DoubleClickTime AndAlso _selU = cell.ckey
            _doubleClickTime = Now
            _selU = cell.ckey
            If CLICK_CHAT OrElse isDoubleClick Then
                _doubleClickTime = DateTime.MinValue
                StartDelayOpenChatTimer(cell.ckey)
            End If
        Catch ex As Exception
            LogData("dgvUsers_CellMouseClick", ex)
        End Try
    End Sub

    ''' <summary>A click below the rows clears the selection; a right click there shows the list's own menu.</summary>
    Private Sub dgvUsers_MouseDown(sender As Object, e As MouseEventArgs) Handles dgvUsers.MouseDown, dgvFilterUsers.MouseDown
        Try
            Dim dgv = DirectCast(sender, DataGridView)
            If dgv.HitTest(e.X, e.Y).RowIndex >= 0 Then Exit Sub
            Dim old = GetCell(dgv, SelIndex)
            If old IsNot Nothing Then old.mrow = False
            SelIndex = -1
            Selrowkey = String.Empty
            dgv.ClearSelection()
            dgv.Invalidate()
            If e.Button = MouseButtons.Right Then
                SetUserMenuItems(Nothing)
                mnuUser.Show(dgv, e.Location)
            End If
        Catch ex As Exception
            LogData("dgvUsers_MouseDown", ex)
        End Try
    End Sub

    ''' <summary>The grid paints the background; RenderCellText draws the row (photo, name, status, unread marks).</summary>
    Private Sub dgvUsers_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvUsers.CellPainting, dgvFilterUsers.CellPainting
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
        Try
            e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
            RenderCellText(Color.Black, Color.Gray, e, DirectCast(sender, DataGridView), sender Is dgvFilterUsers)
            e.Handled = True
        Catch ex As Exception
            LogData("dgvUsers_CellPainting", ex)
        End Try
    End Sub

    ''' <summary>The menu closed: the row loses its right-click mark.</summary>
    Private Sub mnuUser_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs) Handles mnuUser.Closed
        Try
            _rightbutton = False
            Dim cell = GetSelectedCell()
            If cell IsNot Nothing Then cell.mouserightclickrow = False
            GetDataGridVisible().Invalidate()
        Catch ex As Exception
            LogData("mnuUser_Closed", ex)
        End Try
    End Sub

    ''' <summary>Shows the items that fit the kind of row (Nothing: the list itself).</summary>
    Private Sub SetUserMenuItems(cell As TextAndImageCell)
        Dim kind As String = If(cell Is Nothing, String.Empty, CStr(cell.Tag))
        Dim isContact = cell IsNot Nothing AndAlso cell.UserId > 0 AndAlso (kind = "U" OrElse kind = "OU")
        Dim isDepartment = kind = "G" OrElse kind = "O"
        Dim isCustomGroup = kind = "CG" OrElse (cell IsNot Nothing AndAlso Not String.IsNullOrEmpty(cell.CustomGroupId) AndAlso isDepartment)
        Dim isRoom = kind = "CU"
        Dim isAssistant = kind = "AIU"
        Dim isMulti = _ctrlSelectedUsers.Count > 1
        mnuChat.Visible = isContact OrElse isRoom OrElse isAssistant
        mnuSendClipboardText.Visible = isContact OrElse isRoom
        mnuSendClipboardImage.Visible = isContact OrElse isRoom
        mnuSend.Visible = isContact
        mnuGroupChat.Visible = isDepartment OrElse isCustomGroup OrElse isMulti
        mnuChatGroups.Visible = False
        mnuAlertOnStatusChange.Visible = isContact
        If isContact Then mnuAlertOnStatusChange.Checked = AlertUserStatusChange.CheckUserExists(cell.UserId)
        mnuFavoriteGroup.Visible = kind = "G"
        If kind = "G" Then mnuFavoriteGroup.Checked = FavouriteHelper.CheckFavouriteGroupsExists(cell.GroupName)
        mnuFavoriteUser.Visible = False
        mnuMyGroup.Visible = isContact
        If isContact Then LoadMyGroupMenus(mnuMyGroup, cell.UserId)
        mnuEditGroup.Visible = isCustomGroup
        mnuDeleteGroup.Visible = isCustomGroup
        mnuAddAIChat.Visible = ALLOW_AI_ASSISTANTS AndAlso PluginServices.IsOboPluginEnabled()
        ' the Obo bot's row is no assistant of the user's: it can't be edited or deleted
        Dim isOwnAssistant = isAssistant AndAlso Not OM.Plugin.Func.IsOboChat(cell.ckey)
        mnuEditAIChat.Visible = isOwnAssistant
        mnuDeleteAIChat.Visible = isOwnAssistant
        mnuEditChatRoom.Visible = isRoom
        mnuDeleteChatRoom.Visible = isRoom
        mnuFavoriteChatRoom.Visible = False
        mnuMyFavoriteRoom.Visible = isRoom
        If isRoom Then LoadMyGroupMenus(mnuMyFavoriteRoom, 0, cell.ckey)
        mnuUserProperties.Visible = isContact
        mnuViewLog.Visible = isContact
        mnuShowOnlyOpenedChats.Checked = SHOWONLY_OPENEDCHATS
        mnuSortGroups.Checked = SORT_VIEW = SortType.Groups
        mnuSortName.Checked = SORT_VIEW = SortType.Name
        mnuSortGender.Checked = SORT_VIEW = SortType.Gender
        mnuShowProfilePicture.Checked = Not HIDE_PHOTO
        ' a separator shows only below items that show
        ToolStripSeparatorU.Visible = mnuChat.Visible
        ToolStripSeparator2.Visible = mnuGroupChat.Visible
        ToolStripSeparator4.Visible = mnuAlertOnStatusChange.Visible OrElse mnuFavoriteGroup.Visible OrElse mnuMyGroup.Visible
        sepMnuGroup.Visible = mnuEditGroup.Visible OrElse mnuAddAIChat.Visible OrElse mnuEditAIChat.Visible
        mnuRoomSep.Visible = isRoom
    End Sub

#End Region

#Region "Tabs"

    ''' <summary>The recent tab shows the number of its unread chats (kept in its Tag).</summary>
    Private Sub TabLabel_Paint(sender As Object, e As PaintEventArgs) Handles lblAllUser.Paint, lblFavouriteUser.Paint, lblRecent.Paint
        Try
            Dim lbl = DirectCast(sender, Label)
            If lbl IsNot lblRecent OrElse lbl.Tag Is Nothing OrElse CInt(lbl.Tag) <= 0 Then Exit Sub
            Dim count = CStr(lbl.Tag)
            Dim size = TextRenderer.MeasureText(count, lbl.Font)
            Dim r As New Rectangle(lbl.Width - size.Width - 6, 1, size.Width + 4, size.Height)
            e.Graphics.FillEllipse(Brushes.OrangeRed, r)
            TextRenderer.DrawText(e.Graphics, count, lbl.Font, r, Color.White, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        Catch ex As Exception
            LogData("TabLabel_Paint", ex)
        End Try
    End Sub

    Private Sub TabLabel_MouseHover(sender As Object, e As EventArgs) Handles lblAllUser.MouseHover, lblFavouriteUser.MouseHover, lblRecent.MouseHover
        DirectCast(sender, Label).Cursor = Cursors.Hand
    End Sub

    Private Sub TabLabel_MouseLeave(sender As Object, e As EventArgs) Handles lblAllUser.MouseLeave, lblFavouriteUser.MouseLeave, lblRecent.MouseLeave
        DirectCast(sender, Label).Cursor = Cursors.Default
    End Sub

    ''' <summary>The selected tab's label is blue, the others grey (as Actions.LoadDefaultMainOptions sets them).</summary>
    Private Sub SetTabColors()
        Dim selected = Color.FromArgb(3, 50, 204)
        lblAllUser.ForeColor = If(ALL_USERS_TAB_SELECTED, selected, Color.Gray)
        lblRecent.ForeColor = If(RECENT_TAB_SELECTED, selected, Color.Gray)
        lblFavouriteUser.ForeColor = If(Not ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED, selected, Color.Gray)
    End Sub

    ''' <summary>"No recent chats" / "No users": a click goes back to all contacts.</summary>
    Private Sub lblNouser_MouseClick(sender As Object, e As MouseEventArgs) Handles lblNouser.MouseClick
        If Not ALL_USERS_TAB_SELECTED Then ShowAllUsers()
    End Sub

#End Region

#Region "Menu"

    Private Function GetSelectedUser() As LUser
        Dim cell = GetSelectedCell()
        If cell Is Nothing OrElse cell.UserId <= 0 Then Return Nothing
        Return TryCast(UserCollection.GetUser(cell.UserId), LUser)
    End Function

    Private Sub mnuChat_Click(sender As Object, e As EventArgs) Handles mnuChat.Click
        ShowChat(GetDataGridVisible(), SelIndex)
    End Sub

    ''' <summary>Opens the chat of the row and sends the text on the clipboard there.</summary>
    Private Sub mnuSendClipboardText_Click(sender As Object, e As EventArgs) Handles mnuSendClipboardText.Click
        Try
            If Not Clipboard.ContainsText() Then Exit Sub
            Dim text = Clipboard.GetText()
            Dim chat = OpenChatOfSelectedRow()
            If chat IsNot Nothing Then chat.Send(text)
        Catch ex As Exception
            LogData("mnuSendClipboardText_Click", ex)
        End Try
    End Sub

    ''' <summary>Send ▸ File: the chat opens with its file chooser.</summary>
    Private Sub mnuFileS_Click(sender As Object, e As EventArgs) Handles mnuFileS.Click
        Try
            Dim chat = OpenChatOfSelectedRow()
            If chat IsNot Nothing Then chat.mnuMyComputerFiles.PerformClick()
        Catch ex As Exception
            LogData("mnuFileS_Click", ex)
        End Try
    End Sub

    ''' <summary>The chat of the selected contact or chat room, opened if needed and made the current one.</summary>
    Private Function OpenChatOfSelectedRow() As ChatMaster
        Dim cell = GetSelectedCell()
        If cell Is Nothing Then Return Nothing
        If CStr(cell.Tag) = "CU" Then Return ChatRoom.CreateChatRoomForm(ExClient.Client(), CLng(cell.chatroomid))
        Dim u = GetSelectedUser()
        If u Is Nothing Then Return Nothing
        Return Actions.OpenChatWindow(u)
    End Function

    ''' <summary>
    ''' A group chat with the Ctrl-selected contacts, the online members of a department, or the
    ''' members of a custom group.
    ''' </summary>
    Private Sub mnuGroupChat_Click(sender As Object, e As EventArgs) Handles mnuGroupChat.Click
        Try
            Dim cell = GetSelectedCell()
            If _ctrlSelectedUsers.Count > 1 Then
                Dim keys As New List(Of String)
                For Each jid As Jid In GetcontrolSelectionUsers()
                    keys.Add(jid.Bare)
                Next
                StartGroupChat(UserServices.GetUserList().Where(Function(u) keys.Contains(u.JKey.Bare)))
            ElseIf cell IsNot Nothing AndAlso Not String.IsNullOrEmpty(cell.CustomGroupId) Then
                CustomGroupChat(CInt(cell.CustomGroupId))
            ElseIf cell IsNot Nothing Then
                StartGroupChat(UserServices.GetUserList().Where(Function(u) u.Groupname = cell.GroupName AndAlso UserHelper.IsOnlineUser(u.UserStatus)))
            End If
        Catch ex As Exception
            LogData("mnuGroupChat_Click", ex)
        End Try
    End Sub

    Private Sub StartGroupChat(users As IEnumerable(Of UserInfo))
        Dim invite = users.Where(Function(u) u.UserId <> ExClient.Client().UserId).ToList()
        If invite.Count = 0 Then Exit Sub
        Dim roomKey As Jid = CreateRoomKey()
        Dim roomData As ChatMaster = ICHAT_TABS.OpenGroupChat(roomKey, True, True, False, True, "", False, True, "", False)
        Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(roomData, roomKey.Bare)
        For Each u In invite
            ExtendsGroupChat.InviteUser(roomData, xArg, u.JKey, True)
        Next
        If dgvFilterUsers.Visible Then HideFilterUsers()
    End Sub

    ''' <summary>Alert On Status Change: the contact's next status change opens (or alerts) their chat.</summary>
    Private Sub mnuAlertOnStatusChange_Click(sender As Object, e As EventArgs) Handles mnuAlertOnStatusChange.Click
        Try
            Dim u = GetSelectedUser()
            If u Is Nothing Then Exit Sub
            If AlertUserStatusChange.CheckUserExists(u.UserId) Then
                AlertUserStatusChange.RemoveUser(u.UserId)
            Else
                AlertUserStatusChange.AddUser(u.UserId)
            End If
        Catch ex As Exception
            LogData("mnuAlertOnStatusChange_Click", ex)
        End Try
    End Sub

    ''' <summary>Favorite Department: the department goes to (or leaves) the favourites, which the list sorts first.</summary>
    Private Sub mnuFavoriteGroup_Click(sender As Object, e As EventArgs) Handles mnuFavoriteGroup.Click
        Try
            Dim cell = GetSelectedCell()
            If cell Is Nothing Then Exit Sub
            If FavouriteHelper.CheckFavouriteGroupsExists(cell.GroupName) Then
                FavouriteHelper.RemoveFavouriteGroups(cell.GroupName)
            Else
                FavouriteHelper.AddFavouriteGroups(cell.GroupName)
            End If
            UserSettings.SetFavouriteGroups(New FavouriteGroups With {.FavouriteGroups = FavouriteHelper.GetFavouriteGroups()})
            ReloadTab()
        Catch ex As Exception
            LogData("mnuFavoriteGroup_Click", ex)
        End Try
    End Sub

    Private Sub mnuUserProperties_Click(sender As Object, e As EventArgs) Handles mnuUserProperties.Click
        Actions.OpenUserProperties(GetSelectedUser())
    End Sub

    ''' <summary>View Log of the selected contact.</summary>
    Private Sub mnuViewLog_Click(sender As Object, e As EventArgs) Handles mnuViewLog.Click
        Try
            Dim u = GetSelectedUser()
            If u Is Nothing Then Exit Sub
            Actions.OpenViewLogForm(Nothing, u.Name)
        Catch ex As Exception
            LogData("mnuViewLog_Click", ex)
        End Try
    End Sub

    Private Sub mnuOpenReceivedFolder_Click(sender As Object, e As EventArgs) Handles mnuOpenReceivedFolder.Click
        frmMain.OpenReceivedFolder()
    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As EventArgs) Handles mnuSsettings.Click, mnuSetttings.Click
        frmMain.ShowSettingsForm()
    End Sub

    Private Sub mnuSignout_Click(sender As Object, e As EventArgs) Handles mnuSignout.Click
        frmMain.ApplicationSignout()
    End Sub

    ''' <summary>Show Only Opened Chats: the recent tab lists only the chats opened in this session.</summary>
    Private Sub mnuShowOnlyOpenedChats_Click(sender As Object, e As EventArgs) Handles mnuShowOnlyOpenedChats.Click
        Try
            SHOWONLY_OPENEDCHATS = Not SHOWONLY_OPENEDCHATS
            mnuShowOnlyOpenedChats.Checked = SHOWONLY_OPENEDCHATS
            OMDB.SaveSettingstoDB("ShowOnlyOpenedChats", CStr(SHOWONLY_OPENEDCHATS))
            If RECENT_TAB_SELECTED Then ShowRecentUsers()
        Catch ex As Exception
            LogData("mnuShowOnlyOpenedChats_Click", ex)
        End Try
    End Sub

    ''' <summary>Sort By ▸ Departments / Name / Gender: kept as the sort setting, the list is built again.</summary>
    Private Sub mnuSort_Click(sender As Object, e As EventArgs) Handles mnuSortGroups.Click, mnuSortName.Click, mnuSortGender.Click
        Try
            SORT_VIEW = If(sender Is mnuSortName, SortType.Name, If(sender Is mnuSortGender, SortType.Gender, SortType.Groups))
            mnuSortGroups.Checked = SORT_VIEW = SortType.Groups
            mnuSortName.Checked = SORT_VIEW = SortType.Name
            mnuSortGender.Checked = SORT_VIEW = SortType.Gender
            SaveDisplayOptions("", CStr(CInt(SORT_VIEW)))
            If ALL_USERS_TAB_SELECTED Then ShowAllUsers()
        Catch ex As Exception
            LogData("mnuSort_Click", ex)
        End Try
    End Sub

    ''' <summary>View ▸ Popup / Tabbed / Single: the chat window view.</summary>
    Private Sub mnuWindowView_Click(sender As Object, e As EventArgs) Handles mnuPopup.Click, mnuTabbed.Click, mnuSingle.Click
        Try
            Dim view As String = If(sender Is mnuPopup, WindowViewType.Popup.ToString(), If(sender Is mnuTabbed, WindowViewType.Tabbed.ToString(), WindowViewType.Single.ToString()))
            SaveDisplayOptions(view, "")
            Actions.ApplyDisplayOptionChanges(False, SHOW_RECENT_USERS, False, False, True, view)
        Catch ex As Exception
            LogData("mnuWindowView_Click", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The Gender view lists the contacts as the Name view does, each kind of row (online, offline)
    ''' ordered by the users' Gender (from their vCard) before the list's own order.
    ''' </summary>
    Public Class GenderComparer
        Inherits Comparer(Of String)

        Private ReadOnly _rowComparer As New CDataGridViewComparer(False)

        Public Overrides Function Compare(x As String, y As String) As Integer
            Dim fx = x.Split({"|^|"}, StringSplitOptions.None)
            Dim fy = y.Split({"|^|"}, StringSplitOptions.None)
            If fx.Length > 3 AndAlso fy.Length > 3 AndAlso fx(1) = fy(1) AndAlso (fx(1) = "U" OrElse fx(1) = "OU") Then
                Dim c = String.Compare(GenderOf(fx(3)), GenderOf(fy(3)), StringComparison.OrdinalIgnoreCase)
                If c <> 0 Then Return c
            End If
            Return _rowComparer.Compare(x, y)
        End Function

        Private Shared Function GenderOf(key As String) As String
            Dim u = TryCast(UserCollection.GetUser(UserID(key)), LUser)
            Return If(u?.Gender, String.Empty)
        End Function
    End Class

    Private Sub mnuMailS_Click(sender As Object, e As EventArgs) Handles mnuMailS.Click, mnuGroupMail.Click
        OpenMailPlugin("Mail")
    End Sub

    Private Sub mnuAnnouncementS_Click(sender As Object, e As EventArgs) Handles mnuAnnouncementS.Click, mnuGroupAnnouncement.Click
        OpenMailPlugin("Announcement")
    End Sub

    ''' <summary>
    ''' Send ▸ Mail / Announcement (and the group items): the Mail plug-in, which also writes the
    ''' announcements, opens its list and a new item for the selected contact, or for the members of
    ''' the selected department or custom group, as a chat's Add Task opens a plug-in for its key.
    ''' </summary>
    Private Sub OpenMailPlugin(pluginName As String)
        Try
            Dim cell = GetSelectedCell()
            If cell Is Nothing Then Exit Sub
            Dim keys As IEnumerable(Of String)
            If cell.User AndAlso cell.UserId > 0 Then
                keys = {cell.ckey}
            ElseIf Not String.IsNullOrEmpty(cell.CustomGroupId) Then
                Dim members = OMDB.GetCustomGroupUsers(CLng(cell.CustomGroupId))
                keys = UserServices.GetUserList().Where(Function(u) members.Any(Function(g) g.ServerUserID = u.UserId OrElse (Not String.IsNullOrEmpty(g.GroupName) AndAlso g.GroupName = u.Groupname))).Select(Function(u) u.JKey.Bare)
            Else
                keys = UserServices.GetUserList().Where(Function(u) u.Groupname = cell.GroupName).Select(Function(u) u.JKey.Bare)
            End If
            keys = keys.Where(Function(k) UserID(k) <> ExClient.Client().UserId).ToList()
            If Not keys.Any() Then Exit Sub
            frmMain.OpenListForm("OM.Mail.frmMail")
            Dim m As New OM.Packet.protocol.client.Message With {.Id = String.Join(",", keys)}
            m.SetAttribute("selectmenu", 1)
            m.SetAttribute("mail", If(pluginName = "Announcement", "A", "M"))
            PluginServices.SendMessageToPlugin(pluginName, m)
        Catch ex As Exception
            LogData("OpenMailPlugin", ex)
        End Try
    End Sub

#End Region

#Region "Chat rooms and assistants"

    Private Sub mnuAddChatRooms_Click(sender As Object, e As EventArgs) Handles mnuAddChatRooms.Click
        ExtendsGroupChat.OpenCustomGroups(False, True, "", "", 0, True)
    End Sub

    Private Sub mnuEditChatRoom_Click(sender As Object, e As EventArgs) Handles mnuEditChatRoom.Click
        Try
            Dim cell = GetSelectedCell()
            If cell Is Nothing OrElse CStr(cell.Tag) <> "CU" Then Exit Sub
            Dim room = OMDB.GetChatRoom(CLng(cell.chatroomid))
            If room Is Nothing Then Exit Sub
            ExtendsGroupChat.OpenCustomGroups(False, True, cell.ckey, room.GetRoomName, CInt(cell.chatroomid), True)
        Catch ex As Exception
            LogData("mnuEditChatRoom_Click", ex)
        End Try
    End Sub

    ''' <summary>Remove From Chat Room: the user leaves the room (server, local database, list).</summary>
    Private Sub mnuDeleteChatRoom_Click(sender As Object, e As EventArgs) Handles mnuDeleteChatRoom.Click
        Try
            Dim cell = GetSelectedCell()
            If cell Is Nothing OrElse CStr(cell.Tag) <> "CU" Then Exit Sub
            If MessageBox.Show(ChangeLanguageForText("Remove from the chat room?"), PRODUCT_NAME, MessageBoxButtons.YesNo) <> DialogResult.Yes Then Exit Sub
            ChatRoom.RequestDeleteChatRoom(CInt(cell.chatroomid))
        Catch ex As Exception
            LogData("mnuDeleteChatRoom_Click", ex)
        End Try
    End Sub

    ''' <summary>The assistant's settings open in the Obo plug-in (opensetting, id 0 for a new one).</summary>
    Private Sub SendToObo(attribute As String, aiChatID As Long)
        Dim m As New OM.Packet.protocol.client.Message With {.Id = CStr(aiChatID)}
        m.SetAttribute(attribute, "1")
        PluginServices.SendMessageToPlugin("Obo", m)
    End Sub

    Private Function GetSelectedAIChatID() As Long
        Dim cell = GetSelectedCell()
        Dim id As Long
        If cell IsNot Nothing AndAlso CStr(cell.Tag) = "AIU" Then Long.TryParse(OM.Plugin.Func.GetKeyFromPluginGroupChatKey("Obo", cell.ckey), id)
        Return id
    End Function

    Private Sub mnuAddAIChat_Click(sender As Object, e As EventArgs) Handles mnuAddAIChat.Click
        SendToObo("opensetting", 0)
    End Sub

    Private Sub mnuEditAIChat_Click(sender As Object, e As EventArgs) Handles mnuEditAIChat.Click
        Dim id = GetSelectedAIChatID()
        If id > 0 Then SendToObo("opensetting", id)
    End Sub

    ''' <summary>Delete Assistant: it is made inactive, its chat closes and its row goes.</summary>
    Private Sub mnuDeleteAIChat_Click(sender As Object, e As EventArgs) Handles mnuDeleteAIChat.Click
        Try
            Dim id = GetSelectedAIChatID()
            If id <= 0 Then Exit Sub
            Dim aiChat = OMDB.GetAIChat(id)
            If aiChat Is Nothing Then Exit Sub
            If MessageBox.Show(String.Format(ChangeLanguageForText("Delete {0}?"), aiChat.AIChatName), PRODUCT_NAME, MessageBoxButtons.YesNo) <> DialogResult.Yes Then Exit Sub
            aiChat.IsActive = False
            OMDB.UpdateAIChat(aiChat)
            SendToObo("deletechat", id)
            DeleteAIChatInGrid(OM.Plugin.Func.GetPluginGroupChatKey("Obo", CStr(id)))
        Catch ex As Exception
            LogData("mnuDeleteAIChat_Click", ex)
        End Try
    End Sub

#End Region

End Class
