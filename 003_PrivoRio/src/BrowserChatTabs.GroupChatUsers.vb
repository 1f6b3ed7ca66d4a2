' Keeps the member lists of group chats and chat rooms in an embedded browser page up to date, and
' derives from them the chat title, the user count and whether the send box is usable. A list of
' names comes either from a stored temporary entry or from a message body split on semicolons.
' Each name the page script does not already list is added to the page and saved in one batch to
' the local log database. After that the count is refreshed and a deferred interval task, keyed by
' the chat key, re-runs the send-box check. Send-box and top-icon state is driven by the user
' count the page script reports. Chat-room member HTML is instead rebuilt from database rows, and
' detail requests are scheduled for members not known locally.
Imports OM
Imports OM.Packet.protocol.client
Imports OM.Packet
Imports OM.Common
Imports OM.Packet.protocol.iq.muc
Imports OM.Packet.protocol.iq
Imports OM.OMDB.DTO
Imports OM.User
Imports OM.WinMod

Partial Public Class BrowserChatTabs
    Implements IChatTabs

#Region "Groupchat"


#Region "Chat Page Users"

    ''' <summary>
    ''' Returns the sender's user ID only when the presence's x/item child is an AdminItem with
    ''' owner affiliation and fromName resolves in UserCollection. Otherwise it returns 0, the Int64
    ''' default, which is also the result after a logged exception.
    ''' </summary>
    Private Function GetOwnerID(pres As Presence, fromName As String) As Int64
        Dim rs As Int64
        Try
            Dim ownerID As Int64
            ' AndAlso short-circuits, so each SelectSingleElement result is checked for Nothing
            ' before it is used, and the CType cast only runs once the item is known to be exactly
            ' an AdminItem.
            If pres.SelectSingleElement("x") IsNot Nothing AndAlso pres.SelectSingleElement("x").SelectSingleElement("item") IsNot Nothing AndAlso pres.SelectSingleElement("x").SelectSingleElement("item").GetType().Equals(GetType(AdminItem)) AndAlso CType(pres.SelectSingleElement("x").SelectSingleElement("item"), AdminItem).Affiliation = RoomAffiliation.owner Then
                Dim ownerUser As LUser = UserCollection.GetUserByName(fromName)
                If ownerUser IsNot Nothing Then
                    ownerID = ownerUser.UserId
                End If
            End If
            rs = ownerID
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return rs
    End Function

    ''' <summary>
    ''' Interval callback where args(0) is the chat key. It runs inside SyncLock _lock, so it is
    ''' serialized with any other code that holds the same lock.
    ''' </summary>
    Public Sub ToDoProcessGroupChatUsers(args As String())
        Try
            SyncLock (_lock)
                Dim chatkey As String = args(0)
                Dim GCChatForm As ChatMaster = GetGroupChatForm(chatkey)
                Dim xArg As ExtendsChatArgs = GetExtendsArg(chatkey)
                ' This early exit comes before RemoveTempGroupChatUser, so the temp entry stays
                ' stored when the form or the extended args cannot be found.
                If GCChatForm Is Nothing OrElse xArg Is Nothing Then
                    Exit Sub
                End If

                Dim GUser As GroupChatTempUser = GetTempGroupChatUser(xArg.Key)
                If GUser IsNot Nothing Then
                    ProcessGroupChatUsers(GCChatForm, xArg, GUser.Users.ToArray(), GUser.OwnerID, GUser.IsRSSingleChat, GUser.RemoteServerID)
                End If
                ' Removal runs whether or not an entry was found, so each stored user list is
                ' processed at most once.
                RemoveTempGroupChatUser(xArg.Key)
            End SyncLock
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the owner's name from ownerID and adds every name the page does not already list. A
    ''' name counts as the owner by exact, case-sensitive match with that resolved name. The
    ''' database write happens once per call with all new users, even when the batch is empty.
    ''' </summary>
    Public Sub ProcessGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, aUsers As String(), Optional ownerID As Int64 = 0, Optional isRSSingleChat As Boolean = False, Optional remoteServerID As Int64 = 0) Implements IChatTabs.ProcessGroupChatUsers
        Try
            Dim GCUser As New Generic.List(Of GroupChatUser)
            Dim userInfo As LUser
            Dim OwnerName As String = String.Empty

            If ownerID > 0 Then
                userInfo = UserCollection.GetUser(ownerID)
                If userInfo IsNot Nothing Then
                    OwnerName = userInfo.Name
                End If
                ' Marks the current client as owner of this group chat when the owner ID matches
                ' its own user ID.
                If ownerID = ExClient.Client().UserId Then
                    xArg.AmOwnerGroupChat = True
                End If
            End If
            For Each v As String In aUsers
                ' FindGroupUserIndex also returns -1 when cForm is Nothing or on error, so then
                ' every name is treated as new and AddUserInGroup only assigns colors and builds
                ' HTML without script calls.
                If CShort(FindGroupUserIndex(cForm, xArg, v)) <= -1 Then
                    AddUserInGroup(cForm, xArg, v, v.Equals(OwnerName))

