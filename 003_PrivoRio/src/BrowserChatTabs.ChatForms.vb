Imports System.Text.RegularExpressions
Imports OM.Packet.protocol
Imports System.Linq
Imports System.Collections.Generic
Imports OM.Packet.protocol.client
Imports PrivoRio.MessageLog
Imports PrivoRio.UserListView
Imports OM.DragDrop
Imports OM.Packet

Partial Public Class BrowserChatTabs
    Implements IChatTabs

    REM Open a group conversation
    REM add a tab in the chat window
    REM reload the messages based on active tab
    REM trigger the functions to update the messages
    Private Function ExecuteOpenGroupChat(ByVal roomK As Jid,
                                          ByVal toUserKey As Jid,
                                          Optional ByVal isActiveTab As Boolean = True,
                                          Optional ByVal isRecentTab As Boolean = False,
                                          Optional ByVal needAddPresence As Boolean = True,
                                          Optional ByVal isBlink As Boolean = False,
                                          Optional ByVal isOpen As Boolean = False,
                                          Optional ByVal isNChat As Boolean = False,
                                          Optional ByVal tabName As String = "",
                                          Optional ByVal isPluginGroupChat As Boolean = False,
                                         Optional ByVal chatHeader As String = "",
                                         Optional pluginName As String = "",
                                         Optional ByVal taskstatus As String = "",
                                         Optional inviteUsers As String = "",
                                         Optional isInvitePluginUsers As Boolean = False,
                                         Optional ByVal SearchMessageDate As String = "",
                                         Optional ByVal SearchMessageId As String = "",
                                         Optional ByVal SearchMessage As String = "",
                                         Optional ByVal amOwner As Boolean = False,
                                         Optional ByVal isRSSingleChat As Boolean = False,
                                         Optional ByVal remoteServerID As Long = 0)
        Try
            ' Collections and the database are keyed by the bare room address without a resource,
            ' while the full roomK is still what the new frmChat receives.
            Dim roomKey = roomK.Bare

            ' A caller may leave the plugin flag False; it is then taken from the room key, so a
            ' plugin room is never treated as a plain group chat.
            If Not isPluginGroupChat Then
                isPluginGroupChat = PluginServices.IsPluginGroupChat(roomKey)
            End If

            Dim isOpenGroupChat = False
            Dim chatSubject As String = Nothing
            Dim chatWindow As BrowserChat = BrowserChatCollection.GetChat(roomKey)
            REM get group chat name from database
            Dim groupDTO As OM.OMDB.DTO.GroupChat
            If isPluginGroupChat Then
                If String.IsNullOrEmpty(pluginName) Then
                    pluginName = PluginServices.GetPluginNameFromKey(roomKey)
                End If

                Dim PLUGIN_TAB_INFO As OM.Plugin.PluginTabInfo
                ' The last argument is True only when isInvitePluginUsers is set and no
                ' inviteUsers list was supplied. Tab name, header and user list from the plugin
                ' fill only blanks the caller left, but RemoteServerID and ChatSubject always take
                ' the plugin's values.
                PLUGIN_TAB_INFO = PluginServices.GetPluginTabInfo(pluginName, roomKey,
                  IIf(isInvitePluginUsers AndAlso
                    String.IsNullOrEmpty(inviteUsers), True, False))
                If PLUGIN_TAB_INFO IsNot Nothing Then
                    If String.IsNullOrEmpty(tabName) Then
                        tabName = PLUGIN_TAB_INFO.ChatTabName
                    End If
                    If String.IsNullOrEmpty(chatHeader) Then
                        chatHeader = PLUGIN_TAB_INFO.ChatHeader
                    End If
                    If String.IsNullOrEmpty(inviteUsers) Then
                        inviteUsers = PLUGIN_TAB_INFO.Users
                    End If
                    remoteServerID = PLUGIN_TAB_INFO.RemoteServerID

                    chatSubject = PLUGIN_TAB_INFO.ChatSubject
                End If
            End If

            ' A BrowserChat is built only on the first open of this room; later calls reuse the
            ' stored one, and isOpenGroupChat stays False for them.
            If chatWindow Is Nothing Then
                chatWindow = New BrowserChat
                chatWindow.Key = roomKey

                chatWindow.ExtendsArgs.Key = roomKey
                chatWindow.ExtendsArgs.Name =
                    IIf(Not String.IsNullOrEmpty(tabName), tabName, "Group Chat")
                ' The send key is the room address with the local display name as resource, for
                ' example room@host/Alice.
                chatWindow.ExtendsArgs.SendKey =
                   New Jid(String.Format("{0}/{1}", roomKey, ExClient.Client().Displayname))
                chatWindow.ExtendsArgs.IsGroupChat = True
                chatWindow.ExtendsArgs.IsPluginGroupChat = isPluginGroupChat
                chatWindow.ExtendsArgs.GroupChatSubject = chatSubject
                chatWindow.ExtendsArgs.PluginName = pluginName
                chatWindow.ExtendsArgs.IsRecentTab = isRecentTab
                chatWindow.ExtendsArgs.NeedAddPresence = needAddPresence
                chatWindow.ExtendsArgs.MessageType = MessageType.Groupchat
                chatWindow.ExtendsArgs.NewChat = isNChat
                chatWindow.ExtendsArgs.Open = isOpen
                ' Only a True value is copied here, so a False argument leaves the default in
                ' place.
                If isRSSingleChat Then chatWindow.ExtendsArgs.IsRSSingleChat = isRSSingleChat

                ' The stored group record is applied after the arguments, so its IsRSSingleChat
                ' and RemoteServerID override the values above. For such chats the stored title
                ' replaces the tab name.
                groupDTO = Modcommon.OMLOGDB.GetGroupChat(roomKey, False)
                If groupDTO IsNot Nothing Then
                    chatWindow.ExtendsArgs.IsExitGroupChat = groupDTO.IsExit
                    chatWindow.ExtendsArgs.IsRSSingleChat = groupDTO.IsRSSingleChat
                    chatWindow.ExtendsArgs.RemoteServerID = groupDTO.RemoteServerID
                    If groupDTO.IsRSSingleChat Then
                        chatWindow.ExtendsArgs.Name = groupDTO.Title
                    End If
                End If
                chatWindow.ExtendsArgs.AmOwnerGroupChat = amOwner

                BrowserChatCollection.Add(roomKey, chatWindow)
                isOpenGroupChat = True
            End If
            ' Search fields are written on every call, including for an existing window, so the
            ' search jump near the end sees the values of this call.
            chatWindow.ExtendsArgs.SearchMessage = SearchMessage
            chatWindow.ExtendsArgs.SearchMessageDate = SearchMessageDate
            chatWindow.ExtendsArgs.SearchMessageId = SearchMessageId

            Dim chatForm As ChatMaster
            Dim skipInit As Boolean = False
            ' The existence check and the creation of the web form happen under one lock, so only
            ' one frmChat is made per room even when opens overlap.
            SyncLock _lock
                If Not IBROWSER_WINDOW_VIEW.IsWebGroupChatFormExsits(roomKey) Then
                    ' The toUserKey argument decides how the new form is shown: with a user it is
                    ' forced open and shown as a detail form, otherwise it honours isOpen and the
                    ' blink flag.
                    chatForm = New frmChat(roomK, toUserKey, True, False, needAddPresence,
                                                         isBlink, chatWindow.ExtendsArgs.IsPluginGroupChat,
                                                         chatWindow.ExtendsArgs.Name)

                    If toUserKey IsNot Nothing Then
                        chatForm.ExtendsArgs.Open = True
                        chatWindow.ExtendsArgs.Open = True
                        My.Forms.frmMain.ShowDetailForm(chatForm, True, False)
                    Else
                        chatForm.ExtendsArgs.Open = isOpen
                        chatWindow.ExtendsArgs.Open = isOpen
                        My.Forms.frmMain.ShowDetailScreen(chatForm, "", "", False, isBlink)
                    End If
                    My.Forms.frmUsers.ChangeUserSelection(roomKey, False)
                    chatForm.AddControlsHandler(chatWindow.ExtendsArgs)
                    ' skipInit marks that the form was built in this call; AddTab is then skipped
                    ' and the later message load runs only under a key check.
                    skipInit = True
                Else
                    ' For a form that already exists, the active tab is scrolled to the bottom
                    ' before this room is bound to it.
                    chatForm = GetChatForm(roomKey)
                    BrowserHelper.SetActiveTabScrollBottom(chatForm, chatForm.GetExtendsArg())
                End If
                chatWindow.ChatForm = chatForm
                If chatWindow.ExtendsArgs.IsRSSingleChat Then chatForm.SetTitle(chatWindow.ExtendsArgs)
                ' The scroll position is read before any tab is added and is restored just before
                ' the initial messages load, so opening a new tab does not move it.
                Dim activeTabScrollTop As Long = GetActiveTabScrollTop(chatForm)
                If isOpenGroupChat AndAlso Not skipInit Then
                    chatWindow.AddTab(isActiveTab)
                End If
                chatWindow.LoadSettings()

                If isPluginGroupChat Then
                    ' Header fallback order: caller or plugin header, then the title built from
                    ' the database, then a title built from the local display name. The result is
                    ' pushed to the page through the setchatheader script.
                    If String.IsNullOrEmpty(chatHeader) Then
                        chatHeader = BrowserHelper.CreateGroupChatTitleFromDB(roomKey, Nothing)
                        If String.IsNullOrEmpty(chatHeader) Then
                            chatHeader = BrowserHelper.CreateTitle({ExClient.Client().Displayname}, 4)
                        End If
                    End If
                    chatForm.webChat.Document.InvokeScript("setchatheader", New String() {roomKey, chatHeader})
                End If

                ' Inviting users also brings the local user back in: an exited room has its exit
                ' flag cleared in the database and in the args.
                If Not String.IsNullOrEmpty(inviteUsers) Then
                    ExtendsGroupChat.InviteUsers(chatForm, chatWindow.ExtendsArgs, inviteUsers, remoteServerID)
                    If chatWindow.ExtendsArgs.IsExitGroupChat Then
                        Modcommon.OMLOGDB.UpdateGroupChatExit(roomKey, False)
                        chatWindow.ExtendsArgs.IsExitGroupChat = False
                    End If
                End If

                ' First open of the room runs group init and invites toUserKey, unless it has the
                ' same user id as the local client. An error during that invite is logged and does
                ' not stop loading.
                If isOpenGroupChat Then
                    ExtendsGroupChat.GroupChatInit(chatForm, chatWindow.ExtendsArgs)
                    Try
                        If toUserKey IsNot Nothing Then
                            If ExClient.Client().UserId <> Modcommon.UserID(toUserKey) Then
                                ExtendsGroupChat.InviteUser(chatForm, chatWindow.ExtendsArgs, toUserKey, False)
                            End If
                        End If
                    Catch ex As Exception
                        OM.Common.Func.LogData(ex)
                    End Try
                    ' When this form was created elsewhere, messages are loaded after restoring
                    ' the scroll position. When it was just created, they load only if the form's
                    ' current args belong to another key.
                    If Not skipInit Then
                        SetActiveTabScrollTop(chatForm, activeTabScrollTop)
                        chatWindow.LoadInitMessages(isActiveTab, False)
                    Else
                        Dim extArgs As ExtendsChatArgs = chatForm.GetExtendsArg()
                        If extArgs IsNot Nothing AndAlso extArgs.Key <> roomKey Then
                            chatWindow.LoadInitMessages(isActiveTab, False)
                        End If
                    End If

                    ' Both loaded flags are set before ProcessMessageFromQueue, so the queued
                    ' messages are processed against a room marked as loaded.
                    chatWindow.ExtendsArgs.IsLoaded = True
                    chatForm.ExtendsArgs.IsLoaded = True
                    chatForm.ProcessMessageFromQueue(chatWindow.ExtendsArgs)
                Else
                    ' Reopening an existing room only brings it forward. An active tab gets focus
                    ' on its send box, while a background tab gets its title added to the taskbar.
                    If Modcommon.DEFAULTVIEW Then
                        My.Forms.frmMain.ExpandChatPanel()
                    End If
                    If isActiveTab Then
                        Modcommon.SetActiveChatWindow(roomKey, False)
                        chatForm.SetSendFocus(True)
                    Else
                        BrowserHelper.AddTitleInTaskBar(roomKey)
                    End If
                    ' A search jump in a plugin group chat reloads logs around the search date;
                    ' other chats scroll to the element already on the page. A SearchMessageDate
                    ' that CDate cannot parse raises, is logged, and the function returns Nothing.
                    If Not String.IsNullOrEmpty(SearchMessageId) Then
                        If chatWindow.ExtendsArgs.IsPluginGroupChat Then
                            chatForm.LoadSmoothChatLogs(chatWindow.ExtendsArgs, CDate(SearchMessageDate), SearchMessageId, True, False, False)
                        Else
                            chatForm.ScrollToSearchElement(chatWindow.ExtendsArgs)
                        End If
                    End If
                End If
            End SyncLock
            ' Callers get the bound form, or Nothing when any step above throws.
            Return chatForm
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    Private Function GetActiveTabScrollTop(ByVal cMaster As ChatMaster) As Long
        Try
            ' Reads the scroll position of the tab whose key is the bare send key. If the helper
            ' throws, the error is logged and the function returns 0, the default for Long.
            GetActiveTabScrollTop = BrowserHelper.GetActiveTabScrollTop(cMaster, cMaster._sendKey.Bare)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    Private Sub CloseAllTabsExceptMe(ByVal cWindow As ChatMaster, ByVal key As String)
        Try

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Function SetActiveTabScrollTop(ByVal cMaster As ChatMaster, ByVal top As Long)
        Try
            ' Writes the scroll position back to the same tab key that GetActiveTabScrollTop read,
            ' and logs any failure.
            BrowserHelper.SetTabScrollTop(cMaster, cMaster._sendKey.Bare, top)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    Public Sub DisplayNewChatLog(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.DisplayNewChatLog
        Try

            ' The setting is compared in lower case, so any capitalisation matches. A value
            ' outside the four cases loads nothing, but the scroll position and context menu are
            ' still updated.
            Select Case Modcommon.CHAT_HISTORY.ToLower
                Case "Today".ToLower
                    ' TodayLogClick is True only for the duration of the TodayLog call and is
                    ' reset right after it.
                    xArg.TodayLogClick = True
                    cMaster.TodayLog(xArg)
                    xArg.TodayLogClick = False
                Case "From Yesterday".ToLower
                    ' Only one-to-one chats ask for more messages when the range is empty; the
                    ' flag is set but not cleared here.
                    If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat Then
                        xArg.IsLoadMoreMessagesIfNotExists = True
                    End If
                    cMaster.YesterdayLog(xArg)
                Case "Last 3 Days".ToLower
                    If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat Then
                        xArg.IsLoadMoreMessagesIfNotExists = True
                    End If
                    cMaster.Last3DaysLog(xArg)
                Case "Last 7 Days".ToLower
                    cMaster.Last7DaysLog(xArg)
            End Select
            cMaster.SetScrollPosition(xArg)
            cMaster.SelectChatHistoryContextMenu(xArg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ClearWebChat() Implements IChatTabs.ClearWebChat
        ' Delegates to the browser window view.
        IBROWSER_WINDOW_VIEW.ClearWebChat()
    End Sub

    Public Function GetGalleryFirstMessageDiv(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) As HtmlElement Implements IChatTabs.GetGalleryFirstMessageDiv
        Try
            ' Scans the gallery body's DIV elements in document order and returns the first one
            ' with a non-empty un attribute. It returns Nothing when there is no body, no such
            ' DIV, or an error occurs.
            Dim BODY As HtmlElement = Modcommon.ICHAT_TABS.GetGalleryDocumentBody(cMaster, xArg)
            Dim eleList As HtmlElementCollection
            If BODY IsNot Nothing Then
                eleList = BODY.GetElementsByTagName("DIV")
            End If

            If eleList IsNot Nothing AndAlso eleList.Count > 0 Then
                For i As Integer = 0 To eleList.Count - 1 Step 1
                    If eleList(i).GetAttribute("un") IsNot Nothing AndAlso Not String.IsNullOrEmpty(eleList(i).GetAttribute(
                                                                                                        "un")) Then
                        Return eleList(i)
                    End If

                Next
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Function GetFirstMessageDiv(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) As HtmlElement Implements IChatTabs.GetFirstMessageDiv
        Try
            ' Same scan as the gallery version, but over the chat document body that
            ' GetDocumentBody returns.
            Dim BODY As HtmlElement = Modcommon.ICHAT_TABS.GetDocumentBody(cMaster, xArg)
            Dim eleList As HtmlElementCollection
            If BODY IsNot Nothing Then
                eleList = BODY.GetElementsByTagName("DIV")
            End If

            If eleList IsNot Nothing AndAlso eleList.Count > 0 Then
                For i As Integer = 0 To eleList.Count - 1 Step 1
                    If eleList(i).GetAttribute("un") IsNot Nothing AndAlso Not String.IsNullOrEmpty(eleList(i).GetAttribute(
                                                                                                        "un")) Then
                        Return eleList(i)
                    End If
                Next
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Sub DisplayDateHeader(ByVal cMaster As ChatMaster, ByVal cKey As String, ByVal sentDate As Date,
            Optional ByVal isEearlierMessage As Boolean = False, Optional ByVal isForward As Boolean = False) Implements IChatTabs.DisplayDateHeader
        Try
            Dim divElement As String
            ' Nothing is written when the browser is disposed or the chat block cb_<key> is
            ' missing from the page.
            If cMaster.IsWebBrowserDisposed(True) Then Return
            Dim cDiv As HtmlElement = cMaster.webChat.Document.GetElementById(String.Format("cb_{0}", cKey))
            If cDiv Is Nothing Then
                Return
            End If
            Dim chatDivHtml As String = cDiv.InnerHtml
            ' Example: a message dated yesterday passes the first test. If neither a header for
            ' that date nor a Yesterday header is on the page, a header box is built and appended,
            ' or inserted for an earlier message.
            Dim isToday As Boolean = sentDate.Date = Now.Date

            ' A header is considered for past dates, for earlier messages, or when the page
            ' already holds a header per IsExistsDateHeader with Not isToday. Any other case only
            ' runs CheckForTodayBox.
            If sentDate.Date < Now.Date OrElse isEearlierMessage OrElse
                    cMaster.IsExistsDateHeader(chatDivHtml, Not isToday) Then

                REM check if the date header was already exsits to avoid duplicate date header
                If Not cMaster.IsExistsDateHeader(chatDivHtml, sentDate) Then
                    If sentDate.Date.Equals(Now.Date) Then
                        If Not cMaster.IsExistsDateHeaderTodayYesterday(chatDivHtml, "Today") Then
                            divElement =
                                Modcommon.ICHAT_DESIGN.GetDateHeaderBox(sentDate)
                        Else
                            ' When today's header already exists, no box is built; ShowSameHeader
                            ' gets the args for this key instead.
                            Dim xArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(cKey)
                            cMaster.ShowSameHeader(xArg, sentDate, isForward)
                        End If
                    ElseIf sentDate.Date.Equals(Date.Today.AddDays(-1).Date) Then
                        If Not cMaster.IsExistsDateHeaderTodayYesterday(chatDivHtml, "Yesterday") Then
                            divElement = Modcommon.ICHAT_DESIGN.GetDateHeaderBox(sentDate)
                        End If
                    Else
                        divElement = Modcommon.ICHAT_DESIGN.GetDateHeaderBox(sentDate)
                    End If

                    ' divElement stays empty when a label already exists, so nothing is added in
                    ' that case.
                    If Not String.IsNullOrEmpty(divElement) Then
                        ' Earlier messages use InsertHtml, while new messages use AppendHtml.
                        If isEearlierMessage Then
                            cMaster.InsertHtml(cKey, divElement)
                        Else
                            cMaster.AppendHtml(cKey, divElement, "")
                        End If
                    End If
                End If
            Else
                cMaster.CheckForTodayBox(cKey, chatDivHtml)
            End If

        Catch ex As Exception
            OM.Common.Func.LogData("DisplayDateHeader", ex)
        End Try
    End Sub

    ''' <summary>
    ''' These lookups forward the key unchanged to IBROWSER_WINDOW_VIEW and add no handling of their
    ''' own.
    ''' </summary>
    Public Function IsChatFormExsits(ByVal cKey As String) As Boolean Implements IChatTabs.IsChatFormExsits
        Return IBROWSER_WINDOW_VIEW.IsChatFormExsits(cKey)
    End Function
    Public Function IsWebChatFormExsits(ByVal cKey As String) As Boolean Implements IChatTabs.IsWebChatFormExsits
        Return IBROWSER_WINDOW_VIEW.IsWebChatFormExsits(cKey)
    End Function
    Public Function IsGroupChatFormExsits(ByVal cKey As String) As Boolean Implements IChatTabs.IsGroupChatFormExsits

        Return IBROWSER_WINDOW_VIEW.IsGroupChatFormExsits(cKey)
    End Function
    Public Function IsWebGroupChatFormExsits(ByVal cKey As String) As Boolean Implements IChatTabs.IsWebGroupChatFormExsits
        Return IBROWSER_WINDOW_VIEW.IsWebGroupChatFormExsits(cKey)
    End Function

    Public Function GetChatForm(ByVal cKey As String) As ChatMaster Implements IChatTabs.GetChatForm
        Return IBROWSER_WINDOW_VIEW.GetChatForm(cKey)
    End Function
    Public Function GetGroupChatForm(ByVal cKey As String) As ChatMaster Implements IChatTabs.GetGroupChatForm
        Return IBROWSER_WINDOW_VIEW.GetGroupChatForm(cKey)
    End Function
    Private Function GetChatForm() As ChatMaster
        Try
            ' Returns the form under the first key in the collection's enumeration order, or
            ' Nothing when the collection is empty or an error occurs.
            If OM.File.Util.ChatForms.Count > 0 Then
                Return OM.File.Util.ChatForms(
                        DirectCast(OM.File.Util.ChatForms.Keys, IEnumerable).Cast(Of Object)().ElementAtOrDefault(0))
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Function GetExtendsArg(ByVal cMaster As ChatMaster, ByVal cKey As String) As ExtendsChatArgs Implements IChatTabs.GetExtendsArg

        Try
            ' Only the key is used in the lookup. When no BrowserChat exists for it, or an error
            ' is logged, the result is Nothing.
            Dim chatWindow As BrowserChat = BrowserChatCollection.GetChat(cKey)
            If chatWindow IsNot Nothing Then Return chatWindow.ExtendsArgs
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Function
    Public Function GetExtendsArg(ByVal cKey As String) As ExtendsChatArgs Implements IChatTabs.GetExtendsArg
        ' The form is resolved by key and passed on, but the result comes from
        ' BrowserChatCollection alone.
        Dim cMaster As ChatMaster = Modcommon.GetChatForm(cKey)
        Return GetExtendsArg(cMaster, cKey)
    End Function
    Public Sub RemoveFormFromCollection(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.RemoveFormFromCollection
        IBROWSER_WINDOW_VIEW.RemoveFormFromCollection(cMaster, xArg)
    End Sub
    Public Sub ChatRoomUserStatusChange(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal u As OM.User.UserInfo) Implements IChatTabs.ChatRoomUserStatusChange
        Try
            ' The user's status in the view is updated for every chat type; group chats stop after
            ' this step.
            BrowserHelper.ChangeUserStatus(cMaster, u, OM.User.UserStatus.None, Nothing)

            If xArg.IsGroupChat Then Return

            If u.UserStatus = OM.User.UserStatus.Online Then
                ' Only an online user, and only when voice or video is enabled or a desktop share
                ' exists, triggers the page check. The local display name has its single quotes
                ' escaped, and the command timer for that user starts when the script returns
                ' True.
                If Modcommon.VOICECALL OrElse Modcommon.VIDEOCALL OrElse xArg.RD IsNot Nothing Then
                    If CBool(cMaster.webChat.Document.InvokeScript("checkfirstgroupchatuser",
                                                   New String() {xArg.Key,
                                                                 StringHelper.EscapeSingleQuotesOnly(
                                                                 ExClient.Client().Displayname)})) Then cMaster.StartreqCmdTimer(u)
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub InviteVideoforGC(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal toUserKey As Jid) Implements IChatTabs.InviteVideoforGC
        Try
            Dim x As New protocol.client.Message
            ' A voice invitation takes precedence, and video is sent only when the voice tag is
            ' not "G". A desktop-share invitation is sent in addition whenever RD exists, in its
            ' own message object.
            If xArg.VoiceChatTag.Equals("G") Then
                x.Type = client.MessageType.Groupchat
                x.To = toUserKey
                ' Each invitation carries the room key in gkey and the channel of its own session
                ' in K; chatroom=1 is added for chat rooms.
                x.SetAttribute("cmd", 56)
                x.SetAttribute("R", "1")
                x.SetAttribute("gkey", xArg.Key)
                x.SetAttribute("K", xArg.RDVC.Jchannel)
                If xArg.IsChatRoom Then
                    x.SetAttribute("chatroom", "1")
                End If
                ExClient.Client.Send(x)
            ElseIf xArg.VideoChatTag.Equals("G") Then
                x.Type = client.MessageType.Groupchat
                x.To = toUserKey
                x.SetAttribute("cmd", 55)
                x.SetAttribute("R", "1")
                x.SetAttribute("gkey", xArg.Key)
                x.SetAttribute("K", xArg.RDV.Jchannel)
                If xArg.IsChatRoom Then
                    x.SetAttribute("chatroom", "1")
                End If
                ExClient.Client.Send(x)
            End If
            If xArg.RD IsNot Nothing Then
                ' A new Message object is used so that attributes set for the voice or video
                ' invitation do not carry into this one.
                x = New protocol.client.Message
                x.Type = client.MessageType.Groupchat
                x.To = toUserKey
                x.SetAttribute("cmd", 54)
                x.SetAttribute("D", "1")
                x.SetAttribute("gkey", xArg.Key)
                x.SetAttribute("K", xArg.RD.Jchannel)
                If xArg.IsChatRoom Then
                    x.SetAttribute("chatroom", "1")
                End If
                ExClient.Client.Send(x)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub ProcessPresence(cForm As ChatMaster, xArg As ExtendsChatArgs, pres As protocol.client.Presence) Implements IChatTabs.ProcessPresence
        Try
            Dim j As Jid = pres.From
            ' The bare address is the room and the resource is the occupant's handle: a display
            ' name in group chats, a user id in chat rooms.
            Dim handle As String = j.Bare
            Dim ActualHandle As String = j.Resource

            ' A missing resource becomes an empty string so the Equals calls below cannot fail on
            ' Nothing.
            If (ActualHandle Is Nothing) Then
                ActualHandle = String.Empty
            End If

            ' Leaving a plugin room is recorded in the database even when no form is open, because
            ' this check runs before the null check on the form and args.
            If pres.Type = PresenceType.unavailable AndAlso PluginServices.IsPluginGroupChat(handle) Then
                If ActualHandle.Equals(ExClient.Client().Displayname) OrElse
                    ActualHandle.Equals(ExClient.Client().UserKey) Then
                    Modcommon.OMLOGDB.UpdateGroupChatExit(handle, True)
                End If
            End If

            If xArg Is Nothing OrElse cForm Is Nothing Then Return

            ' A presence marked rssinglechat turns the chat into a single chat named after the
            ' other party. The local user's own handle is skipped, and the database is updated
            ' even when the name stays empty.
            If pres.HasAttribute("rssinglechat") Then
                xArg.IsRSSingleChat = True
                Dim name As String = String.Empty
                Dim rsid As Long = 0
                If Not String.IsNullOrEmpty(ActualHandle) AndAlso
                    ActualHandle <> ExClient.Client().Displayname Then
                    name = ActualHandle
                    xArg.Name = name
                    cForm.SetTitle(xArg)

                    If (Modcommon.DEFAULTVIEW AndAlso TitlebarChatCount.CheckUserExists(xArg.Key)) Then
                        My.Forms.frmMain.ChangeTitleInTaskBar(False)
                    End If
                End If
                If pres.HasAttribute("rsid") Then
                    ' An rsid that fails to parse leaves rsid at 0.
                    Long.TryParse(pres.GetAttribute("rsid"), rsid)
                End If
                Modcommon.OMLOGDB.UpdateGroupChatRSSingleChat(xArg.Key, True, name, rsid)
            End If

            Dim u As User
            If xArg.IsChatRoom Then
                ' In chat rooms the resource must parse to a user id. Ids of 0 are skipped, since
                ' offline users carry none.
                If Modcommon.UserID(ActualHandle) = 0 Then Return ' offline users will not having id so skip it here
                u = UserCollection.GetUser(CInt(ActualHandle))
            Else
                u = UserCollection.GetUserByName(ActualHandle)
            End If
            ' A resolved user's Name replaces the raw handle, so list lookup, removal and messages
            ' all use the display name.
            If u IsNot Nothing Then
                ActualHandle = u.Name
            End If

            ' An index of -1 means the occupant is not yet in the page's user list.
            Dim uIdx As Integer = FindGroupUserIndex(cForm, xArg, ActualHandle)

            If uIdx > -1 Then
                ' An unavailable occupant is removed from the page list before the title is
                ' rebuilt, so the title reflects the remaining users.
                If pres.Type = PresenceType.unavailable Then
                    cForm.webChat.Document.InvokeScript("removegroupuser", {xArg.Key, StringHelper.EscapeSingleQuotesOnly(ActualHandle)})
                    ChangeGroupChatTitle(cForm, xArg)

                    Dim isLeave As Boolean = pres.HasAttribute("leave")
                    ' The local user's own unavailable presence sets RemovedByOthers and always
                    ' closes the chat. Outside chat rooms and without a leave attribute, it also
                    ' records the exit and shows who removed them, taken from x/item/actor.
                    If ActualHandle.Equals(ExClient.Client().Displayname) Then
                        xArg.RemovedByOthers = True
                        If Not isLeave AndAlso Not xArg.IsChatRoom Then
                            Try
                                If pres.SelectSingleElement("x") IsNot Nothing Then
                                    Dim removedBy = String.Empty
                                    If pres.SelectSingleElement("x").SelectSingleElement("item") IsNot Nothing AndAlso
                                        pres.SelectSingleElement("x").SelectSingleElement("item").SelectSingleElement(
                                            "actor") IsNot Nothing Then
                                        removedBy = UserCollection.GetUser(CInt(Modcommon.UserID(DirectCast(pres.SelectSingleElement("x").SelectSingleElement("item").SelectSingleElement("actor"), OM.Packet.protocol.iq.RoomActor).Jid))).Name
                                        If Not String.IsNullOrEmpty(removedBy) Then
                                            removedBy = String.Format(" [{0}]", removedBy)
                                        End If
                                    End If
                                    Modcommon.OMLOGDB.UpdateGroupChatExit(xArg.Key, True)
                                    MsgBox(Modcommon.ChangeLanguageForText("You are removed from group chatting by the user") & removedBy, , Modcommon.PRODUCT_NAME)
                                End If
                            Catch ex As Exception
                                OM.Common.Func.LogData("ProcessPresence1", ex)
                            End Try
                        End If

                        REM Automatically Close the chat when current user is kick from the group chat
                        cForm.CloseWebChat(xArg.Key, False, "", "", False)

                        Return
                    Else
                        ExtendsGroupChat.RemoveShortCutCommandUser(cForm, xArg, ActualHandle)
                    End If
                    ' The left-the-chat notice is shown only without a leave attribute and only
                    ' outside plugin group chats. An operator attribute makes the notice name the
                    ' local user instead.
                    If Not isLeave Then
                        If pres.HasAttribute("operator") Then ActualHandle = ExClient.Client().Displayname

                        If Not xArg.IsPluginGroupChat Then
                            cForm.ShowMessageToRightSide(xArg, ActualHandle.ToString() & " " &
                                                         Modcommon.ChangeLanguageForText("left the Chat"), False, #1/1/1900#, "")
                        End If
                    End If
                End If
            Else
                If ActualHandle Is Nothing Then
                    ActualHandle = String.Empty
                End If
                If pres.Type = PresenceType.available Then
                    Dim doWait As String = String.Format("GCAddUsers_{0}", xArg.Key)

                    Dim rsid As Long = 0
                    If pres.HasAttribute("rsid") Then
                        Long.TryParse(pres.GetAttribute("rsid"), rsid)
                    End If
                    SyncLock _lock
                        AddTempGroupChatUser(xArg.Key, ActualHandle, GetOwnerID(pres, ActualHandle), xArg.IsRSSingleChat, rsid)

                        If Not ToDoIntervalTask.CheckTaskExists(doWait) Then
                            ToDoIntervalTask.Add(doWait,
                                                 AddressOf ToDoProcessGroupChatUsers, 1, {xArg.Key})
                        End If
                    End SyncLock
                ElseIf pres.Type = PresenceType.unavailable Then
                    Dim doWait As String
                    If Not pres.HasAttribute("todotask2") Then
                        doWait = String.Format("GCRemoveUsers_{0}", xArg.Key)
                        pres.RemoveAttribute("todotask")
                        pres.SetAttribute("todotask2", "1")
                        ToDoTask.Add(ExClient.Client(), doWait, pres, False, False, 2S)
                    End If
                End If
                ' Presences for unlisted occupants end here, so the count update and send-button
                ' task below run only for listed ones.
                Return
            End If

            ' Listed occupants reach this point both on unavailable presences for other users and
            ' on repeated available presences; the only change for the latter is this count
            ' update.
            SetTotalUserCountInGroup(cForm, xArg)

            REM disable send button in web chat
            ToDoIntervalTask.Add(String.Format("GCDisableSend_{0}", xArg.Key),
                                 AddressOf ToDoGroupChatDisableSend, 1, {xArg.Key})

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
End Class
