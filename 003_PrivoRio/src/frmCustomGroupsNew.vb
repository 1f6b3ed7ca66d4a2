Imports System.IO
Imports OM.Common
Imports OM.User

Public Class frmCustomGroupsNew

#Region "Events"
    Public Event GroupSaved(ByVal cGroup As OM.OMDB.DTO.CustomGroup, ByVal memberCount As Integer, isEdit As Boolean)
    ''' <summary>
    ''' Raised only at the end of a successful chat-room save, with the id returned by the local
    ''' store and the typed room name.
    ''' </summary>
    Public Event ChatRoomSaved(ByVal roomId As Integer, ByVal roomName As String)
    ''' <summary>
    ''' Matches the IqGrabber callback signature, so SubmitChatRoomFormResult can pass itself to
    ''' BeginInvoke and rerun on the UI thread.
    ''' </summary>
    Public Delegate Sub DelegateSubmitChatRoomForm(ByVal sender As Object, ByVal pres As OM.Packet.protocol.client.IQ, ByVal data As Object)
#End Region

#Region "Fields"
    ''' <summary>
    ''' The settings-screen item for the custom group being edited. The server reply handler removes
    ''' this control before it adds a freshly built one.
    ''' </summary>
    Private _grpEdit As GroupItem
    Private _removeUser As Boolean
    ''' <summary>
    ''' Set in Load. AddChatRoomToDB and SubmitChatRoomForm read its UserId and JKey, so a save can
    ''' only work after Load has run.
    ''' </summary>
    Private _currentUser As OM.User.UserInfo
    Private _lvwEdit As ListViewItem
    ''' <summary>
    ''' These two flags pick the mode. Chat-room mode takes precedence in the Save dispatch, and
    ''' both False means picker mode.
    ''' </summary>
    Private _cgroups As Boolean = False
    Private _chattroom As Boolean = False
    Private _mnuchatroom As Boolean = False
    ''' <summary>
    ''' Key of the group-chat tab whose participants picker mode lists and changes.
    ''' </summary>
    Private _chattkey As String
    ''' <summary>
    ''' A non-blank value means an existing room is being edited. SaveChatRoom uses this to choose
    ''' which duplicate-name check to run.
    ''' </summary>
    Private _editroomname As String = String.Empty
    ''' <summary>
    ''' Zero for a new room. AddChatRoomToDB replaces it with the id returned by AddChatRoom, so
    ''' after a save it always names the stored room.
    ''' </summary>
    Private _chatroomid As Int32 = 0
    ''' <summary>
    ''' Local custom-group id set by EditCusGroup. A positive value makes SaveGroup update the group
    ''' instead of adding one.
    ''' </summary>
    Private _editID As Long
    ''' <summary>
    ''' Bare room address, read from the store on edit or generated by CreateRoom for a new room.
    ''' Every later step addresses the room by this value.
    ''' </summary>
    Private _roomKey As String
    ''' <summary>
    ''' The room name as loaded, passed to EditChatRoomsInGrid together with the new name.
    ''' </summary>
    Private _oldchatroom As String
    ''' <summary>
    ''' Nullable. EditChatRoom turns a missing stored value into True, and SubmitChatRoomForm sends
    ''' it as the "notify" attribute.
    ''' </summary>
    Private _isNotificationEnabled As Boolean? = True
    ''' <summary>
    ''' When False, picker mode leaves out offline users, and also mobile users unless
    ''' DISPLAY_MOBILE_STATUS_ONLINE is set.
    ''' </summary>
    Private _addofflineuseringc As Boolean = False
    ''' <summary>
    ''' File name of the photo shown. OnSetImage sets the temporary name, SaveChatRoomPhoto sets the
    ''' final name, clearing sets it to empty, and pctPhoto_Click opens the file it names.
    ''' </summary>
    Private _photoKey As String