#Region "Add Group User"
                    GCUser.Add(New GroupChatUser() With {.GroupChatKey = xArg.Key, .DisplayName = v, .CreatedDate = Now, .IsOwner = v.Equals(OwnerName)})
#End Region

                End If
            Next
            Modcommon.OMLOGDB.AddGroupChatUser(GCUser)
            ' A remote-server single chat is shown as one-to-one. Its name is the first listed
            ' user other than the client's own display name, or Nothing if there is none, and the
            ' flag, name and remote server ID are persisted.
            If isRSSingleChat Then
                xArg.IsRSSingleChat = True
                xArg.Name = aUsers.Where(Function(name)
                                             Return Not name = ExClient.Client().Displayname
                                         End Function).FirstOrDefault()
                Modcommon.OMLOGDB.UpdateGroupChatRSSingleChat(xArg.Key, isRSSingleChat, xArg.Name, remoteServerID)
                If cForm IsNot Nothing Then
                    cForm.SetTitle(xArg)
                    ' The peer photo is only requested when a peer name was found; title and
                    ' online status are set either way.
                    If Not String.IsNullOrEmpty(xArg.Name) Then
                        cForm.webChat.Document.InvokeScript("changephoto", {xArg.Key, HtmlHelper.GetUserImagePathOnly(Nothing, xArg.Name, False, False)})
                    End If
                    Dim st As UserStatus = UserStatus.Online
                    Dim statusText As String = Modcommon.GetUserListStatus(Nothing, st)

                    cForm.webChat.Document.InvokeScript("userstatuschange", {xArg.Key, statusText, BrowserHelper.GetUserStatusHtmlClass(Nothing, False, st), BrowserHelper.GetUserStatusHtmlClass(Nothing, True, st)})
                End If
            End If

            SetTotalUserCountInGroup(cForm, xArg)
            ToDoIntervalTask.Add(String.Format("GCDisableSend_{0}", xArg.Key), New IntervalTaskArgDelegate(AddressOf ToDoGroupChatDisableSend), 1, {xArg.Key})
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Message overload that reads its options from attributes. TryParse leaves ownerID and
    ''' remoteServerID at 0 on bad input, and rsid is only read when rssinglechat is present. A body
    ''' of "alice;bob" becomes {"alice","bob"}.
    ''' </summary>
    Public Sub ProcessGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal m As Message) Implements IChatTabs.ProcessGroupChatUsers
        Try
            Dim ownerID As Int64
            Dim isRSSingleChat As Boolean, remoteServerID As Int64
            If m.HasAttribute("owner") Then Int64.TryParse(m.GetAttribute("owner"), ownerID)
            If m.HasAttribute("rssinglechat") Then
                isRSSingleChat = Func.CBitToBoolean(m.GetAttribute("rssinglechat"))
                If (m.HasAttribute("rsid")) Then Int64.TryParse(m.GetAttribute("rsid"), remoteServerID)
            End If
            ProcessGroupChatUsers(cForm, xArg, m.Body.Split(";"c), ownerID, isRSSingleChat, remoteServerID)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' By the time this interval task runs, the form or args may be gone; an xArg of Nothing makes
    ''' GroupChatDisableSend take its early-exit branch.
    ''' </summary>
    Public Sub ToDoGroupChatDisableSend(args As String())
        Try
            Dim chatkey As String = args(0)
            Dim GCChatForm As ChatMaster = GetGroupChatForm(chatkey)
            Dim xArg As ExtendsChatArgs = GetExtendsArg(chatkey)
            GroupChatDisableSend(GCChatForm, xArg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ChangeGroupChatTitle(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.ChangeGroupChatTitle
        Try
            ' Chat rooms and plugin group chats keep their existing title.
            If xArg.IsChatRoom OrElse xArg.IsPluginGroupChat Then Exit Sub
            Dim users As String() = GetGroupChatUsers(cForm, xArg)
            If users Is Nothing Then Exit Sub
            Dim userCount As Short = CShort(users.Length)

            ' The title is built from up to four member names, but a remote-server single chat
            ' uses its peer name instead. An empty result skips the script call.
            Dim title As String = CreateTitle(cForm, xArg, 4)
            If xArg.IsRSSingleChat Then
                title = xArg.Name
            End If
            If Not String.IsNullOrEmpty(title) Then
                cForm.webChat.Document.InvokeScript("changegroupchattitle", {xArg.Key, title})
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to BrowserHelper with the page's current user list; after a logged exception it
    ''' returns Nothing.
    ''' </summary>
    Public Function CreateTitle(cForm As ChatMaster, xArg As ExtendsChatArgs, count As Integer) As String Implements IChatTabs.CreateTitle
        Dim rs As String
        Try
            rs = BrowserHelper.CreateTitle(GetGroupChatUsers(cForm, xArg), count)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return rs
    End Function

#End Region

    Public Sub GroupChatFormClosed(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.GroupChatFormClosed
        Try
            If xArg.Key Is Nothing Then
                Exit Sub
            End If
            ' The chat is only left on close when the user was not removed by others, it is not a
            ' chat room, and the page reports at most one user. GetUserCountInGroup returns 0 for
            ' a disposed browser or a failed read, which also meets this test.
            If Not xArg.RemovedByOthers AndAlso Not xArg.IsChatRoom AndAlso GetUserCountInGroup(cForm, xArg) <= 1 Then
                ExtendsGroupChat.ExitGroupChat(cForm, xArg)
            End If
            ' The key is removed from the collection on every close that has a key, whether or not
            ' the chat was left.
            BrowserChatCollection.Remove(xArg.Key)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Asks the page script for the member count. It returns 0 when the form, browser document or
    ''' args are missing, when the script result is empty or not a Short, or on error. For example
    ''' "3" gives 3, while "abc" or "40000" give 0 because TryParse leaves rr unset.
    ''' </summary>
    Private Function GetUserCountInGroup(cForm As ChatMaster, xArg As ExtendsChatArgs) As Short
        Try
            If cForm Is Nothing Then Return 0
            If cForm.IsWebBrowserDisposed(True) Then Return 0
            If xArg Is Nothing Then
                Return 0
            End If
            Dim userRowId As String
            If cForm.webChat.Document IsNot Nothing Then
                userRowId = cForm.webChat.Document.InvokeScript("getusercountingroup", {xArg.Key})
            End If
            If userRowId Is Nothing OrElse userRowId.Equals("") Then
                Return 0
            End If
            Dim rr As Short
            Short.TryParse(userRowId, rr)
            Return rr
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Resolves the LUser by name; an unknown name passes Nothing on to the other overload
    ''' unchanged.
    ''' </summary>
    Private Sub AddUserInGroup(cForm As ChatMaster, xArg As ExtendsChatArgs, name As String, Optional ByVal isOwner As Boolean = False)
        Try
            Dim uInfo As LUser = UserCollection.GetUserByName(name)
            AddUserInGroup(cForm, xArg, uInfo, name, isOwner)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Order matters here. The color is assigned first and the vertical and horizontal list items
    ''' are built next, then the row is added through the page script. Only then are the title and
    ''' send box refreshed, so the count the script reports includes the new row.
    ''' </summary>
    Private Sub AddUserInGroup(cForm As ChatMaster, xArg As ExtendsChatArgs, U As LUser, name As String, Optional ByVal isOwner As Boolean = False)
        Try

            BrowserHelper.AddUserColor(xArg, U, name)

            Dim VUsers As String, HUsers As String
            GetGroupUserLi(xArg.Key, U, name, VUsers, HUsers, False, True, isOwner)

            If cForm IsNot Nothing Then
                cForm.webChat.Document.InvokeScript("addgroupuser", {xArg.Key, StringHelper.EscapeSingleQuotesOnly(name), VUsers, HUsers})
                ChangeGroupChatTitle(cForm, xArg)
                GroupChatDisableSend(cForm, xArg)

                ' Outside the default view every chat gets the shortcut command user; in the
                ' default view only the active tab does.
                If Not Modcommon.DEFAULTVIEW OrElse IsActiveChatKey(xArg) Then
                    cForm.AddShortCutCommandUser(xArg, name)
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetTotalUserCountInGroup(cForm As ChatMaster, xArg As ExtendsChatArgs)
        Try
            If cForm IsNot Nothing Then
                ' The page script counts the rows itself from the chat key.
                cForm.webChat.Document.InvokeScript("setgroupusercount", {xArg.Key})
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    'Disable send message
    Public Sub GroupChatDisableSend(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.GroupChatDisableSend
        Try
            ' With no args, an inactive tab in the default view, or a plugin group chat not yet
            ' exited, the box is re-enabled rather than evaluated. Both inner branches pass True,
            ' and ToggleSendBox can still disable it for admin-only rooms.
            If xArg Is Nothing OrElse (Modcommon.DEFAULTVIEW AndAlso Not IsActiveChatKey(xArg)) OrElse (xArg.IsPluginGroupChat AndAlso Not xArg.IsExitGroupChat) Then
                If xArg IsNot Nothing AndAlso cForm IsNot Nothing AndAlso Not cForm.txtSend.Enabled Then
                    ToggleSendBox(cForm, xArg, True)
                ElseIf xArg IsNot Nothing AndAlso cForm IsNot Nothing AndAlso xArg.IsPluginGroupChat AndAlso cForm.txtSend.Enabled Then
                    ToggleSendBox(cForm, xArg, True)
                End If
                Exit Sub
            End If


            ' A plain one-to-one chat, neither room nor group, always keeps its send box enabled.
            If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat Then
                If Not cForm.txtSend.Enabled Then
                    ToggleSendBox(cForm, xArg, True)
                End If
                Exit Sub
            End If
            Dim numUsers As Short
            numUsers = GetUserCountInGroup(cForm, xArg)
            Dim exitDisable As New Text.StringBuilder
            Dim enableButtonBar As Boolean
            ' The peer of a remote-server single chat is shown as Offline when the page lists one
            ' user or fewer, otherwise as Online.
            If xArg.IsRSSingleChat Then
                Dim st As UserStatus = UserStatus.Online
                If numUsers <= 1 Then
                    st = UserStatus.Offline
                End If
                cForm.webChat.Document.InvokeScript("userstatuschange", {xArg.Key, Modcommon.GetUserListStatus(Nothing, st), BrowserHelper.GetUserStatusHtmlClass(Nothing, False, st), BrowserHelper.GetUserStatusHtmlClass(Nothing, True, st)})
            End If

            ' One user or fewer, or a group chat while group-chat creation is disabled, disables
            ' the send box. In that case the list is "Notify,Exit", with "AddUser" first on a
            ' recent tab, and the flag is 0. Three users in an allowed group chat give
            ' "AddUser,Notify,Exit" with flag 1. Chat rooms include AddUser only when ShowManage
            ' is set.
            If numUsers <= 1 OrElse (xArg.IsGroupChat AndAlso Not Modcommon.ENABLED_CREATE_GROUPCHAT) Then
                If xArg.IsRecentTab Then
                    exitDisable.AppendFormat("{0},", "AddUser")
                End If
                exitDisable.AppendFormat("{0},", "Notify")
                exitDisable.AppendFormat("{0},", "Exit")
                enableButtonBar = False
            Else
                If xArg.IsChatRoom Then
                    If xArg.ShowManage Then
                        exitDisable.AppendFormat("{0},", "AddUser")
                    End If
                Else
                    exitDisable.AppendFormat("{0},", "AddUser")
                End If
                exitDisable.AppendFormat("{0},", "Notify")
                exitDisable.AppendFormat("{0},", "Exit")
                enableButtonBar = True
            End If
            ToggleSendBox(cForm, xArg, enableButtonBar)
            If exitDisable.Length > 0 Then
                ' Drops the trailing comma, turning "AddUser,Notify,Exit," into
                ' "AddUser,Notify,Exit".
                exitDisable.Remove(exitDisable.Length - 1, 1)
            End If
            If cForm.webChat.Document IsNot Nothing Then
                cForm.webChat.Document.InvokeScript("togglechattopicons", {xArg.Key, Func.CBit(enableButtonBar), exitDisable.ToString()})
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    'Disable or Enable SendBox
    Private Sub ToggleSendBox(cForm As ChatMaster, xArg As ExtendsChatArgs, val As Boolean)

        Try
            ' Admin-only chats override val: the box is disabled and the page flagged with "1"
            ' regardless of the requested state.
            If ChatRoom.ValidateAdminOnlyChat(xArg) Then
                cForm.ToggleSendBox(False)
                cForm.webChat.Document.InvokeScript("setadminonlychat", {xArg.Key, "1"})
                Exit Sub
            End If
            ' ReadOnly and Enabled are both driven from val, so a disabled box also cannot be
            ' edited.
            cForm.txtSend.ReadOnly = Not val
            cForm.txtSend.Enabled = val
            If val Then
                cForm.txtSend.BackColor = Common.Template.BACKGROUND_COLOR
                cForm.txtSend.BackColor = Common.Template.CHAT_BG_COLOR
                cForm.SplitterEX1.MainColor = Common.Template.BACKGROUND_COLOR
                cForm.SplitterEX1.MainColor = Common.Template.CHAT_BG_COLOR
            Else
                cForm.txtSend.BackColor = Common.Template.DISABLED_COLOR
                ' When disabled, the splitter takes the same color as the text box.
                cForm.SplitterEX1.MainColor = cForm.txtSend.BackColor
            End If
            cForm.SplitterEX1.Refresh()

            cForm.pnlChatToolContainer.Visible = val

            ' The tool panel's visibility follows val. When it is hidden, the form's own
            ' ToggleSendBox(True) is called, and chat rooms clear the page's admin-only flag with
            ' "0".
            If Not cForm.pnlChatToolContainer.Visible Then
                cForm.ToggleSendBox(True)
                If xArg.IsChatRoom Then
                    cForm.webChat.Document.InvokeScript("setadminonlychat", {xArg.Key, "0"})
                End If
            End If

            ' Focus moves to the send box only when it was enabled, the window is active and this
            ' tab is the active chat.
            If WinMod.IsActiveWindow(CLng(cForm.Handle)) AndAlso IsActiveChatKey(xArg) Then
                If val Then
                    cForm.SetSendFocus(True)
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Sub

    Public Function CheckBodyChat(cForm As ChatMaster, chatkey As String) As Boolean Implements IChatTabs.CheckBodyChat
        ' The script result is converted to Boolean implicitly, and there is no exception
        ' handling, so script or document errors reach the caller.
        Return cForm.webChat.Document.InvokeScript("checkbodychat", {chatkey})
    End Function

    ''' <summary>
    ''' Returns the page script's row index for the name, escaped for single quotes as in
    ''' addgroupuser. It returns -1 when the name is not found, when args or form are missing, or on
    ''' error.
    ''' </summary>
    Public Function FindGroupUserIndex(cForm As ChatMaster, xArg As ExtendsChatArgs, name As String) As Integer Implements IChatTabs.FindGroupUserIndex
        Try
            If Not xArg Is Nothing AndAlso Not cForm Is Nothing Then
                Return cForm.webChat.Document.InvokeScript("finduserrowingroup", {xArg.Key, StringHelper.EscapeSingleQuotesOnly(name)})
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return -1
    End Function

