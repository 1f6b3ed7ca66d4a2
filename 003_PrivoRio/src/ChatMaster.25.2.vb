' Closes browser-hosted chat tabs, keeps a cached, name-sorted list of users for the
' shortcut-command user picker, and sizes the plugin panel and browser area of the chat form.
' CloseWebChat resolves the tab's ExtendsChatArgs, which may be redirected to a merged
' announcement tab. It then shuts down calls and remote desktop tied to that tab, removes it from
' the tab collection, and either closes the form or selects another tab. The picker cache lives in
' _shortCutUsers together with _shortCutUsersKey, which names the chat the cache was built for.
' LoadShortCutCommandUsers fills both fields, the add and remove helpers change the cache only
' while that key matches the current chat, and the search routine reloads a stale cache before
' showing at most 50 rows. CLOSETAB_CANCEL is shared state that CloseWebChat sets during a close
' and clears again when it finishes.
Imports OM.Common
Imports OM.Common.Modcommon
Imports OM.User
Imports OM.Packet
Imports OM.ChatCommands

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ' variable added previous chat type


    ''' <summary>
    ''' close web chat
    ''' </summary>
    ''' <param name="cKey"></param>
    ''' <param name="isEscape"></param>
    ''' <remarks></remarks>
    Public Sub CloseWebChat(cKey As String, Optional isEscape As Boolean = False, Optional nextKey As String = "",
                            Optional pluginName As String = "", Optional isDirectClose As Boolean = False)
        Try
            Dim xArg As ExtendsChatArgs = BrowserChatCollection.GetExtendsChatArg(cKey)
            ' When no args exist for the key and grouped announcements are enabled, an
            ' Announcement plugin close falls back to the first announcement key, so the grouped
            ' tab is the one that gets closed.
            If xArg Is Nothing AndAlso pluginName = "Announcement" AndAlso IS_GROUP_ANNOUNCEMENTS = True Then
                cKey = Util.GetFirstAnnouncementKey()
                If Not String.IsNullOrEmpty(cKey) Then
                    xArg = BrowserChatCollection.GetExtendsChatArg(cKey)
                End If
            End If
            ' Returns silently when the form is disposed or no args were found, including when the
            ' announcement fallback also found nothing.
            If IsDisposed OrElse xArg Is Nothing Then Return

            ' CloseCancel is only consulted while CLOSETAB_CANCEL is False; the flag is set True
            ' further down during a close, so the check is skipped while it stays set.
            If CLOSETAB_CANCEL = False AndAlso CloseCancel(xArg) Then Return

            ' A plugin tab can veto the close through CanClosePlugin, in which case nothing below
            ' runs.
            If xArg.IsPlugin AndAlso Not CanClosePlugin(xArg) Then Return

            If xArg.IsOboProcessing Then StopOboReply()
            Dim isCloseMeOnly As Boolean = xArg.IsCloseMeOnly
            ' A close-me-only tab is treated as a normal close when no announcements other than
            ' new ones remain, so its header is removed as well.
            If isCloseMeOnly AndAlso Util.GetAnnouncementCountExceptNew() = 0 Then isCloseMeOnly = False


            ' The browser tab header is removed only on a full close; a close-me-only request
            ' leaves the header in place.
            If Not isCloseMeOnly Then
                If IsMergeAnnouncement(xArg) Then
                    ' For merged announcements the script returns the key of the tab now hosting
                    ' the plugin. If that key differs from cKey, the merged tab's header is
                    ' closed, the original key is dropped from the collection, and cKey switches
                    ' so later steps act on the merged tab.
                    Dim merge_key As String = webChat.Document.InvokeScript("getplugintabkey", New String() {xArg.PluginName})
                    If Not String.IsNullOrEmpty(merge_key) Then
                        If Not merge_key = cKey Then
                            webChat.Document.InvokeScript("closechattabheader", New String() {merge_key, Func.CBit(IS_SINGLE_WINDOW_VIEW)})
                            ICHAT_TABS.RemoveBrowserChatCollection(cKey)
                            cKey = merge_key
                            ' xArg is replaced only when the merged key is in the collection;
                            ' otherwise the earlier args stay in use while cKey already points at
                            ' the merged key.
                            If BrowserChatCollection.CheckChatExists(cKey) Then
                                xArg = BrowserChatCollection.GetExtendsChatArg(cKey)
                            End If
                        End If
                    End If
                End If

                webChat.Document.InvokeScript("closechattabheader", New String() {xArg.Key, Func.CBit(IS_SINGLE_WINDOW_VIEW)})
            End If

            ' The video and voice click handlers run only when the closing key equals
            ' VOICECALL_KEY, so a call bound to another tab is untouched.
            If VIDEOCALL OrElse VOICECALL Then
                If VOICECALL_KEY.Equals(cKey) Then
                    If VIDEOCALL Then
                        Video_click(xArg)
                    End If
                    If VOICECALL Then
                        Voicechat_click(xArg)
                    End If
                End If
            End If

            'check remote desktop is on and closing current chat then raise closing code
            If xArg.RD IsNot Nothing AndAlso xArg.RD.RemoteDesktop Then
                ' The global remote desktop flag is cleared before the client is told to close.
                REMOTEDESK = False
                xArg.RD.CloseClient("RD")

            End If

            If _snipImageEditor IsNot Nothing AndAlso
                String.Equals(xArg.Key, _snipImageEditor.ChatKey) Then
                _snipImageEditor.OpenChat(xArg.Key)
            End If
            ' Escape closes leave the flag unchanged. It is reset to False at the end of the
            ' method and in the outer Catch, so an error does not leave it set.
            If Not isEscape Then CLOSETAB_CANCEL = True
            ' Failures while updating the title bar chat count are logged and do not stop the rest
            ' of the close.
            Try
                If TitlebarChatCount.CheckUserExists(cKey) Then
                    TitlebarChatCount.ReplaceUser(cKey)
                    frmMain.ChangeTitleInTaskBar(False)
                End If

            Catch ex As Exception
                LogData("CloseWebChat", ex)
            End Try
            If Not isCloseMeOnly AndAlso IsMergeAnnouncement(xArg) Then
                Actions.CloseGroupAnnouncements(Me)
            End If
            ' The tab is removed here, before the GetChatsCount checks below, so those counts no
            ' longer include it.
            ICHAT_TABS.RemoveBrowserChatCollection(cKey)
            If xArg.IsPlugin Then
                Dim pDetail As OM.Plugin.Details = BrowserHelper.GetPluginDetail(xArg)
                If pDetail IsNot Nothing Then
                    ' Unsent plugin draft text is copied into the recent-tab entry before
                    ' ClosePlugin discards the plugin.
                    If Not String.IsNullOrEmpty(pDetail.DraftText) Then
                        ChangeDraftmsginRecentTab(xArg, xArg.Key, pDetail.DraftText, True)
                    End If
                End If
                ClosePlugin(xArg)
                ' The plugin panel is hidden, and therefore emptied, only when the closing tab is
                ' the active one according to _sendKey.
                If IsActiveChatTab(cKey) Then
                    ShowPluginContainer(False)
                End If
            End If

            ' Outside the default tabbed view the whole form closes. In the default view the form
            ' stays open and either another tab is selected or, with no chats left, the chat area
            ' is cleared.
            If Not DEFAULTVIEW Then
                Close()
            Else
                If BrowserChatCollection.GetChatsCount = 0 Then
                    CHAT_KEY = ""
                    ClearForm(xArg)
                    'removed the closing conversation if count is zero - chat has been closed
                    frmMain.CloseTab("Chat", isDirectClose)
                    frmUsers.ClearSelectedUser()
                Else
                    If IsActiveChatTab(cKey) Then
                        ' The next tab comes from the caller's nextKey, then from the browser's
                        ' getnexttab script, then from the collection's next chat, in that order.
                        If String.IsNullOrEmpty(nextKey) = True Then

                            nextKey = webChat.Document.InvokeScript("getnexttab", New String() {cKey})

                            If String.IsNullOrEmpty(nextKey) = True Then nextKey = BrowserChatCollection.GetNextChat().Key

                        End If

                        webChat.Document.InvokeScript("selectchattab", New String() {nextKey})

                        Dim nxtArg As ExtendsChatArgs = BrowserChatCollection.GetExtendsChatArg(nextKey)
                        If nxtArg IsNot Nothing Then

                            ' The newly selected tab gets its draft restored and its remote
                            ' desktop icons refreshed, and the plugin panel is shown if it is a
                            ' plugin tab.
                            ChangeDraftMsgToLastRecentMessage(nxtArg)
                            ChangeRDIcons(nxtArg, "", False)

                            If nxtArg.IsPlugin Then

                                ShowPluginContainer(True)

                            End If
                        End If
                    End If

                    ' With the recent list visible, either the selected user is cleared when no
                    ' chats remain or the closed chat's entry is removed from the list.
                    If RECENT_TAB_SELECTED AndAlso BrowserChatCollection.GetChatsCount = 0 Then
                        CHAT_KEY = ""
                        frmUsers.ClearSelectedUser()

                    ElseIf RECENT_TAB_SELECTED Then

                        ' Recent-list entries for announcements use a different key: the first
                        ' character is dropped and "/Announce" appended, so a key "Kxy" becomes
                        ' "xy/Announce".
                        If xArg.PluginName = "Announcement" Then
                            cKey = xArg.Key.Substring(1)
                            cKey = String.Concat(cKey, "/Announce")

                        End If

                        frmUsers.RemoveRecentUser(cKey, False)


                    End If

                End If
            End If
            RemoveReactLogs(xArg)
            CLOSETAB_CANCEL = False
        Catch ex As Exception
            CLOSETAB_CANCEL = False
            LogData(ex)

        End Try

    End Sub

    ''' <summary>
    ''' True when the key equals either the bare or the user form of _sendKey; returns the default
    ''' False when _sendKey is Nothing or an error is logged.
    ''' </summary>
    Public Function IsActiveChatTab(cKey As String) As Boolean
        Try
            If _sendKey IsNot Nothing Then
                Return (cKey = _sendKey.Bare OrElse cKey = _sendKey.User)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub ShowAddUserMenu(xArg As ExtendsChatArgs)
        Try
            ' The group and department menu entries are hidden when the all-users tab is off;
            ' nothing here shows them again.
            If Not DISPLAY_ALL_USERS_TAB Then
                mnuGroups.Visible = False
                tssDeparments.Visible = False
            End If
            ICHAT_TABS.ShowAddUserMenu(Me, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub mnuUsers_Click(sender As Object, e As EventArgs) Handles mnuUsers.Click
        ChooseUsers()
    End Sub

    Public Sub ChooseUsers()
        Try
            ExtendsGroupChat.OpenCustomGroups(False, False, _sendKey.Bare, "", 0, False, ADD_OFFLINEUSER_GROUP_CHAT)
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

#Region "commandUser"

    ''' <summary>
    ''' Adds a user to both the cache and the visible picker grid. Your own display name, a missing
    ''' xArg and unknown names are ignored.
    ''' </summary>
    Public Sub AddShortCutCommandUser(xArg As ExtendsChatArgs, displayName As String)
        Try
            If displayName = ExClient.Client().Displayname Then Return

            If xArg Is Nothing Then Return

            Dim u As LUser = UserCollection.GetUserByName(displayName)
            If u Is Nothing Then Return
            AddShortCutCommandUserToCache(xArg, u)

            ' The grid is appended to only when it already has rows, so an empty picker stays
            ' empty; a name already listed in the first column stops the add.
            If lstUserArg.Rows.Count = 0 Then Return
            If lstUserArg.Rows.Count > 0 Then
                For Each r As DataGridViewRow In lstUserArg.Rows
                    If r.Cells(0).Value = displayName Then Return

                Next
            End If


            #Region "edit"

            Dim rowArray As String() = New String() {displayName}

            lstUserArg.Rows.Add(rowArray)
            Dim index As Int16 = (lstUserArg.RowCount - 1)


            Dim cellFont As New Font("Segoe UI", 11, FontStyle.Regular)

            lstUserArg.Rows(index).Height = 35
            lstUserArg.Item(0, index).ReadOnly = True

            lstUserArg.Item(0, index).Style.ForeColor = Color.FromArgb(64, 108, 191)
            lstUserArg.Item(0, index).Style.Font = cellFont

            ' The user id in the cell Tag is what UpdateUserPhotoInShortCutUserGrid later parses
            ' to look up the photo.
            CType(lstUserArg.Item(0, index), OM.Common.PlainTextAndImageCell).Tag = u.UserId

            CType(lstUserArg.Item(0, index), OM.Common.PlainTextAndImageCell).Image = OM.Common.CropToCircle(GetUserPhoto(u.UserId, u.UserStatus, True, False, True, True, 5, False, "", ""), 21)


            lstUserArg.Rows(index).DefaultCellStyle.SelectionBackColor = ToColor("#EAEAEA")

            SetShortCutCommandUserHeight()

            #End Region

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Acts only for the active tab in the default view. The grid is always hidden, but rows and
    ''' cache are kept when both the previous and current chats are single ("S"), since single chats
    ''' share one cache key.
    ''' </summary>
    Public Sub ClearShortCutCommandUsers(xArg As ExtendsChatArgs)
        Try
            If Not Me.IsLoaded Then Return
            If DEFAULTVIEW Then
                If Not ICHAT_TABS.GetActiveChatKey = xArg.Key Then Return
            End If

            Dim TYPE As String = Me.GetChatType(xArg)


            lstUserArg.Visible = False
            If _prevChatType = TYPE AndAlso TYPE = "S" Then Return

            lstUserArg.Rows.Clear()

            ClearShortCutCommandUsersCache()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Chat rooms are checked before group chats; Nothing and everything else count as single
    ''' ("S").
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

#Region "Cache"

    ''' <summary>
    ''' All single chats share the key "S", while group chats and rooms include the tab key, e.g.
    ''' "G|abc". A Nothing xArg gives an empty key.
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
    ''' The new user is concatenated and the whole array re-sorted by name. Nothing happens when the
    ''' cache isn't loaded, belongs to another chat, already has the name, or the name is your own.
    ''' </summary>
    Private Sub AddShortCutCommandUserToCache(xArg As ExtendsChatArgs, u As UserInfo)
        Try
            If u Is Nothing OrElse _shortCutUsers Is Nothing Then Return

            If _shortCutUsersKey <> GetShortCutCommandUsersKey(xArg) Then Return
            If _shortCutUsers.Any(Function(su) su.Name = u.Name) Then Return
            If u.Name = ExClient.Client().Displayname Then Return
            _shortCutUsers = _shortCutUsers.Concat({u}).OrderBy(Function(su) su.Name).ToArray()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every cached user with that name, but only when the cache belongs to the given chat.
    ''' </summary>
    Public Sub RemoveShortCutCommandUserFromCache(xArg As ExtendsChatArgs, displayName As String)
        Try
            If _shortCutUsers Is Nothing OrElse String.IsNullOrEmpty(displayName) Then Return
            If _shortCutUsersKey <> GetShortCutCommandUsersKey(xArg) Then Return

            _shortCutUsers = _shortCutUsers.Where(Function(su) su.Name <> displayName).ToArray()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

#End Region

#Region "Height"

    ''' <summary>
    ''' Only the first argument type whose runtime type is exactly ChatCommandListBoxArgType gets
    ''' SetHeight; subclasses are not matched.
    ''' </summary>
    Private Sub SetShortCutCommandUserHeight()
        Try
            If _iChatArgType Is Nothing Then Return
            For Each i As IChatCommandArgType In _iChatArgType
                If i.GetType().Equals(GetType(ChatCommandListBoxArgType)) Then
                    CType(i, ChatCommandListBoxArgType).SetHeight()
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

#End Region


#Region "load"

    ''' <summary>
    ''' Rebuilds the cache for the active chat. _prevChatType is recorded here and later read by
    ''' ClearShortCutCommandUsers to decide whether the cache can be kept.
    ''' </summary>
    Public Sub LoadShortCutCommandUsers(xArg As ExtendsChatArgs)
        Try

            If Not Me.IsLoaded Then Return
            If xArg Is Nothing Then Return
            If DEFAULTVIEW Then
                If Not ICHAT_TABS.GetActiveChatKey = xArg.Key Then Return
            End If

            Dim TYPE As String = Me.GetChatType(xArg)
            _prevChatType = TYPE

            lstUserArg.Visible = False
            lstUserArg.Rows.Clear()
            ClearShortCutCommandUsersCache()
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then

                Dim completedGrps = New With {.members = ICHAT_TABS.GetGroupChatUsers(Me, xArg, 0)}
                ' If the member list is Nothing, the cache stays cleared with an empty key, so the
                ' next search attempts the load again.
                If completedGrps.members Is Nothing Then Return

                ' Users are sorted by name first and then filtered to the chat's member ids, so
                ' the cache comes out in name order.
                _shortCutUsers =
                    UserCollection.GetAllUsers().OrderBy(Function(us) us.Name).Where(Function(us) completedGrps.members.Contains(us.UserId)).ToArray()


            Else

                ' Single chats offer all users except yourself, which is why they can share one
                ' cache key.
                _shortCutUsers = UserCollection.GetUsers().OrderBy(Function(us) us.Name).Where(Function(us) us.Name <> ExClient.Client().Displayname).ToArray()

            End If
            ' The key is stamped only after a successful load; after an exception it stays empty
            ' and the cache counts as stale.
            _shortCutUsersKey = GetShortCutCommandUsersKey(xArg)

        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the cache, reloading first when the cache is missing or built for
    ''' another chat. Matching is a case-insensitive prefix on the name, and the result is capped at
    ''' the first 50 in name order; an empty search shows the first 50.
    ''' </summary>
    Private Sub LoadShortCutCommandUsersBySearch(searchText As String)
        Try
            lstUserArg.Rows.Clear()


            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg IsNot Nothing AndAlso _
                (_shortCutUsers Is Nothing OrElse _shortCutUsersKey <> GetShortCutCommandUsersKey(xArg)) Then

                LoadShortCutCommandUsers(xArg) 'to update cache
            End If

            If _shortCutUsers Is Nothing Then Return

            Dim selectionBackColor As Color = ToColor("#EAEAEA")
            Dim cellFont As New Font("Segoe UI", 11, FontStyle.Regular)

            Dim u As IEnumerable(Of UserInfo)
            If String.IsNullOrEmpty(searchText) Then
                u = _shortCutUsers.Take(50)
            Else
                u = _shortCutUsers.Where(Function(us) us.Name.ToLower().StartsWith(searchText.ToLower())).Take(50)
            End If

            ' Rows are built off-grid and added with a single AddRange instead of being added one
            ' at a time.
            Dim dataRow As DataGridViewRow() = u.Select(Function(su As UserInfo)
                                                            Dim dgrRow As DataGridViewRow = New DataGridViewRow()

                                                            Dim displayName As String = su.Name
                                                            Dim userId As Long = su.UserId

                                                            dgrRow = UpateShortCutUserDataGridRow(dgrRow, su, cellFont, selectionBackColor)

                                                            Return dgrRow
                                                        End Function).ToArray()

            lstUserArg.Rows.AddRange(dataRow)

            SetShortCutCommandUserHeight()

            UpdateUserPhotoInShortCutUserGrid()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks every grid row, loads the photo by the user id stored in the cell Tag, and skips rows
    ''' whose user isn't found. Errors here are swallowed without logging.
    ''' </summary>
    Private Sub UpdateUserPhotoInShortCutUserGrid()
        Try
            Const ROW_FIRST As Int16 = 0


            Dim index As Int16 = (lstUserArg.Rows.Count - 1)
            Dim x As Int16


            For x = ROW_FIRST To index
                Dim userId As Long
                Dim row As DataGridViewRow = lstUserArg.Rows(x)
                ' A Tag that doesn't parse leaves userId at 0 for the lookup.
                Long.TryParse(row.Cells(0).Tag, userId)

                Dim u As LUser = UserCollection.GetUser(userId)

                If u Is Nothing Then Continue For

                CType(row.Cells(0), OM.Common.PlainTextAndImageCell).Image = OM.Common.CropToCircle(GetUserPhoto(userId, u.UserStatus, True, False, True, True, 5, False, "", ""), 21)

            Next

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Builds a one-cell, read-only row with the same colour and font as the rows
    ''' AddShortCutCommandUser creates; the photo is set later.
    ''' </summary>
    Private Function UpateShortCutUserDataGridRow(dgrRow As DataGridViewRow, u As UserInfo, cellFont As Font, selectionBackColor As Color) As DataGridViewRow

        Dim imageCell As New OM.Common.PlainTextAndImageCell()

        imageCell.Value = u.Name
        imageCell.Style.ForeColor = Color.FromArgb(64, 108, 191)


        imageCell.Style.Font = cellFont
        imageCell.Tag = u.UserId

        dgrRow.Cells.Add(imageCell)


        imageCell.ReadOnly = True

        dgrRow.DefaultCellStyle.SelectionBackColor = selectionBackColor

        Return dgrRow

    End Function

#End Region

#End Region
    Public Function GetXArg() As ExtendsChatArgs

        Return ICHAT_TABS.GetExtendsArg(Me, _sendKey.Bare)

    End Function

    ''' <summary>
    ''' On a resize, the tab logic is notified, the panel body height is adjusted for older
    ''' browsers, and the plugin panel is resized to match.
    ''' </summary>
    Private Sub webChat_SizeChanged(sender As Object, e As EventArgs) Handles webChat.SizeChanged
        Try
            If IsDisposed Then Return

            Dim xArg As ExtendsChatArgs = GetExtendsArg()


            ICHAT_TABS.WebBrowserSizeChanged(Me, xArg)

            AdjustPanelBodyHeight(xArg)

            ResizePluginContainer()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub AdjustPanelBodyHeight(xArg As ExtendsChatArgs)
        Try
            ' The script adjustment runs only for browser engine versions below 9.
            If IE_VERSION >= 9 Then Return
            If webChat.Document IsNot Nothing Then webChat.Document.InvokeScript("adjustpanelbodyheight", New String() {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' The tool panel, send box and splitter are always shown or hidden together.
    ''' </summary>
    Public Sub ToggleSendBox(val As Boolean)
        Try
            pnlChatTool.Visible = val
            pnlSendContainer.Visible = val
            SplitterEX1.Visible = val

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

#Region "Pnl Plugin Container"

    Private Sub ShowPluginContainer(val As Boolean)
        Try
            If Not pnlPluginContainer.Visible = val Then _
                pnlPluginContainer.Visible = val

            ' Hiding the panel also removes its hosted controls, so showing it again starts empty.
            If Not val Then ClearPluginContainer()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub ClearPluginContainer()
        Try
            pnlPluginContainer.Controls.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The panel sits 60 pixels from the top, or at 0 in single-window view, and fills the rest of
    ''' the form; a 500-pixel-high form gives a 440-pixel panel at y=60. alwaysSet applies the
    ''' layout even while the panel is hidden.
    ''' </summary>
    Private Sub ResizePluginContainer(Optional alwaysSet As Boolean = False)
        Try
            If Not pnlPluginContainer.Visible AndAlso Not alwaysSet Then Return
            Dim top As Int16 = 60
            If IS_SINGLE_WINDOW_VIEW Then top = 0

            pnlPluginContainer.Location = New Point(0, top)

            pnlPluginContainer.Height = Me.Height - top
            pnlPluginContainer.Width = Me.Width
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

#End Region

End Class
