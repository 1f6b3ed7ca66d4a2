' Closes chat tabs in the chat form and keeps the list of users offered as arguments to shortcut
' commands. CloseWebChat finds the tab's chat args, lets the close be vetoed, closes the browser
' tab header, and ends calls through DisconnectCallsForChat. It then removes the tab from the
' collection, and either closes the form or selects a next tab. The shortcut list keeps a
' name-sorted array in _shortCutUsers, tagged by _shortCutUsersKey, which is built from the chat
' type and key; LoadShortCutCommandUsers fills it, the add and remove helpers edit it only while
' the key still matches, and LoadShortCutCommandUsersBySearch reloads it on a key mismatch before
' filling lstUserArg with up to 50 rows. A slim scroll bar is attached to that grid once and
' detached when the form is disposed.
Imports System.Data.SqlClient
Imports OM.Common
Imports System.ComponentModel
Imports System.Management
Imports System.Web
Imports OM.Plugin
Imports System.Web.Script.Serialization

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details
#Region "Variables"

#Region "Declaration"

#End Region

#End Region

#Region "Properties"
#Region "Standard Properties"
    ''' <summary>
    ''' Ends any video or voice call bound to a chat before its tab goes. The args are sought first
    ''' in BrowserChatCollection, then in ICHAT_TABS; each lookup swallows its own error so one
    ''' failing source still lets the other be tried. An empty key returns at once.
    ''' </summary>
    Private Sub DisconnectCallsForChat(chatKey As String)
        Try
            If String.IsNullOrEmpty(chatKey) = True Then
                Return
            End If

            Dim xArg As ExtendsChatArgs = Nothing
            Try
                xArg = BrowserChatCollection.GetExtendsChatArg(chatKey)
            Catch
            End Try

            If xArg Is Nothing Then
                Try
                    xArg = ICHAT_TABS.GetExtendsArg(chatKey)
                Catch
                End Try
            End If

            If xArg IsNot Nothing Then
                If xArg.VideoChatTag IsNot Nothing Then
                    ' Only a tag of "G" or "R" calls the click handler with the same args; any
                    ' other or missing tag leaves that call alone.
                    If xArg.VideoChatTag.Equals("G") = True OrElse xArg.VideoChatTag.Equals("R") = True Then
                        Video_click(xArg)
                    End If
                End If

                If xArg.VoiceChatTag IsNot Nothing Then
                    If xArg.VoiceChatTag.Equals("G") = True OrElse xArg.VoiceChatTag.Equals("R") = True Then
                        Voicechat_click(xArg)
                    End If
                End If
            End If

            ' The three peer-to-peer drops run even when no args were found, each in its own Try
            ' so a failure in one still lets the next run.
            Try
                DropP2PVideoRoom(chatKey)
            Catch
            End Try

            Try
                DropP2PVideo(chatKey)
            Catch
            End Try

            Try
                DropP2PVoice(chatKey)
            Catch
            End Try
        Catch ex As Exception
            Call LogData("DisconnectCallsForChat", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes one chat tab. The close may be vetoed by CloseCancel or CanClosePlugin before
    ''' anything is torn down. Calls are ended and the tab is removed from the collection before a
    ''' next tab is chosen, so the chat count read later no longer includes it. CLOSETAB_CANCEL is
    ''' reset to False both at the normal end and on the error path.
    ''' </summary>
    Public Sub CloseWebChat(cKey As String, Optional isEscape As Boolean = False, Optional nextKey As String = "", Optional pluginName As String = "", Optional isDirectClose As Boolean = False)
        Dim xArg As ExtendsChatArgs = Nothing
        Try
            xArg = BrowserChatCollection.GetExtendsChatArg(cKey)

            ' For the announcement plugin with grouped announcements, a key with no args is
            ' swapped for the first announcement key, so closing any announcement still finds a
            ' tab to close.
            If xArg Is Nothing AndAlso pluginName = "Announcement" AndAlso IS_GROUP_ANNOUNCEMENTS Then
                cKey = OM.File.Util.GetFirstAnnouncementKey()
                If Not String.IsNullOrEmpty(cKey) Then xArg = BrowserChatCollection.GetExtendsChatArg(cKey) 'Recheck the chat extends arg
            End If

            ' Nothing is done on a disposed form, or when no args were found even after the
            ' announcement retry.
            If IsDisposed OrElse xArg Is Nothing Then Return

            ' CloseCancel is only consulted while CLOSETAB_CANCEL is False; a True result aborts
            ' the close.
            If CLOSETAB_CANCEL = False Then
                If CloseCancel(xArg) = True Then Return
            End If

            If xArg.IsPlugin = True Then
                If CanClosePlugin(xArg) = False Then
                    Return
                End If
            End If

            If xArg.IsOboProcessing = True Then
                StopOboReply()
            End If

            ' A close-me-only tab closes just itself, but when the announcement count apart from
            ' new ones is 0, the full close path is used instead.
            Dim a_IsCloseMeOnly As Boolean = xArg.IsCloseMeOnly
            If a_IsCloseMeOnly = True Then
                If OM.File.Util.GetAnnouncementCountExceptNew() = 0 Then a_IsCloseMeOnly = False
            End If

            If a_IsCloseMeOnly = False Then
                ' With merged announcements the browser may report a different tab key for the
                ' plugin; the current key's entry is removed and cKey and xArg move to that key,
                ' so the later steps act on the tab the browser shows.
                If IsMergeAnnouncement(xArg) = True Then
                    Dim announcementKey As String = webChat.Document.InvokeScript("getplugintabkey",
                                                                            New String() {xArg.PluginName})
                    If Not String.IsNullOrEmpty(announcementKey) AndAlso Not announcementKey = cKey Then
                        'The current announcement tab is being closed, get the final announcement key from the browser to close the tab.
                        webChat.Document.InvokeScript("closechattabheader",
                                                      New String() {announcementKey, CBit(IS_SINGLE_WINDOW_VIEW)})
                        ICHAT_TABS.RemoveBrowserChatCollection(cKey) 'Remove the current announcement tab from the collection
                        cKey = announcementKey
                        If BrowserChatCollection.CheckChatExists(cKey) = True Then
                            xArg = BrowserChatCollection.GetExtendsChatArg(cKey)
                        End If
                    End If
                End If

                ' Without a page engine (Mono) there is no document: the tab closes all the same.
                webChat.Document?.InvokeScript("closechattabheader",
                                              New String() {xArg.Key, CBit(IS_SINGLE_WINDOW_VIEW)})
            End If

            ' Calls are ended by cKey, which after the merge step may be the browser's
            ' announcement key rather than the one passed in.
            DisconnectCallsForChat(cKey)

            ' A running remote desktop session is closed and the global REMOTEDESK flag cleared
            ' with it.
            If xArg.RD IsNot Nothing AndAlso xArg.RD.RemoteDesktop = True Then
                REMOTEDESK = False
                xArg.RD.CloseClient("RD")
            End If

            RemoveScreenClipperHander(xArg.Key)

            ' Except for an Escape close, the flag is set so that any CloseWebChat entered before
            ' the reset at the end skips CloseCancel.
            If isEscape = False Then
                CLOSETAB_CANCEL = True
            End If

            Try
                ' The title-bar chat count is updated in its own Try, so a failure there is logged
                ' without stopping the close.
                If TitlebarChatCount.CheckUserExists(cKey) = True Then
                    TitlebarChatCount.ReplaceUser(cKey)
                    My.Forms.frmMain.ChangeTitleInTaskBar(False)
                End If
            Catch ex As Exception
                Call LogData("CloseWebChat", ex)
            End Try

            If a_IsCloseMeOnly = False Then
                ' For merged announcements the announcements are also closed as a group through
                ' Actions.
                If IsMergeAnnouncement(xArg) = True Then
                    Actions.CloseGroupAnnouncements(Me)
                End If
            End If

            ' Removing the entry here is what lets GetChatsCount below see the tab as gone.
            ICHAT_TABS.RemoveBrowserChatCollection(cKey)

            ' A plugin tab's unsent draft text is kept in the recent tab before the plugin closes;
            ' the plugin container is hidden only if the closed tab was the active one.
            If xArg.IsPlugin = True Then
                Dim pluginDetail As OM.Plugin.Details = BrowserHelper.GetPluginDetail(xArg)
                If pluginDetail IsNot Nothing AndAlso Not String.IsNullOrEmpty(pluginDetail.DraftText) Then
                    ChangeDraftmsginRecentTab(xArg, xArg.Key, pluginDetail.DraftText, True)
                End If
                ClosePlugin(xArg)

                If IsActiveChatTab(cKey) Then
                    ShowPluginContainer(False)
                End If
            End If

            ' Outside the default view the form itself is closed instead of switching tabs.
            If DEFAULTVIEW = False Then
                Me.Close()
            Else
                ' With no chats left the form is emptied and its tab in the main form closed;
                ' isDirectClose is passed through unchanged.
                If BrowserChatCollection.GetChatsCount() = 0 Then
                    CHAT_KEY = ""
                    ClearForm(xArg)
                    My.Forms.frmMain.CloseTab("Chat", isDirectClose)
                    My.Forms.frmUsers.ClearSelectedUser()
                Else
                    ' When the active tab closed, the next key is the caller's nextKey, else the
                    ' browser's choice, else the collection's next chat.
                    If IsActiveChatTab(cKey) Then
                        If String.IsNullOrEmpty(nextKey) Then
                            nextKey = webChat.Document?.InvokeScript("getnexttab", New String() {cKey})

                            If String.IsNullOrEmpty(nextKey) Then
                                nextKey = BrowserChatCollection.GetNextChat().Key
                            End If
                        End If
                        webChat.Document?.InvokeScript("selectchattab", New String() {nextKey})

                        ' The newly selected chat gets its draft restored and its remote desktop
                        ' icons refreshed; a plugin chat shows the plugin container again.
                        Dim objChat As ExtendsChatArgs = BrowserChatCollection.GetExtendsChatArg(nextKey)
                        If objChat IsNot Nothing Then
                            Call ChangeDraftMsgToLastRecentMessage(objChat)
                            ChangeRDIcons(objChat, "", False)
                            If objChat.IsPlugin = True Then
                                ShowPluginContainer(True)
                            End If
                        End If
                    End If

                    ' On the recent tab the selection is cleared when no chats remain; otherwise
                    ' the closed chat leaves the recent list. For an announcement the key loses
                    ' its first character and gains "/Announce", so "xabc" becomes "abc/Announce".
                    If RECENT_TAB_SELECTED = True AndAlso BrowserChatCollection.GetChatsCount() = 0 Then
                        CHAT_KEY = ""
                        My.Forms.frmUsers.ClearSelectedUser()
                    ElseIf RECENT_TAB_SELECTED = True Then
                        If xArg.PluginName = "Announcement" Then
                            cKey = xArg.Key.Substring(1)
                            cKey &= "/Announce"
                        End If
                        My.Forms.frmUsers.RemoveRecentUser(cKey, False)
                    End If
                End If
            End If
            ' Reaction logs are removed whichever branch ran above, including after Me.Close.
            RemoveReactLogs(xArg)

            CLOSETAB_CANCEL = False
        Catch ex As Exception
            CLOSETAB_CANCEL = False
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A key counts as active when it equals either the Bare or the User form of _sendKey. Without
    ''' a send key, or after an error, the function falls through and returns False.
    ''' </summary>
    Public Function IsActiveChatTab(cKey As String) As Boolean
        Try
            If _sendKey IsNot Nothing Then
                Return cKey = _sendKey.Bare OrElse cKey = _sendKey.User
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Function

    Public Sub ShowAddUserMenu(xArg As ExtendsChatArgs)
        Try
            ' With the all-users tab turned off, the group and department entries are hidden
            ' before the menu is shown.
            If DISPLAY_ALL_USERS_TAB = False Then
                mnuGroups.Visible = False
                tssDeparments.Visible = False
            End If
            ICHAT_TABS.ShowAddUserMenu(Me, xArg)
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Private Sub mnuUsers_Click(sender As Object, e As EventArgs) Handles mnuUsers.Click
        ChooseUsers()
    End Sub

    Public Sub ChooseUsers()
        Try
            ' Opens the custom group chooser seeded with the current chat's bare key, passing
            ' ADD_OFFLINEUSER_GROUP_CHAT through.
            ExtendsGroupChat.OpenCustomGroups(False, False, _sendKey.Bare, "", 0, False, ADD_OFFLINEUSER_GROUP_CHAT)
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
#End Region
#End Region


#Region "Class Methods"
    ''' <summary>
    ''' Adds a named user to the shortcut cache and, when the grid already lists users, as a new
    ''' grid row. The signed-in user, unknown names and names already in the grid are skipped. An
    ''' empty grid stays empty, though the cache is still updated.
    ''' </summary>
    Public Sub AddShortCutCommandUser(xArg As ExtendsChatArgs, displayName As String)
        Try
            If displayName = ExClient.Client().Displayname Then
                Return
            End If

            If xArg Is Nothing Then
                Return
            End If

            Dim lu As LUser = UserCollection.GetUserByName(displayName)
            If lu Is Nothing Then
                Return
            End If

            AddShortCutCommandUserToCache(xArg, lu)

            If lstUserArg.Rows.Count = 0 Then
                Return
            End If

            If lstUserArg.Rows.Count > 0 Then
                For Each row As DataGridViewRow In lstUserArg.Rows
                    If row.Cells(0).Value = displayName Then
                        Return
                    End If
                Next
            End If

            ' The row is styled like those from UpateShortCutUserDataGridRow, and the user id goes
            ' into the cell Tag so UpdateUserPhotoInShortCutUserGrid can find the user again.
            Dim valueObjs As String() = New String() {displayName}
            lstUserArg.Rows.Add(valueObjs)
            Dim rIndex As Short = lstUserArg.RowCount - 1

            Dim cellStyle As New Font("Segoe UI", 11.0!, FontStyle.Regular)
            lstUserArg.Rows(rIndex).Height = 35
            lstUserArg.Item(0, rIndex).ReadOnly = True
            lstUserArg.Item(0, rIndex).Style.ForeColor = Color.FromArgb(64, 108, 191)
            lstUserArg.Item(0, rIndex).Style.Font = cellStyle
            CType(lstUserArg.Item(0, rIndex), PlainTextAndImageCell).Tag = lu.UserId

            CType(lstUserArg.Item(0, rIndex), PlainTextAndImageCell).Image = CropToCircle(GetUserPhoto(lu.UserId, lu.UserStatus, True, False, True, True, 5, False, "", ""), 21)
            lstUserArg.Rows(rIndex).DefaultCellStyle.SelectionBackColor = ToColor("#EAEAEA")
            ' The grid grew by one row, so the list height and the scroll bar are resized.
            SetShortCutCommandUserHeight()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the list and, unless both the previous and current chat types are "S", empties the
    ''' grid and the cache. Single chats all share the key "S", so their cache stays valid across
    ''' tabs. In the default view only the active tab may clear it.
    ''' </summary>
    Public Sub ClearShortCutCommandUsers(xArg As ExtendsChatArgs)
        Try
            If IsLoaded = False Then Return
            If DEFAULTVIEW = True AndAlso (ICHAT_TABS.GetActiveChatKey <> xArg.Key) Then Return
            Dim chatType As String = GetChatType(xArg)

            lstUserArg.Visible = False
            If _prevChatType = chatType AndAlso chatType = "S" Then
                Return
            End If

            lstUserArg.Rows.Clear()
            ClearShortCutCommandUsersCache()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chat rooms are checked before group chats, so args flagged as both map to "C"; null maps to
    ''' "S".
    ''' </summary>
    Private Function GetChatType(xArg As ExtendsChatArgs) As String
        If xArg Is Nothing Then
            Return "S"
        ElseIf xArg.IsChatRoom Then
            Return "C"
        ElseIf xArg.IsGroupChat Then
            Return "G"
        Else
            Return "S"
        End If
    End Function

    ''' <summary>
    ''' Single chats share the key "S" because they all list the same users; rooms and groups get
    ''' keys such as "G|" followed by the chat key, so each keeps its own member list.
    ''' </summary>
    Private Function GetShortCutCommandUsersKey(xArg As ExtendsChatArgs) As String
        If xArg Is Nothing Then Return String.Empty

        Dim chatType As String = GetChatType(xArg)
        If chatType = "S" Then
            Return chatType
        Else
            Return chatType & "|" & xArg.Key
        End If
    End Function

    Private Sub ClearShortCutCommandUsersCache()
        _shortCutUsers = Nothing
        _shortCutUsersKey = String.Empty
    End Sub

    ''' <summary>
    ''' Inserts a user into the cache and keeps it sorted by name. Nothing changes when there is no
    ''' cache, the cache belongs to another chat key, the user id is already present, or the user is
    ''' the signed-in user.
    ''' </summary>
    Private Sub AddShortCutCommandUserToCache(xArg As ExtendsChatArgs, u As OM.User.UserInfo)
        Try
            If u Is Nothing OrElse _shortCutUsers Is Nothing Then
                Return
            End If

            If _shortCutUsersKey <> GetShortCutCommandUsersKey(xArg) Then
                Return
            End If

            If _shortCutUsers.Any(Function(su) su.UserId = u.UserId) Then
                Return
            End If
            If u.Name = ExClient.Client().Displayname Then
                Return
            End If
            ' Concat and ToArray build a new array, so an array read from _shortCutUsers earlier
            ' is left as it was.
            _shortCutUsers = _shortCutUsers.Concat(New OM.User.UserInfo() {u}).OrderBy(Function(su) su.Name).ToArray
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Drops every cached user whose name equals displayName, and only when the cache belongs to
    ''' this chat's key.
    ''' </summary>
    Public Sub RemoveShortCutCommandUserFromCache(xArg As ExtendsChatArgs, displayName As String)
        Try
            If _shortCutUsers Is Nothing OrElse String.IsNullOrEmpty(displayName) Then
                Return
            End If

            If _shortCutUsersKey <> GetShortCutCommandUsersKey(xArg) Then
                Return
            End If

            _shortCutUsers = _shortCutUsers.Where(Function(su) su.Name <> displayName).ToArray
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the first list-box argument type is resized; then the slim scroll bar is synced to the
    ''' new grid height.
    ''' </summary>
    Private Sub SetShortCutCommandUserHeight()
        Try
            If _iChatArgType Is Nothing Then Return
            For Each c As IChatCommandArgType In _iChatArgType
                If c.GetType.Equals(GetType(ChatCommandListBoxArgType)) Then
                    CType(c, ChatCommandListBoxArgType).SetHeight()
                    Exit For
                End If
            Next

            SyncUserArgSlimScrollBar()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the cache from scratch for a chat: rooms and groups take their members from
    ''' ICHAT_TABS, while single chats take all users except the signed-in one, both sorted by name.
    ''' The key is stored last, so after an error or a null member list the cache stays empty and
    ''' the key blank.
    ''' </summary>
    Public Sub LoadShortCutCommandUsers(xArg As ExtendsChatArgs)
        Try
            If IsLoaded = False Then Return
            If xArg Is Nothing Then Return
            If DEFAULTVIEW = True AndAlso (ICHAT_TABS.GetActiveChatKey <> xArg.Key) Then Return

            Dim chatType As String = GetChatType(xArg)
            ' ClearShortCutCommandUsers reads _prevChatType to keep the list while moving between
            ' single chats.
            _prevChatType = chatType

            lstUserArg.Visible = False
            lstUserArg.Rows.Clear()
            ClearShortCutCommandUsersCache()

            If xArg.IsChatRoom = True OrElse xArg.IsGroupChat = True Then
                Dim groupUsers() As Long = ICHAT_TABS.GetGroupChatUsers(Me, xArg, 0)
                If groupUsers Is Nothing Then Return
                ' Group members are matched by id against GetAllUsers, while single chats draw
                ' from GetUsers.
                _shortCutUsers = UserCollection.GetAllUsers().OrderBy(Function(us) us.Name).Where(Function(us) groupUsers.Contains(us.UserId)).ToArray
            Else
                _shortCutUsers = UserCollection.GetUsers().OrderBy(Function(us) us.Name).Where(Function(us) us.Name <> ExClient.Client().Displayname).ToArray
            End If

            _shortCutUsersKey = GetShortCutCommandUsersKey(xArg)
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the grid from the cache, reloading the cache first when it is missing or keyed to
    ''' another chat. An empty search shows the first 50 users by name; otherwise it shows names
    ''' that contain the text, ignoring case, or pass IsSubSequenceOrEqualOf, also capped at 50.
    ''' </summary>
    Private Sub LoadShortCutCommandUsersBySearch(searchText As String)
        Try
            lstUserArg.Rows.Clear()

            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg IsNot Nothing Then
                If _shortCutUsers Is Nothing OrElse Not _shortCutUsersKey = GetShortCutCommandUsersKey(xArg) Then
                    LoadShortCutCommandUsers(xArg)
                End If
            End If

            If _shortCutUsers Is Nothing Then
                Return
            End If

            Dim selectionBackColor As Color = ToColor("#EAEAEA")
            Dim cellStyle As New Font("Segoe UI", 11.0!, FontStyle.Regular)

            Dim users As IEnumerable(Of OM.User.UserInfo) = Nothing
            If String.IsNullOrEmpty(searchText) Then
                users = _shortCutUsers.Take(50)
            Else
                users = _shortCutUsers.Where(Function(us) us.Name.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                   us.Name.IsSubSequenceOrEqualOf(searchText)).Take(50)
            End If

            ' All rows are built in one pass and added with AddRange; photos are set only after
            ' the rows are in the grid.
            Dim dgRows() As DataGridViewRow = users.Select(Function(u) UpateShortCutUserDataGridRow(New DataGridViewRow, u, cellStyle, selectionBackColor)).ToArray

            lstUserArg.Rows.AddRange(dgRows)
            SetShortCutCommandUserHeight()
            UpdateUserPhotoInShortCutUserGrid()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads each row's user id back from its cell Tag; a row whose user is not found keeps its
    ''' current image. Any error ends the pass without logging.
    ''' </summary>
    Private Sub UpdateUserPhotoInShortCutUserGrid()
        Try
            Dim rIndex As Short
            For rIndex = 0 To lstUserArg.Rows.Count - 1
                Dim userId As Int64
                Dim dgr As DataGridViewRow = lstUserArg.Rows(rIndex)
                Int64.TryParse(dgr.Cells(0).Tag, userId)
                Dim u As LUser = UserCollection.GetUser(userId)
                If u IsNot Nothing Then
                    CType(dgr.Cells(0), PlainTextAndImageCell).Image = CropToCircle(GetUserPhoto(userId, u.UserStatus, True, False, True, True, 5, False, "", ""), 21)
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds one read-only name cell with the user id in its Tag, the form
    ''' UpdateUserPhotoInShortCutUserGrid reads back.
    ''' </summary>
    Private Function UpateShortCutUserDataGridRow(dgrRow As DataGridViewRow, u As OM.User.UserInfo, cellFont As Font, selectionBackColor As Color) As DataGridViewRow
        Dim cellUser As New PlainTextAndImageCell
        cellUser.Value = u.Name
        cellUser.Style.ForeColor = Color.FromArgb(64, 108, 191)
        cellUser.Style.Font = cellFont
        cellUser.Tag = u.UserId
        dgrRow.Cells.Add(cellUser)
        cellUser.ReadOnly = True
        dgrRow.DefaultCellStyle.SelectionBackColor = selectionBackColor
        Return dgrRow
    End Function

    Public Function GetXArg() As ExtendsChatArgs
        ' The args are looked up by the Bare form of the current send key.
        Return ICHAT_TABS.GetExtendsArg(Me, _sendKey.Bare)
    End Function

    Private Sub webChat_SizeChanged(sender As Object, e As EventArgs) Handles webChat.SizeChanged
        Try
            If Me.IsDisposed Then Return

            ' On a browser resize the tabs, the panel body height and the plugin container are
            ' adjusted, in that order.
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ICHAT_TABS.WebBrowserSizeChanged(Me, xArg)
            AdjustPanelBodyHeight(xArg)
            ResizePluginContainer(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AdjustPanelBodyHeight(xArg As ExtendsChatArgs)
        Try
            ' The page script resizes the panel body only when IE_VERSION is below 9 and a
            ' document is loaded.
            If IE_VERSION >= 9 Then Return
            If webChat.Document IsNot Nothing Then
                webChat.Document.InvokeScript("adjustpanelbodyheight", New String() {xArg.Key})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ToggleSendBox(val As Boolean)
        Try
            ' The tool panel, send container and splitter are always shown or hidden together.
            pnlChatTool.Visible = val
            pnlSendContainer.Visible = val
            SplitterEX1.Visible = val
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub InitUserArgSlimScrollBar()
        Try
            ' Attaches the scroll bar only once; later calls return early. Detaching is hooked to
            ' the form's Disposed event.
            If _slimScrollUserArg IsNot Nothing Then Return

            _slimScrollUserArg = New SlimGridScrollBar
            _slimScrollUserArg.AutoHide = True
            _slimScrollUserArg.ThumbWidth = 4
            _slimScrollUserArg.Attach(lstUserArg)
            AddHandler Me.Disposed, AddressOf DetachUserArgSlimScrollBar
        Catch ex As Exception
            LogData("InitUserArgSlimScrollBar", ex)
        End Try
    End Sub

    Private Sub SyncUserArgSlimScrollBar()
        Try
            ' Does nothing until InitUserArgSlimScrollBar has created the bar.
            If _slimScrollUserArg Is Nothing Then Return
            _slimScrollUserArg.SyncBar()
        Catch ex As Exception
            LogData("SyncUserArgSlimScrollBar", ex)
        End Try
    End Sub

    Private Sub DetachUserArgSlimScrollBar(sender As Object, e As EventArgs)
        Try
            If _slimScrollUserArg Is Nothing Then Return
            _slimScrollUserArg.Detach()
        Catch ex As Exception
            LogData("DetachUserArgSlimScrollBar", ex)
        End Try
    End Sub
#End Region

    ''' <summary>The reactions logged for the chat are shown with it, so the kept ones go.</summary>
    Public Sub RemoveReactLogs(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            ' Group chats and rooms remove by chat key, passing 0 as the user; single chats remove
            ' by the other user's id.
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                ChatLogHelper.RemoveReactLogs(0, xArg.Key)
            ElseIf xArg.ToUser IsNot Nothing Then
                ChatLogHelper.RemoveReactLogs(xArg.ToUser.UserId)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The form with no chat left: send box, reply and search are emptied.</summary>
    Private Sub ClearForm(Optional xArg As ExtendsChatArgs = Nothing)
        Try
            ' Nothing runs on a disposed form; the auto-close timer is stopped only when args are
            ' given.
            If IsDisposed Then Exit Sub
            txtSend.Clear()
            HideReplyMessage(False)
            CloseSearchPanel()
            If xArg IsNot Nothing Then StopAutoCloseTimer(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