#End Region

    ''' <summary>
    ''' Places a ctlW by ctlH tool control near the form's bottom-right with a 10-pixel margin.
    ''' Inside a parent form, X also subtracts the main form's right panel width when that panel is
    ''' shown, and Y is shifted by the parent's top and send-area paddings. Standalone, with Right
    ''' 800 and ctlW 200, X is 590. Exceptions are swallowed and the point computed so far is
    ''' returned.
    ''' </summary>
    Public Function GetChatToolLocation(cForm As ChatMaster, xArg As ExtendsChatArgs, ctlW As Short, ctlH As Short) As Point Implements IChatTabs.GetChatToolLocation
        Dim p As New Point
        Try
            p.X = cForm.Right - ctlW - 10
            p.Y = cForm.Bottom - ctlH - 10
            If cForm.ParentForm IsNot Nothing Then
                If My.Forms.frmMain.stcCenter.Panel2Collapsed Then
                    p.X = cForm.ParentForm.Right - ctlW - 10
                Else
                    p.X = cForm.ParentForm.Right - ctlW - 10 - My.Forms.frmMain.stcCenter.Panel2.Width
                End If
                p.Y = p.Y + cForm.ParentForm.Top - cForm.pnlChatTool.Height - 55 - cForm.pnlSendContainer.Padding.Top - cForm.pnlSendContainer.Padding.Bottom
            Else
                p.Y = p.Y - cForm.pnlSendContainer.Height - cForm.pnlSendContainer.Padding.Top - cForm.pnlSendContainer.Padding.Bottom - cForm.pnlChatTool.Height + 4
            End If


        Catch ex As Exception

        End Try
        Return p
    End Function

    Public Sub ShowHistoryMenu(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.ShowHistoryMenu
        IBROWSER_WINDOW_VIEW.ShowHistoryMenu(cForm, xArg)
    End Sub

    'Show AddMenu.
    Public Sub ShowAddUserMenu(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.ShowAddUserMenu
        Try
            ' The menu is anchored to the page element "cti_" plus the chat key; without that
            ' element nothing is shown.
            Dim UL As System.Windows.Forms.HtmlElement = cForm.webChat.Document.GetElementById("cti_" & xArg.Key)
            If UL Is Nothing Then Exit Sub
            ' An element at 100,20 gives a menu point of 106 and 20 plus the view's extra height.
            Dim p As New Point(UL.OffsetRectangle.X + 6, UL.OffsetRectangle.Y + IBROWSER_WINDOW_VIEW.GroupChatAddUserMenuExtraHeight)
            ' Group chats get a popup menu filled with all users; other chats open the chat-room
            ' editor instead.
            If xArg.IsGroupChat Then
                ExtendsGroupChat.ShowAllUsersInMenu(cForm, xArg)
                cForm.mnuGroupChat.Show(cForm.webChat, p)
            Else
                ExtendsGroupChat.EditChatroom(xArg)
            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    'Adduser for chatroom
    Public Sub AddChatRoomUsers(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.AddChatRoomUsers
        Try


            Dim V As String, H As String
            Dim userCount As Int16
            ' ShowManage is set while the HTML is built, so showadduser has to run after this
            ' call. If ChatRoomID is 0, V and H stay Nothing.
            GetGroupUsersHtml(cForm, xArg, V, H, userCount, True)
            cForm.webChat.Document.InvokeScript("clearaddgroupuser", {xArg.Key, V, H})

            cForm.webChat.Document.InvokeScript("showadduser", {xArg.Key, Func.CBit(xArg.ShowManage)})
            cForm.ClearShortCutCommandUsers(xArg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the vertical and horizontal member list HTML from the database rows of the chat room.
    ''' Each row holds a status icon and a span with the HTML-encoded name, a dn attribute and
    ''' owner='1' for roles O or A. The vertical list is only filled when wantVUsers is True.
    ''' usersCount counts every row, including skipped ones. With ChatRoomID 0 nothing is written
    ''' back.
    ''' </summary>
    Private Sub GetGroupUsersHtml(cMaster As ChatMaster, xArg As ExtendsChatArgs, ByRef vUsers As String,
                                  ByRef hUsers As String, ByRef usersCount As Short, Optional wantVUsers As Boolean = True)

        Try
            If xArg.ChatRoomID = 0 Then
                Exit Sub
            End If
            Dim sb As New Text.StringBuilder
            Dim hsb As New Text.StringBuilder
            Dim TblUserObj As ChatRoomUser
            Dim dUser As User
            Dim userName As String
            Dim getVCard As New Generic.List(Of Int64)
            ' The server version check decides how unknown members are resolved. Newer servers get
            ' an immediate request with "False" plus one batched filter vCard request. Older
            ' servers get a deferred task per user, named REQUESTUSERDETAILS_ plus the ID, with
            ' "True".
            Dim is_Above_19_48Server As Boolean = Modcommon.Is_Above_1_9_48_Server()
            Dim reqVcardByXML As Boolean = Not is_Above_19_48Server
            Dim reqVcardByXML_val As String = reqVcardByXML.ToString()
            ' Item1 of each tuple is the icon for the vertical list and Item2 the icon for the
            ' horizontal list. Mobile icons depend on DISPLAY_MOBILE_STATUS_ONLINE, and any status
            ' missing from the map falls back to the idle icons.
            Dim onlineUserStatus As New Dictionary(Of UserStatus, Tuple(Of String, String))
            onlineUserStatus(UserStatus.Online) = Tuple.Create(HtmlHelper.EmbedImageToHtmlImage(My.Resources.online, "s_online.png", "", "", "", True), HtmlHelper.EmbedImageToHtmlImage(My.Resources.user_online_new, "user_online_new.png", "", "", "", True))
            onlineUserStatus(UserStatus.Offline) = Tuple.Create(HtmlHelper.EmbedImageToHtmlImage(My.Resources.offline, "s_offline.png", "", "", "", True), HtmlHelper.EmbedImageToHtmlImage(My.Resources.useroffline1, "useroffline1.png", "", "", "", True))

            If Not Modcommon.DISPLAY_MOBILE_STATUS_ONLINE Then
                onlineUserStatus(UserStatus.MobileOnline) = Tuple.Create(HtmlHelper.EmbedImageToHtmlImage(My.Resources.mobile_offline_7, "mobile_offline_10.png", "", "mobile", "", True), HtmlHelper.EmbedImageToHtmlImage(My.Resources.mobile_offline_5, "mobile_offline_5.png", "", "", "", True))
            Else
                onlineUserStatus(UserStatus.MobileOnline) = Tuple.Create(HtmlHelper.EmbedImageToHtmlImage(My.Resources.mobile_online_7, "mobile_online_7.png", "", "mobile", "", True), HtmlHelper.EmbedImageToHtmlImage(My.Resources.mobile_online_5, "mobile_online_5.png", "", "", "", True))
            End If
            Dim idleUserStatus As Tuple(Of String, String) = Tuple.Create(HtmlHelper.EmbedImageToHtmlImage(My.Resources.idlechat, "s_idle.png", "", "", "", True), HtmlHelper.EmbedImageToHtmlImage(My.Resources.useridle4, "useridle4.png", "", "", "", True))
            Dim users As List(Of OMDB.DTO.ChatRoomUser) = Modcommon.OMDB.GetChatRoomUsers(CInt(xArg.ChatRoomID))
            usersCount = CShort(users.Count)
            For Each TblUserObj In users
                dUser = UserCollection.GetUser(CInt(TblUserObj.ServerUserID))
                Dim isAdmin As Boolean = False
                Select Case TblUserObj.Role
                    Case "O", "A"
                        isAdmin = True
                End Select
                ' Rows with neither a local user nor a display name are left out of the HTML but
                ' are still counted in usersCount.
                If dUser Is Nothing AndAlso String.IsNullOrEmpty(TblUserObj.UserDisplayName) Then
                    If is_Above_19_48Server Then
                        getVCard.Add(TblUserObj.ServerUserID)
                        ExtendsGroupChat.IntervalRequestUserDetails({xArg.Key, TblUserObj.ServerUserID.ToString(), reqVcardByXML_val})
                    Else
                        ToDoIntervalTask.Add(String.Format("REQUESTUSERDETAILS_{0}", TblUserObj.ServerUserID), New IntervalTaskArgDelegate(AddressOf ExtendsGroupChat.IntervalRequestUserDetails), 1, {xArg.Key, TblUserObj.ServerUserID.ToString(), reqVcardByXML_val})
                    End If
                    Continue For
                End If

                If Not String.IsNullOrEmpty(TblUserObj.UserDisplayName) Then
                    userName = TblUserObj.UserDisplayName
                Else
                    userName = dUser.Name

                End If
                ' Rows are processed in order, so the last write wins. The own row sets ShowManage
                ' to False for role "M" and True otherwise, and any row with a display name forces
                ' False. For rows [other with display name, own row with role A and no display
                ' name], the value ends as True.
                If userName.Equals(ExClient.Client().Displayname) Then
                    If TblUserObj.Role = "M" Then
                        xArg.ShowManage = False
                    Else
                        xArg.ShowManage = True
                    End If
                End If

                If Not String.IsNullOrEmpty(TblUserObj.UserDisplayName) Then
                    xArg.ShowManage = False
                End If


                Dim st_image As Tuple(Of String, String)
                ' Reaching here with no local user means the row has a display name; such members
                ' are shown with the online icon.
                If dUser Is Nothing Then
                    st_image = onlineUserStatus(UserStatus.Online)
                ElseIf Not onlineUserStatus.TryGetValue(dUser.UserStatus, st_image) Then
                    st_image = idleUserStatus
                End If
                Dim ownerLabel As String = If(isAdmin, " owner='1'", String.Empty)

                ' dn applies single-quote escaping and then HTML encoding, while the visible text
                ' is only HTML-encoded.
                Dim ddName = System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(userName))
                Dim htmlUserName As String = System.Net.WebUtility.HtmlEncode(userName)
                If wantVUsers Then
                    sb.Append("<li class='list'>")
                    sb.Append(st_image.Item1)
                    sb.AppendFormat("<span class='dname' {1} dn=""{2}"">{0}</span>", htmlUserName, ownerLabel, ddName)
                    sb.Append("</li>")
                End If
                hsb.Append("<li>")
                hsb.Append(st_image.Item2)
                hsb.AppendFormat("<span class='dname' {1} dn=""{2}"">{0}</span>", htmlUserName, ownerLabel, ddName)
                hsb.Append("</li>")
                BrowserHelper.AddUserColor(xArg, dUser, userName)
            Next
            ' Unknown IDs are requested once as a comma list, so IDs 12 and 45 become "12,45". The
            ' task name uses the ServerUserID of the last row iterated.
            If getVCard.Count > 0 Then
                ToDoIntervalTask.Add(String.Format("RequestFilterVCard_{0}", TblUserObj.ServerUserID), New IntervalTaskArgDelegate(AddressOf IntervalRequestFilterVCard), 1, {String.Join(",", getVCard)})
            End If

            vUsers = sb.ToString
            hUsers = hsb.ToString

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub IntervalRequestFilterVCard(ByVal args As String())
        Try
            ' args(0) is the comma-separated ID list and is passed with the current user's key.
            Actions.RequestFilterVCard(ExClient.Client().UserKey, False, False, False, False, False, True, False, False, False, False, "", args(0), False, False, "")
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