#End Region

    ''' <summary>
    ''' Stores the mode and settings, then shrinks the designer layout for the modes that lack
    ''' panels. The labels and icons are chosen here, and ChangeLanguage in Load only retitles
    ''' custom-group mode.
    ''' </summary>
    Public Sub New(ByVal customgroup As Boolean, ByVal chatrooms As Boolean, Optional chatkey As String = "", Optional EditRoomName As String = "", Optional chatroomid As Int32 = 0, Optional mnuchatroom As Boolean = False, Optional addofflineusergc As Boolean = True, Optional removeuser As Boolean = False, Optional role As String = "")

#Region "Initialize Control"
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DoubleBuffered = True
        DoubleBufferedToAllControls(Me)
#End Region

        _removeUser = removeuser

        _cgroups = customgroup
        _chattroom = chatrooms



        ' Outside chat-room mode the settings and photo panels are hidden and their heights
        ' removed. For example, with pnlTop 150, pnlNameTop 40 and pnlSettings 60, TopPanelHeight
        ' is 110 and the form loses 170 pixels.
        If chatrooms = False Then
            ' Both heights are read before pnlTop is resized, because the later assignment changes
            ' the value this line depends on.
            Dim TopPanelHeight As Integer = pnlTop.Height - pnlNameTop.Height
            Dim SettingsPanelHeight As Integer = pnlSettings.Height
            pnlSettings.Visible = False
            pnlPhotoTop.Visible = False
            pnlTop.Height = pnlNameTop.Height
            pnlBottom.Height = pnlBottom.Height - SettingsPanelHeight
            tplButtons.Top = tplButtons.Top - SettingsPanelHeight
            Me.Height = Me.Height - TopPanelHeight - SettingsPanelHeight
        Else
            pnlSettings.Visible = True
        End If

        _chattkey = chatkey
        _editroomname = EditRoomName
        _mnuchatroom = mnuchatroom
        _chatroomid = chatroomid

        ' Recorded only when positive. EditChatRoom falls back to SelectedRoomId when _chatroomid
        ' is not positive.
        If chatroomid > 0 Then
            SelectedRoomId = chatroomid
        End If

        _addofflineuseringc = addofflineusergc
        Me.Icon = My.Resources.GCicon1
        SearchUserBox.ShowUsersCountInGroup = False
        SearchUserBox.ShowGroupInSearch = False
        SearchUserBox.IsShowRole = _chattroom
        ' Only picker mode tracks removals, which lblCancelSettings_Click turns into RemoveUser
        ' calls on the group chat.
        If _chattroom = False AndAlso _cgroups = False Then
            SearchUserBox.WantRemovedUsers = True
        End If

        ' In picker mode pnlTop is already reduced to pnlNameTop's height by the branch above.
        ' Hiding it then removes that remaining height as well.
        Dim formHeight As Short = Me.Height
        If _cgroups = False AndAlso _chattroom = False Then
            lblTitle.Text = ChangeLanguageForText("Choose Users") & " - " & PRODUCT_NAME
            pnlTop.Visible = False
            lblSaveSettings.Visible = False
            lblCancelSettings.Text = ChangeLanguageForText("Ok")
            pnlCenter.Padding = New Padding(pnlCenter.Padding.Left, pnlCenter.Padding.Top + 5, pnlCenter.Padding.Right, pnlCenter.Padding.Bottom)
            formHeight = formHeight - pnlTop.Height
        End If
        Me.Height = formHeight

        ' Chat-room mode overrides the title and icon set above and gives the form its own taskbar
        ' button.
        If _chattroom = True Then
            lblOMicon.Image = My.Resources.hash_dark_18
            lblTitle.Text = ChangeLanguageForText("Chat Room") & " - " & PRODUCT_NAME
            lblGroupName.Text = ChangeLanguageForText("Chat Room") & " "
            Me.ShowInTaskbar = True
            Me.Icon = My.Resources.hash_16
        End If
        If _cgroups = True Then
            lblGroupName.Text = ChangeLanguageForText("Group Name") & " "
        End If
    End Sub

    ''' <summary>
    ''' This runs from Load, after the constructor. The title is set here only for custom groups,
    ''' so the other modes keep the one the constructor chose.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If _cgroups = True AndAlso _chattroom = False Then lblTitle.Text = ChangeLanguageForText("Groups") & " - " & PRODUCT_NAME

            ' For English the designer texts stay as they are, and only the custom-group title
            ' above is applied.
            If OM_LANGUAGE.Equals("English") Then Exit Sub

            lbldispPhoto.Text = ChangeLanguageForText("Photo") & ":"
            lblSelectedUsers.Text = ChangeLanguageForText("Users")
            lblSaveSettings.Text = ChangeLanguageForText("Save")
            chkAdminOnlyChat.Text = ChangeLanguageForText("Only Admin can send messages")
            chkLeaveRoom.Text = ChangeLanguageForText("Allow users to leave room")
            ' Mirrors the constructor: in picker mode the second button confirms the selection, so
            ' it reads Ok.
            If _cgroups = False AndAlso _chattroom = False Then
                lblCancelSettings.Text = ChangeLanguageForText("Ok")
            Else
                lblCancelSettings.Text = ChangeLanguageForText("Cancel")
            End If
            SearchUserBox.WaterMarkText = ChangeLanguageForText("Add User")

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmCustomGroups_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate

    End Sub

    ''' <summary>
    ''' In chat-room mode the reference held by frmUsers is cleared before the form disposes itself.
    ''' </summary>
    Private Sub frmCustomGroups_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If _chattroom = True Then
            frmUsers.FrmCusgroup = Nothing
        End If
        Me.Hide()
        Me.Dispose(True)
    End Sub

    ''' <summary>
    ''' Reaches the form because Load turns on KeyPreview, so Escape closes the dialog whichever
    ''' control has focus.
    ''' </summary>
    Private Sub frmCustomGroups_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Online, OnMobile and Offline get their own images, and every other status falls through to
    ''' the idle image.
    ''' </summary>
    Private Function GetStatusImage(ByVal guser As LUser) As Image
        If guser.UserStatus = OM.User.UserStatus.Online Then
            Return My.Resources.user_online_new
        ElseIf guser.UserStatus = UserStatus.OnMobile Then
            Return GetMobileStatusImage()
        ElseIf guser.UserStatus = UserStatus.Offline Then
            Return My.Resources.useroffline1
        Else
            Return My.Resources.useridle2
        End If
    End Function

    Private Sub LoadCurrentUserName()

    End Sub

    ''' <summary>
    ''' Runs after the constructor. Load translates the texts, rounds the photo, wires the user
    ''' counter, then fills SearchUserBox according to the mode.
    ''' </summary>
    Private Sub frmCustomGroups_Load(ByVal sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ChangeLanguage()
            Me.KeyPreview = True
            pctPhoto.Size = New Size(92, 92)
            ApplyRoundedShapes()

            ' SearchUserBox reports its count through this event, so the label follows every add
            ' and remove made there.
            AddHandler SearchUserBox.UsersCount, AddressOf SetUsersCount

            ' The name-sorted list is used only by the picker branch below.
            Dim uList = (From u In UserCollection.GetUsers() Order By u.Name).ToList()
            _currentUser = UserServices.GetCurrentUser()
            HideMinMaxButton()

            ' Sums the heights above the selected-users panel, adding pnlTop's height when it is
            ' visible and otherwise the top padding set in the constructor. IIf returns Object, so
            ' the sum is evaluated late-bound before CShort narrows it.
            SearchUserBox.ParentXLocation = CShort(lblTitle.Height + lblSelectedUsers.Height + pnlSelectedUsers.Padding.Top - 8 + IIf(pnlTop.Visible, pnlTop.Height, pnlCenter.Padding.Top))

            If _chattroom = True Then
                LoadCurrentUserName()


                ' A passed room name switches to edit mode. The key is read here, and EditChatRoom
                ' reads the room again and loads its fields.
                If _editroomname IsNot Nothing AndAlso Not _editroomname.Trim.Equals("") Then
                    Dim cr = Modcommon.OMDB.GetChatRoom(_chatroomid)
                    If cr IsNot Nothing Then
                        _roomKey = cr.GetRoomKey
                    End If
                    EditChatRoom()
                End If
                txtCusGroup.Focus()

            Else
                txtCusGroup.Focus()

                ' Picker mode: the search box is filled with the users already present in the
                ' group chat for _chattkey.
                If _cgroups = False Then
                    Dim gcfrm As ChatMaster
                    Dim arg As ExtendsChatArgs
                    ' If no tab exists for the key, gcfrm and arg stay Nothing and are passed on
                    ' unchanged to the calls below.
                    If ICHAT_TABS.IsGroupChatFormExsits(_chattkey) = True Then
                        gcfrm = ICHAT_TABS.GetGroupChatForm(_chattkey)
                        arg = ICHAT_TABS.GetExtendsArg(gcfrm, _chattkey)
                    End If


                    Dim hasManagerRights = HaveManagerRightsForAll(arg)
                    For Each guser As UserInfo In uList
                        ' Hidden users are dropped first, then offline users and, when mobile is
                        ' not shown as online, mobile users, unless offline users are allowed.
                        If CheckHideUser(guser.UserId, guser.Groupname) = True Then Continue For
                        If _addofflineuseringc = False AndAlso guser.UserStatus = UserStatus.Offline Then Continue For
                        If _addofflineuseringc = False AndAlso DISPLAY_MOBILE_STATUS_ONLINE = False AndAlso guser.UserStatus = UserStatus.OnMobile Then Continue For
                        ' Only users already in the chat are shown. The local user gets canDelete
                        ' False, and the others are removable only with manager rights for all.
                        If ICHAT_TABS.FindGroupUserIndex(gcfrm, arg, guser.Name) > -1 Then
                            If ExClient.Client().UserId = guser.UserId Then
                                Me.AddUserToGrid(guser.UserId, , False)
                            Else
                                Me.AddUserToGrid(guser.UserId, , hasManagerRights)
                            End If
                        End If
                    Next
                    SearchUserBox.Focus()

                    SetUsersCount()
                End If

            End If
        Catch ex As System.Exception
            LogData(ex)

        End Try
    End Sub


    ''' <summary>
    ''' Creating passes -1 and editing passes the room's own id, so the store receives the id of the
    ''' room being saved.
    ''' </summary>
    Private Function ChatRoomExists(gname As String, Optional gid As Integer = -1) As Boolean
        If Modcommon.OMDB.CheckChatRoom(gname, gid) Then
            ChatRoomExists = True
        Else
            ChatRoomExists = False
        End If
    End Function
    
    ''' <summary>
    ''' Checks the name, duplicates and members, then starts the asynchronous chain in CreateRoom.
    ''' The form stays open until SubmitChatRoomFormResult closes it.
    ''' </summary>
    Private Sub SaveChatRoom()
        Try
            If txtCusGroup.TBox.Text.Trim = "" Then
                MsgBox(ChangeLanguageForText("Please enter chat room name"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                txtCusGroup.Focus()
                Exit Sub
            End If
            ' A blank _editroomname means a new room, so no room id is given to the duplicate
            ' check.
            If _editroomname.Trim = "" Then
                If ChatRoomExists(txtCusGroup.TBox.Text, -1) = True Then
                    MsgBox(ChangeLanguageForText("Chat Room already exists in server"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                    txtCusGroup.Focus()
                    Exit Sub
                End If

            Else
                If ChatRoomExists(txtCusGroup.TBox.Text, _chatroomid) = True Then
                    MsgBox(ChangeLanguageForText("Chat Room already exists in server"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                    txtCusGroup.Focus()
                    Exit Sub
                End If

            End If

            Dim userIDs = Me.GetSelectedUserIDs()

            ' At least one selected user is required. The current user is not in the search box
            ' and is added later by AddChatRoomToDB.
            If userIDs.Count = 0 Then
                MsgBox(ChangeLanguageForText("Please add users"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                Exit Sub
            End If

            Me.CreateRoom()

        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after the room row is stored, so _roomKey names the saved room. Nothing happens when
    ''' the tag was never set. Tag "1" builds the big, medium and small copies from the temporary
    ''' file, and tag "2" resets to the default image.
    ''' </summary>
    Private Sub SaveChatRoomPhoto()
        Dim oldPhotoKey As String
        Try
            If pctPhoto.Tag IsNot Nothing Then

                ' The old key is read only for a non-empty tag. An empty tag, left by a cancelled
                ' dialog, runs neither branch, yet the temporary file is still deleted and
                ' DeleteRoomPhoto receives Nothing.
                If Not String.IsNullOrEmpty(pctPhoto.Tag) Then
                    oldPhotoKey = Modcommon.OMDB.GetChatRoomPhoto(_roomKey)
                End If
                ' The temporary file written by OnSetImage, which holds the cropped image.
                Dim photoLocation = Path.Combine(Modcommon.CHATROOM_PHOTO_PATH, "ChatroomPhoto.jpg")

                If pctPhoto.Tag = "1" Then 'copy from new selected file
                    ' yyyyMMddHHmmss adds fourteen digits to "C" plus the user id, so user 42 gets
                    ' "C42" followed by fourteen digits and ".jpg". HH is the 24-hour clock.
                    Dim fileName = String.Format("C{0}{1}.jpg", ExClient.Client().UserId, Now.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture))
                    ' From here pctPhoto_Click opens the stored copies under the new name instead
                    ' of the temporary file.
                    _photoKey = fileName

                    Dim photoLocationBig = Path.Combine(Modcommon.CHATROOM_PHOTO_BIG_PATH, fileName)
                    OM.Common.Func.DeleteFile(photoLocationBig)
                    ' The big copy is made from the temporary file, and the medium copy from the
                    ' big one, so this order is required.
                    OM.Common.ImageHelper.Resize(photoLocation, PROFILE_BIG_SIZE, PROFILE_BIG_SIZE, photoLocationBig, False) 'create big

                    Dim photoLocationMed = Path.Combine(Modcommon.CHATROOM_PHOTO_PATH, fileName)
                    OM.Common.Func.DeleteFile(photoLocationMed)
                    OM.Common.ImageHelper.Resize(photoLocationBig, PROFILE_SIZE, PROFILE_SIZE, photoLocationMed, False) 'create med

                    Dim PhotoLocation_Small = Path.Combine(Modcommon.CHATROOM_PHOTO_SMALL_PATH, fileName)
                    ' The small copy is cleared first, and SaveRoomSmallPhoto is given only the
                    ' file name to build it.
                    OM.Common.Func.DeleteFile(PhotoLocation_Small)

                    Dim simg As Image = RoomProfileHelper.SaveRoomSmallPhoto(fileName)

                    ' The store is updated before listeners are told and before the big file is
                    ' sent, so handlers that read the room see the new key.
                    Modcommon.OMDB.UpdateChatRoomPhoto(_roomKey, fileName)
                    EventHandlers.RaiseSetRoomPhoto(_roomKey, simg, PhotoLocation_Small)
                    RoomProfileHelper.SendProfileAsFile(_roomKey, photoLocationBig)
                ElseIf pctPhoto.Tag = "2" Then 'remove photo

                    ' The recent-list entry gets the default image directly, and the store key is
                    ' emptied.
                    Dim r = RecentCollection.GetRecent(_roomKey)
                    If r IsNot Nothing Then r.cellImg = My.Resources.c_hash
                    Modcommon.OMDB.UpdateChatRoomPhoto(_roomKey, String.Empty)

                    EventHandlers.RaiseSetRoomPhoto(_roomKey, Nothing, HtmlHelper.EmbedImageToSourcePath(My.Resources.c_hash, "c_hash.png"))
                End If
                OM.Common.Func.DeleteFile(photoLocation)

                ' Runs for both branches, removing the files of the photo stored before this save.
                DeleteRoomPhoto(oldPhotoKey)

            End If


        Catch ex As System.Exception
            LogData("SaveChatRoomPhoto", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Validates the name and members, then sends the group to the server. The dialog closes later,
    ''' in AddCustomGroupResponseFromServer, only on success.
    ''' </summary>
    Private Sub SaveGroup()
        Try
            frmMain.GetSettingsScreen()

            If txtCusGroup.TBox.Text.Trim = "" Then
                MsgBox(ChangeLanguageForText("Please enter group name"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                txtCusGroup.Focus()
                Exit Sub
            End If

            Dim cUsers As String
            Dim userIDs = Me.GetSelectedUserIDs()

            ' Users go into cUsers by id and departments by name. For example "12|15|Sales".
            If userIDs.Count = 0 Then
                MsgBox(ChangeLanguageForText("Please add users"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                SearchUserBox.txtUser.Focus()
                Exit Sub
            End If
            cUsers = String.Join("|", userIDs.ToArray)

            ' Disables Save until the reply arrives. AddCustomGroupResponseFromServer calls
            ' HideLoadPic first.
            ShowLoadPic()

            If _editID > 0 Then 'Edit
                EditCustomGroupInDB(txtCusGroup.TBox.Text, cUsers, _editID)
            Else ' Add

                AddCustomGroupToDB(txtCusGroup.TBox.Text, cUsers)
            End If

        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first item whose text matches exactly (ordinal, case-sensitive), or Nothing when
    ''' none matches or enumeration fails.
    ''' </summary>
    Private Function FinditemInListview(lsv As ListView, str As String) As ListViewItem
        Try
            For Each item As ListViewItem In lsv.Items
                If item.Text.Equals(str) Then
                    Return item
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the room and its member list to the local store after the server accepted the
    ''' configuration. Members are encoded as "id|role;" pairs. For example, owner 7 with users 12
    ''' (A) and 15 (M) gives "7|O;12|A;15|M" once the trailing semicolon is removed.
    ''' </summary>
    Private Function AddChatRoomToDB(ByVal cgroupname As String) As OM.OMDB.DTO.ChatRoom
        Try
            Dim room As New OM.OMDB.DTO.ChatRoom
            Dim sbUsers As New System.Text.StringBuilder
            Dim notification As Boolean = True
            Dim leaveRoom As Boolean = True
            Dim adminOnlyChat As Boolean = False
            Dim photoKey As String = String.Empty

            ' A new room makes the current user its owner.
            If _chatroomid = 0 Then
                sbUsers.AppendFormat("{0}|{1};", _currentUser.UserId, "O")
            Else
                Dim existingRoom = Modcommon.OMDB.GetChatRoom(_chatroomid)
                If existingRoom IsNot Nothing Then
                    notification = existingRoom.ChatRoomNotification.GetValueOrDefault(True)
                    leaveRoom = existingRoom.LeaveRoom.GetValueOrDefault(True)
                    adminOnlyChat = existingRoom.AdminOnlyChat.GetValueOrDefault(False)
                    photoKey = existingRoom.PhotoKey
                End If
                ' On edit the current user keeps their stored role, or O when no row exists.
                Dim ru As OM.OMDB.DTO.ChatRoomUser = Modcommon.OMDB.GetChatRoomUser(_chatroomid, _currentUser.UserId)
                sbUsers.AppendFormat("{0}|{1};", _currentUser.UserId, If(ru Is Nothing, "O", ru.Role))
            End If

            ' The check boxes override the stored flags, while notification and photo key keep
            ' their stored values.
            adminOnlyChat = chkAdminOnlyChat.Checked
            leaveRoom = chkLeaveRoom.Checked

            ' Old and new name and key are given the same values. ChatRoomID is 0 for a new room.
            room = New OM.OMDB.DTO.ChatRoom With {.ChatRoomID = _chatroomid, .ChatRoomName = cgroupname, .ChatRoomKey = _roomKey, .NewChatRoomName = cgroupname, .NewChatRoomKey = _roomKey, .UpdatedDate = Now, .ChatRoomNotification = notification, .LeaveRoom = leaveRoom, .AdminOnlyChat = adminOnlyChat, .PhotoKey = photoKey}
            ' The returned id replaces _chatroomid, so the member rows and the caller's later
            ' refresh and event use the stored room's id.
            _chatroomid = Modcommon.OMDB.AddChatRoom(room)

            Dim selectedusers = SearchUserBox.SelectedUsers.ToList
            If selectedusers IsNot Nothing Then
                For Each u In selectedusers
                    ' The current user is skipped because they were written first with their own
                    ' role.
                    If UserID(u.UserKey) <> _currentUser.UserId Then
                        sbUsers.AppendFormat("{0}|{1};", UserID(u.UserKey), u.Role)
                    End If
                Next
            End If
            If sbUsers.Length > 1 Then
                sbUsers.Remove(sbUsers.Length - 1, 1)
            End If
            Modcommon.OMDB.AddChatRoomUsers(_chatroomid, sbUsers.ToString(), False)
            Return room
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' An empty message body means success. The edited item is removed from the settings panel and
    ''' rebuilt from the store, and the dialog closes. Any other body is shown to the user as the
    ''' error text.
    ''' </summary>
    Public Sub AddCustomGroupResponseFromServer(ByVal m As OM.Packet.protocol.client.Message)
        Try
            Me.HideLoadPic()

            If String.IsNullOrEmpty(m.Body) Then 'success

                Dim settingsScreen As frmSettings = frmMain.GetSettingsScreen

                If settingsScreen IsNot Nothing Then
                    If _grpEdit IsNot Nothing Then
                        Dim item As GroupItem = Nothing
                        'remove from settings flowlayout panel
                        For Each c As Control In settingsScreen.flpCustomGroup.Controls
                            If TypeOf (c) Is GroupItem Then
                                Dim i As GroupItem = c
                                If i.GroupData.CustomGroupID = _grpEdit.GroupData.CustomGroupID Then
                                    item = i
                                    Exit For
                                End If
                            End If
                        Next
                        If item IsNot Nothing Then
                            settingsScreen.flpCustomGroup.Controls.Remove(item)
                            item.Dispose()
                        End If
                    End If
                    ' The group is re-read by the name in the text box, and its member count comes
                    ' from filtering all custom-group users by its id.
                    Dim updatedGroup = Modcommon.OMDB.GetCustomGroupByName(txtCusGroup.TBox.Text)
                    If updatedGroup IsNot Nothing Then
                        Dim userCount = (From u In Modcommon.OMDB.GetCustomGroupUsers() Where u.CustomGroupID = updatedGroup.CustomGroupID).Count
                        Dim itm As New GroupItem(updatedGroup, userCount)
                        ' Fits the new item to the panel, 20 pixels narrower than its client area.
                        itm.Width = settingsScreen.flpCustomGroup.ClientSize.Width - 20
                        ' Gives the new item single selection: every item is un-highlighted, the
                        ' sender is highlighted and recorded on the settings screen.
                        AddHandler itm.Click, Sub(s, e)
                                                  For Each c As Control In settingsScreen.flpCustomGroup.Controls
                                                      If TypeOf (c) Is GroupItem Then
                                                          DirectCast(c, GroupItem).Highlight(False)
                                                      End If
                                                  Next
                                                  Dim i As GroupItem = s
                                                  i.Highlight(True)
                                                  settingsScreen.SetSelectedGroupItem(i)
                                              End Sub

                        settingsScreen.flpCustomGroup.Controls.Add(itm)
                    End If
                End If
                ' Refreshes favourites only when they are shown and neither the recent tab nor the
                ' all-users tab is selected.
                If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then frmUsers.ShowFavouriteUsers(True)
                Me.Close()
            Else
                MessageBox.Show(Me, m.Body, PRODUCT_NAME)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registers the reply handler under a fresh id before sending, so the server's answer reaches
    ''' AddCustomGroupResponseFromServer. A server id of 0 creates the group.
    ''' </summary>
    Private Sub AddCustomGroupToServer(serverCustomGroupID As Long, cGroupName As String, cUsers As String)
        Try
            Dim id As String
            id = OM.Common.Func.GetUniqueAlphaNumericID()
            ToDoDelegateArgTask.Add(id, AddressOf AddCustomGroupResponseFromServer)

            Dim sbUserID As New System.Text.StringBuilder
            Dim sbUserKey As New System.Text.StringBuilder

            ' Numeric tokens are user ids and the rest are department names. "12|15|Sales" becomes
            ' ids "12,15" and keys "Sales" after the trailing commas are cut.
            Dim members = cUsers.Split("|"c)
            For Each m In members
                If IsNumeric(m) Then
                    sbUserID.AppendFormat("{0},", m)
                Else
                    sbUserKey.AppendFormat("{0},", m)
                End If
            Next
            If sbUserID.Length > 0 Then
                sbUserID.Remove(sbUserID.Length - 1, 1)
            End If
            If sbUserKey.Length > 0 Then
                sbUserKey.Remove(sbUserKey.Length - 1, 1)
            End If

            CustomGroupHelper.AddCustomGroupToServer(id, serverCustomGroupID, cGroupName, False, sbUserID.ToString(), sbUserKey.ToString(), "", 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddCustomGroupToDB(cGroupName As String, cUsers As String)
        Try
            AddCustomGroupToServer(0, cGroupName, cUsers)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the local group id to the server's id, so the same send updates the existing group.
    ''' </summary>
    Private Sub EditCustomGroupInDB(cGroupName As String, cUsers As String, cGroupID As Long)
        Try
            Dim serverCustomGroupID As Long = Modcommon.OMDB.GetServerCustomGroupID(cGroupID)
            AddCustomGroupToServer(serverCustomGroupID, cGroupName, cUsers)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a stored room into the controls. Missing flags default the same way AddChatRoomToDB
    ''' does: notification True, admin-only False, leave room True. Then it adds every member except
    ''' the local user, with their stored roles.
    ''' </summary>
    Public Sub EditChatRoom()
        Try

            ' Falls back to the id recorded elsewhere when the form was opened without one.
            If _chatroomid <= 0 Then _chatroomid = SelectedRoomId
            Dim room = Modcommon.OMDB.GetChatRoom(_chatroomid)
            If room IsNot Nothing Then
                _roomKey = room.GetRoomKey
                _oldchatroom = room.GetRoomName
                txtCusGroup.TBox.Text = room.GetRoomName
                ' An empty PhotoKey yields the folder path, which File.Exists reports as false, so
                ' no photo is shown.
                Dim photoLocation = Path.Combine(Modcommon.CHATROOM_PHOTO_PATH, room.PhotoKey)
                If IO.File.Exists(photoLocation) Then
                    pctPhoto.Image = OM.Common.Modcommon.ImageFromFile(photoLocation, False, False)
                    lblChangePhoto.Visible = False
                    _photoKey = room.PhotoKey
                End If

                _isNotificationEnabled = room.ChatRoomNotification
                If Not _isNotificationEnabled.HasValue Then _isNotificationEnabled = True


                Dim adminOnlyChat = room.AdminOnlyChat
                Dim LeaveRoom = room.LeaveRoom

                If Not adminOnlyChat.HasValue Then adminOnlyChat = False
                If Not LeaveRoom.HasValue Then LeaveRoom = True

                chkAdminOnlyChat.Checked = adminOnlyChat.Value
                chkLeaveRoom.Checked = LeaveRoom.Value
            End If

            Dim users = Modcommon.OMDB.GetChatRoomUsers(_chatroomid)

            For Each g As OM.OMDB.DTO.ChatRoomUser In users
                ' The local user is left out because AddChatRoomToDB always writes them itself.
                If g.ServerUserID <> ExClient.Client().UserId Then AddUserToGrid(g.ServerUserID, g.Role)
            Next


            Me.BringToFront()

            SetUsersCount()
        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the id is used. The name and sort order passed by the event are ignored.
    ''' </summary>
    Private Sub frmCustomGroups_OnEditCusGroup(customGroupId As Long, customGroupName As String, Optional sortorder As Integer = 0) Handles Me.OnEditCusGroup
        Try
            EditCusGroup(customGroupId)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Edits the group selected on the settings screen, and does nothing when no item is selected.
    ''' </summary>
    Public Sub EditCusGroup()
        Dim settingsScreen As frmSettings = frmMain.GetSettingsScreen()
        Try

            If settingsScreen IsNot Nothing Then
                _grpEdit = settingsScreen.SelectedGroupItem
            End If
            If _grpEdit Is Nothing Then Exit Sub
            _editID = _grpEdit.GroupData.CustomGroupID
            EditCusGroup(_editID)


        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the form from the stored group and finds the matching settings item, so the reply
    ''' handler can replace it.
    ''' </summary>
    Public Sub EditCusGroup(customGroupId As Long)
        Dim settingsScreen As frmSettings = frmMain.GetSettingsScreen()
        Try
            Dim cGroup = Modcommon.OMDB.GetCustomGroup(customGroupId)
            If cGroup Is Nothing Then Exit Sub
            Dim cGroupName = cGroup.CustomGroupName

            If settingsScreen IsNot Nothing Then
                ' Cleared first so that an item from an earlier edit is never reused when no match
                ' exists now.
                _grpEdit = Nothing
                For Each c As Control In settingsScreen.flpCustomGroup.Controls
                    If TypeOf (c) Is GroupItem Then
                        Dim i As GroupItem = c
                        If i.GroupData.CustomGroupID = customGroupId Then
                            _grpEdit = i
                            Exit For
                        End If
                    End If
                Next

            End If
            _editID = customGroupId
            txtCusGroup.TBox.Text = cGroupName

            Dim cUsers = Modcommon.OMDB.GetCustomGroupUsers(CInt(_editID))
            For Each cu As OM.OMDB.DTO.CustomGroupUser In cUsers
                ' Rows without a GroupName are single users looked up by id. The others are whole
                ' departments added by name.
                If String.IsNullOrEmpty(cu.GroupName) = True Then
                    AddUserToGrid(cu.ServerUserID)
                Else
                    AddGroupToGrid(cu.GroupName)
                End If
            Next
            Me.BringToFront()

            SetUsersCount()


        Catch ex As System.Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub lblSaveSettings_Click(sender As Object, e As EventArgs) Handles lblSaveSettings.Click
        If _chattroom = True Then
            SaveChatRoom()
        Else
            SaveGroup()
        End If
    End Sub

    ''' <summary>
    ''' Outside picker mode this only closes the dialog. In picker mode it applies the selection to
    ''' the open group chat.
    ''' </summary>
    Private Sub lblCancelSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCancelSettings.Click
        Try
            If _cgroups = False AndAlso _chattroom = False Then
                Dim cgrpfrm As ChatMaster
                Dim chatargsnch As ExtendsChatArgs


                cgrpfrm = ICHAT_TABS.GetGroupChatForm(_chattkey)
                chatargsnch = ICHAT_TABS.GetExtendsArg(cgrpfrm, _chattkey)




                Dim selectedusers = SearchUserBox.SelectedUsers.ToList
                If selectedusers IsNot Nothing Then
                    For Each u In selectedusers
                        Dim usr As User
                        usr = UserCollection.GetUser(CInt(UserID(u.UserKey)))
                        If usr IsNot Nothing Then
                            ' A user is invited only when absent from the chat, so people already
                            ' present are not invited again.
                            If ICHAT_TABS.FindGroupUserIndex(cgrpfrm, chatargsnch, usr.Name) < 0 Then
                                ExtendsGroupChat.InviteUser(cgrpfrm, chatargsnch, usr.JKey, False)
                            End If
                        End If
                    Next
                End If

                ' Users removed in the search box are removed from the chat by name.
                If SearchUserBox.RemovedUsers.Count > 0 Then
                    For Each uname As String In SearchUserBox.RemovedUsers
                        ExtendsGroupChat.RemoveUser(cgrpfrm, chatargsnch, uname)
                    Next
                End If


            End If
        Catch ex As Exception


        End Try

        ' Runs after the Try, so the dialog closes even when the invite or remove calls throw.
        ' Those exceptions are discarded without logging.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Sends a presence to the room address, with the display name as resource and an x element in
    ''' the multi-user chat namespace. Its reply drives PresenceCallback.
    ''' </summary>
    Private Sub CreateRoom()
        Try
            Dim recp As New OM.Packet.protocol.client.Presence
            recp.Id = OM.Packet.Id.GetNextId
            Dim roomkey As OM.Packet.Jid
            ' An existing room keeps its key. A new room gets a generated one, whose bare form is
            ' kept for every later step.
            If _chatroomid > 0 Then
                roomkey = New OM.Packet.Jid(_roomKey)
            Else
                roomkey = CreateRoomKey()
                _roomKey = roomkey.Bare
            End If
            roomkey.Resource = ExClient.Client().Displayname
            recp.To = roomkey
            recp.SetAttribute("chatroom", "1")
            recp.SetAttribute("chatroomname", Me.txtCusGroup.TBox.Text)


            recp.AddChild(New OM.Packet.protocol.Element("x") With {.Namespace = "http://jabber.org/protocol/muc"})
            Me.ShowLoadPic()
            ' The callback is registered under the presence id before sending, so a fast reply
            ' cannot arrive unhandled.
            ExClient.Client().PresenceGrabber.Add(recp.Id, AddressOf PresenceCallback, Nothing)
            ExClient.Client().Send(recp)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves to the UI thread, stops listening for this id and treats an error child as a name
    ''' clash. Otherwise it continues with the configuration form.
    ''' </summary>
    Private Sub PresenceCallback(ByVal sender As Object, ByVal pres As OM.Packet.protocol.client.Presence, ByVal data As Object)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() PresenceCallback(sender, pres, data)))
                Exit Sub
            End If
            pres.SetAttribute("received", "1")
            ExClient.Client().PresenceGrabber.Remove(pres.Id)
            Dim error_node = pres.SelectSingleElement("error")
            If error_node IsNot Nothing Then
                HideLoadPic()
                MessageBox.Show(Me, ChangeLanguageForText("Chat Room already exists in server"), PRODUCT_NAME)
            Else
                SubmitChatRoomForm()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Builds an owner-namespace IQ of type set with a submitted data form: form type, room name,
    ''' owners, admins and members. It also adds custom attributes for date, notification,
    ''' admin-only chat, leave room and, when the photo was removed, an empty pkey.
    ''' </summary>
    Private Sub SubmitChatRoomForm()
        Try
            Dim iq As New OM.Packet.protocol.client.IQ
            iq.Id = OM.Packet.Id.GetNextId
            iq.From = _currentUser.JKey

            iq.To = New OM.Packet.Jid(_roomKey)
            iq.Type = OM.Packet.protocol.client.IqType.[set]

            iq.SetAttribute("dt", StringHelper.UTCFormatDate(Now()))
            ' _isNotificationEnabled is left at its initial True for a new room, and
            ' EditChatRoom's loaded value is used when editing.
            iq.SetAttribute("notify", CBit(_isNotificationEnabled))

            iq.SetAttribute("adminonlychat", OM.Common.Func.CBit(chkAdminOnlyChat.Checked))
            iq.SetAttribute("leaveroom", OM.Common.Func.CBit(chkLeaveRoom.Checked))

            If pctPhoto.Tag = "2" Then
                iq.SetAttribute("pkey", "")
            End If

            iq.Query = New OM.Packet.protocol.Element("query") With {.Namespace = "http://jabber.org/protocol/muc#owner"}

            Dim x As New OM.Packet.protocol.x.Data
            x.Type = OM.Packet.protocol.x.XDataFormType.submit

            Dim f As OM.Packet.protocol.x.Field
            f = New OM.Packet.protocol.x.Field
            f.Var = "FORM_TYPE"
            f.AddValue("http://jabber.org/protocol/muc#roomconfig")

            x.AddField(f)

            f = New OM.Packet.protocol.x.Field
            f.Var = "muc#roomconfig_roomname"
            f.AddValue(txtCusGroup.TBox.Text)


            x.AddField(f)

            Dim usr As LUser
            ' The current user's stored row, if any, supplies their own role for the admin and
            ' member lists below.
            Dim ru As OM.OMDB.DTO.ChatRoomUser = Modcommon.OMDB.GetChatRoomUser(_chatroomid, _currentUser.UserId)

            Dim ownerServerUserID As Long

            ' Editing uses the stored owner. A new room, or a stored owner of 0, makes the current
            ' user the owner.
            If _chatroomid > 0 Then
                ownerServerUserID = Modcommon.OMDB.GetChatRoomOwnerUser(_chatroomid)
            End If
            If ownerServerUserID = 0 Then ownerServerUserID = ExClient.Client().UserId
            usr = UserCollection.GetUser(CInt(ownerServerUserID))
            If usr IsNot Nothing Then
                f = New OM.Packet.protocol.x.Field
                f.Var = "muc#roomconfig_roomowners"
                f.AddValue(usr.Key)
                x.AddField(f)
            End If

            f = New OM.Packet.protocol.x.Field
            f.Var = "muc#roomconfig_roomadmins"
            ' Selected users with role "A" are admins. Role "M" or no role makes a member. The
            ' current user joins either list only through their stored role, and a stored "O"
            ' appears only in the owners field.
            Dim s As List(Of SearchUser) = SearchUserBox.SelectedUsers.Where(Function(u As SearchUser) u.Role = "A").ToList
            If s IsNot Nothing Then
                For Each u2 As SearchUser In s
                    usr = UserCollection.GetUser(CInt(UserID(u2.UserKey)))
                    If usr IsNot Nothing Then
                        f.AddValue(usr.Key)
                    End If
                Next
            End If
            If ru IsNot Nothing AndAlso ru.Role = "A" Then
                Dim r As LUser = UserCollection.GetUser(CInt(ru.ServerUserID))
                f.AddValue(r.Key)
            End If

            x.AddField(f)

            f = New OM.Packet.protocol.x.Field
            f.Var = "muc#roomconfig_roommembers"

            Dim s1 As List(Of SearchUser) = SearchUserBox.SelectedUsers.Where(Function(u As SearchUser) String.IsNullOrEmpty(u.Role) OrElse u.Role = "M").ToList
            If s1 IsNot Nothing Then
                For Each u2 As SearchUser In s1
                    usr = UserCollection.GetUser(CInt(UserID(u2.UserKey)))
                    If usr IsNot Nothing Then
                        f.AddValue(usr.Key)
                    End If
                Next

            End If
            If ru IsNot Nothing AndAlso ru.Role = "M" Then
                Dim r As LUser = UserCollection.GetUser(CInt(ru.ServerUserID))
                f.AddValue(r.Key)
            End If
            x.AddField(f)

            iq.Query.AddChild(x)
            ' The reply goes to SubmitChatRoomFormResult through the IQ grabber.
            ExClient.Client().IqGrabber.SendIq(iq, AddressOf SubmitChatRoomFormResult, Nothing)

        Catch ex As Exception
            LogData("SubmitChatRoomForm", ex)

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Only a result reply stores the room, updates the user grid and the
    ''' settings screen, saves the photo, raises ChatRoomSaved and closes. Any other reply just
    ''' re-enables Save.
    ''' </summary>
    Private Sub SubmitChatRoomFormResult(ByVal sender As Object, ByVal iq As OM.Packet.protocol.client.IQ, ByVal data As Object)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New DelegateSubmitChatRoomForm(AddressOf SubmitChatRoomFormResult), sender, iq, data)
                Exit Sub
            End If

            Dim settingsScreen As frmSettings = frmMain.GetSettingsScreen()

            Dim f As OM.OMDB.DTO.ChatRoom
            HideLoadPic()

            If iq.Type = OM.Packet.protocol.client.IqType.result Then

                ' A positive id means edit. AddChatRoomToDB keeps that id, and the grid receives
                ' the old and new names.
                If _chatroomid > 0 Then ' IS Edit
                    f = AddChatRoomToDB(txtCusGroup.TBox.Text)

                    ChatRoom.SetAdminOnlyChatToXArg(_roomKey, f.AdminOnlyChat.Value)
                    Dim ru As OM.OMDB.DTO.ChatRoomUser = Modcommon.OMDB.GetChatRoomUser(_chatroomid, _currentUser.UserId)

                    Dim role = ""
                    If ru IsNot Nothing Then role = ru.Role

                    ' The member count adds one for the current user, who is not in the search
                    ' box. Three selected users give "4".
                    frmUsers.EditChatRoomsInGrid(_roomKey, _oldchatroom, txtCusGroup.TBox.Text, role, (SearchUserBox.SelectedUsers.Count + 1).ToString, True, f.LeaveRoom.Value, f.AdminOnlyChat.Value, f.PhotoKey)

                    frmUsers.UpdateCellValue(_roomKey)
                    ChatRoom.UpdateChatRoomWindow(_roomKey, Nothing)

                Else 'is Add
                    f = AddChatRoomToDB(txtCusGroup.TBox.Text)
                    ChatRoom.SetAdminOnlyChatToXArg(_roomKey, f.AdminOnlyChat.Value)

                    ' The "Chat Rooms" grid group is created before the first room is added to it.
                    If GroupCollection.GetGroup("Chat Rooms").UsersListCount = 0 Then
                        frmUsers.AddChatRoomGroup()
                    End If

                    frmUsers.AddChatRoomsToGrid(_roomKey, txtCusGroup.TBox.Text, _chatroomid, "O", (SearchUserBox.SelectedUsers.Count + 1).ToString, True, True, f.LeaveRoom.Value, f.AdminOnlyChat.Value, f.PhotoKey)

                End If
                If settingsScreen IsNot Nothing Then settingsScreen.RefreshChatRoomItem(_chatroomid)

                ' Runs after the row is stored, so the photo is saved against the final key and
                ' id.
                SaveChatRoomPhoto()
                RaiseEvent ChatRoomSaved(_chatroomid, txtCusGroup.TBox.Text)
                ' Clears the in-memory room data after the store and the grids have changed.
                ChatRoom.ClearChatRoomsInMemory()
                Me.Close()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Disables Save while a request is pending. Each reply handler calls HideLoadPic before doing
    ''' anything else.
    ''' </summary>
    Private Sub ShowLoadPic()
        lblSaveSettings.Enabled = False
        picLoad.Visible = True
    End Sub

    Private Sub HideLoadPic()
        lblSaveSettings.Enabled = True
        picLoad.Visible = False
    End Sub

    ' The members as AddCustomGroupToServer reads them: users by id, departments by name.
    Private Function GetSelectedUserIDs() As List(Of String)
        ' Custom groups in the search box are skipped. The function returns Nothing if reading the
        ' selection throws.
        Try
            Dim users As New List(Of String)
            For i As Integer = 0 To SearchUserBox.SelectedUsers.Count - 1
                Dim u As SearchUser = SearchUserBox.SelectedUsers(i)
                If u.IsCustomGroup = False AndAlso u.IsGroup = False Then
                    users.Add(UserID(u.UserKey))
                ElseIf u.IsGroup Then
                    users.Add(u.Name)
                End If
            Next
            Return users
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds a department entry by name, with an empty key and the group flag set.
    ''' </summary>
    Private Sub AddGroupToGrid(ByVal groupname As String)
        Try
            SearchUserBox.AddUserBox(groupname, "", True, False, "", True, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Users missing from the local collection are fetched by vCard first. The reply id carries the
    ''' role after an underscore. For example, unique id "AbC9", user 42 and role "A" give
    ''' "AbC942_A".
    ''' </summary>
    Private Sub RequestDeniedUser(userID As Long, Optional role As String = "")
        Try
            Dim id As String

            id = String.Format("{0}{1}_{2}", OM.Common.Func.GetUniqueAlphaNumericID(), userID, role)
            ToDoDelegateArgTask.Add(id, AddressOf ResponseDeniedUser)

            RequestFilterVCard(String.Format("{0}@{1}", userID, ServerKey(ExClient.Client().UserKey)), False, False, False, False, False, True, False, False, False, False, id, "", False, False, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ResponseDeniedUser(ByVal m As OM.Packet.protocol.client.Message)
        Try

            ' The part after the first underscore is the role, so an id ending in "_" gives an
            ' empty role.
            Dim s = Split(m.Id, "_")
            Dim role As String = String.Empty
            If s.Length > 1 Then
                role = s(1)
            End If
            AddUserToGrid(UserID(m.From), role)
            SetUsersCount()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a known user at once. An unknown user is fetched and added later by ResponseDeniedUser,
    ''' so the box may fill asynchronously.
    ''' </summary>
    Private Sub AddUserToGrid(userID As Long, Optional role As String = "", Optional canDelete As Boolean = True)
        Try


            Dim guser = UserCollection.GetUser(CInt(userID))

            If guser Is Nothing Then
                Me.RequestDeniedUser(userID, role)
                Exit Sub
            End If


            ' In chat-room mode an empty role becomes "M", so every member carries a role that
            ' SubmitChatRoomForm can sort.
            If _chattroom Then role = IIf(String.IsNullOrEmpty(role), "M", role)


            SearchUserBox.AddUserBox(guser.Name, guser.Key, False, False, role, canDelete, False)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetUsersCount()
        SetUsersCount(CShort(SearchUserBox.SelectedUsers.Count))
    End Sub

    ''' <summary>
    ''' Shows the count in parentheses, so three users read "(3)". This overload also handles
    ''' SearchUserBox's count event.
    ''' </summary>
    Private Sub SetUsersCount(ByVal count As Short)
        lblUsersCount.Text = String.Format("({0})", count)
    End Sub

    ''' <summary>
    ''' The tag becomes "" only if it was never set. Cancelling therefore keeps an earlier "1" or
    ''' "2".
    ''' </summary>
    Private Sub lblChangePhoto_Click(sender As Object, e As EventArgs) Handles lblChangePhoto.Click
        Try

            With ofdPhoto
                .FileName = String.Empty
                .Filter = "Image files (*.jpg, *.jpeg, *.jpe, *.jfif, *.png) | *.jpg; *.jpeg; *.jpe; *.jfif; *.png"
                .Title = "Select Photo"
                .RestoreDirectory = True
                Dim result As DialogResult = .ShowDialog()
                If pctPhoto.Tag Is Nothing Then pctPhoto.Tag = String.Empty
                If result = DialogResult.OK Then
                    pctPhoto.Tag = "1"
                    ' The cropping dialog uses a fixed 413 by 423 frame, and the chosen image is
                    ' resized to fit it before the dialog opens.
                    Dim photoWidth As Int32 = 413
                    Dim photoHeight As Int32 = 423

                    Dim img = OM.Common.Modcommon.ImageFromFile(.FileName, False, False)

                    Dim resizedImage = frmPhoto.ResizeImage(.FileName, img, New Size(photoWidth, photoHeight), True, False)

                    frmPhoto.picSelectPhoto.Width = photoWidth
                    frmPhoto.picSelectPhoto.Height = photoHeight
                    frmPhoto.picSelectPhoto.Image = resizedImage

                    ' Centres the frame in pnlPhoto. With a 500 by 500 panel the halves are 43.5
                    ' and 38.5, which convert with banker's rounding to 44 and 38.
                    frmPhoto.picSelectPhoto.Location = New Point((frmPhoto.pnlPhoto.Width - frmPhoto.picSelectPhoto.Width) / 2, (frmPhoto.pnlPhoto.Height - frmPhoto.picSelectPhoto.Height) / 2)
                    ' Both handlers are removed in OnRemovePhotoHandler when the dialog closes, so
                    ' opening it again does not stack them.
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
    ''' Takes the cropped bitmap from the photo dialog and writes it to the temporary file that
    ''' SaveChatRoomPhoto later resizes and deletes.
    ''' </summary>
    Private Sub OnSetImage(bmap As Bitmap)
        Try
            pctPhoto.Image = bmap
            lblChangePhoto.Visible = False

            ' The temporary name lets pctPhoto_Click open the new image before the room is saved.
            _photoKey = "ChatroomPhoto.jpg"


            Dim saveFile As String = Path.Combine(Modcommon.CHATROOM_PHOTO_PATH, _photoKey)
            DeleteFile(saveFile)
            pctPhoto.Image.Save(saveFile)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnRemovePhotoHandler(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs)
        Try
            RemoveHandler frmPhoto.SetImage, AddressOf OnSetImage
            RemoveHandler frmPhoto.FormClosed, AddressOf OnRemovePhotoHandler
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tag "2" makes SaveChatRoomPhoto reset the room to the default image and makes
    ''' SubmitChatRoomForm send an empty pkey.
    ''' </summary>
    Private Sub lblClearPhoto_Click(sender As Object, e As EventArgs) Handles lblClearPhoto.Click
        Try
            pctPhoto.Tag = "2"
            pctPhoto.Image = Nothing
            lblChangePhoto.Visible = True
            _photoKey = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the current photo, preferring the big copy and falling back to the medium folder,
    ''' where the temporary file also lives.
    ''' </summary>
    Private Sub pctPhoto_Click(sender As Object, e As EventArgs) Handles pctPhoto.Click
        Try

            If String.IsNullOrEmpty(_photoKey) Then Exit Sub
            Dim photoLocation = Path.Combine(Modcommon.CHATROOM_PHOTO_BIG_PATH, _photoKey)
            If Not IO.File.Exists(photoLocation) Then
                photoLocation = Path.Combine(Modcommon.CHATROOM_PHOTO_PATH, _photoKey)
            End If

            If IO.File.Exists(photoLocation) Then
                HtmlHelper.OpenUserProfile(photoLocation)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Rounded Border region"
    Private Sub ApplyRoundedShapes()
        Try
            ApplyRoundedRegion(pctPhoto, 10)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clips the control to a rounded rectangle, with the corner diameter capped by the width and
    ''' height. For the 92 by 92 photo with radius 10 the diameter is 20, and the right and bottom
    ''' arcs start at 71.
    ''' </summary>
    Private Sub ApplyRoundedRegion(ctrl As Control, radius As Integer)
        Try
            If ctrl Is Nothing OrElse ctrl.Width <= 0 OrElse ctrl.Height <= 0 Then Exit Sub

            Dim diameter = radius * 2
            Dim ctrlWidth = ctrl.Width
            Dim ctrlHeight = ctrl.Height

            If diameter > ctrlWidth Then diameter = ctrlWidth
            If diameter > ctrlHeight Then diameter = ctrlHeight

            Dim regionPath As New System.Drawing.Drawing2D.GraphicsPath()

            ' Corners are added clockwise from the top left, and CloseAllFigures joins them with
            ' straight edges.
            regionPath.AddArc(0, 0, diameter, diameter, 180, 90)
            regionPath.AddArc(ctrlWidth - diameter - 1, 0, diameter, diameter, 270, 90)
            regionPath.AddArc(ctrlWidth - diameter - 1, ctrlHeight - diameter - 1, diameter, diameter, 0, 90)
            regionPath.AddArc(0, ctrlHeight - diameter - 1, diameter, diameter, 90, 90)
            regionPath.CloseAllFigures()

            ctrl.Region = New Region(regionPath)


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a camera outline scaled to the label. A 30 by 24 label gives a body at (2,7) of 26 by
    ''' 15, a bump at (10,4) of 9 by 4, and a lens of radius 4 centred at (15,14).
    ''' </summary>
    Private Sub lblChangePhoto_PaintCameraIcon(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles lblChangePhoto.Paint
        Try

            Dim g = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            Dim btnW As Integer = lblChangePhoto.Width
            Dim btnH As Integer = lblChangePhoto.Height

            Dim iconColor As Color = Color.FromArgb(148, 163, 184)

            ' Any exception while painting is caught below and ignored, so a failed draw only
            ' leaves the icon incomplete.
            Dim bodyLeft As Integer = CInt(btnW * 0.08)
            Dim bodyTopIcon As Integer = CInt(btnH * 0.3)
            Dim bodyW As Integer = btnW - bodyLeft * 2
            Dim bodyH As Integer = btnH - bodyTopIcon - CInt(btnH * 0.1)

            Dim bodyCornerRadius As Integer = 3

            Dim bumpW As Integer = CInt(btnW * 0.3)
            Dim bumpH As Integer = CInt(btnH * 0.15)
            Dim bumpLeft As Integer = (btnW - bumpW) \ 2
            Dim bumpTop As Integer = bodyTopIcon - bumpH + 1

            Using pen As New Pen(iconColor, 1.8F)
                pen.LineJoin = Drawing2D.LineJoin.Round
                pen.StartCap = Drawing2D.LineCap.Round
                pen.EndCap = Drawing2D.LineCap.Round
                g.DrawRectangle(pen, bumpLeft, bumpTop, bumpW, bumpH)

                Dim bodyRect As New Rectangle(bodyLeft, bodyTopIcon, bodyW - 1, bodyH - 1)
                Using bodyPath As New System.Drawing.Drawing2D.GraphicsPath()
                    Dim d As Integer = bodyCornerRadius * 2
                    bodyPath.AddArc(bodyRect.X, bodyRect.Y, d, d, 180, 90)
                    bodyPath.AddArc(bodyRect.Right - d, bodyRect.Y, d, d, 270, 90)
                    bodyPath.AddArc(bodyRect.Right - d, bodyRect.Bottom - d, d, d, 0, 90)
                    bodyPath.AddArc(bodyRect.X, bodyRect.Bottom - d, d, d, 90, 90)
                    bodyPath.CloseFigure()
                    g.DrawPath(pen, bodyPath)
                End Using

                Dim innerR As Integer = CInt(Math.Min(bodyW, bodyH) * 0.28)
                Dim centerX As Integer = bodyLeft + bodyW \ 2
                Dim centerY As Integer = bodyTopIcon + bodyH \ 2
                g.DrawEllipse(pen, centerX - innerR, centerY - innerR, innerR * 2, innerR * 2)

            End Using
        Catch
        End Try
    End Sub

#End Region

End Class
