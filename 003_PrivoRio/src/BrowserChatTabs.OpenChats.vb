Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.OMDB.DTO
Imports OM.User


Partial Public Class BrowserChatTabs
    Implements IChatTabs

    ''' <summary>
    ''' Builds either a group-style tab, for a chat room or group chat, or a one-to-one tab; a
    ''' plugin chat, or a non-group chat without ToUser, gets no tab. A Nothing xArg returns before
    ''' RemoveReactLogs runs, and any exception is logged rather than rethrown.
    ''' </summary>
    Public Sub AddWebChatTab(cMaster As ChatMaster, xArg As ExtendsChatArgs, isActive As Boolean) Implements IChatTabs.AddWebChatTab
        Dim addUserIDs As String
        Dim removeUserIDs As String
        Dim memberJSArray As Int16
        Try
            If xArg Is Nothing Then Return
            cMaster.RemoveReactLogs(xArg)
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                ' Both ID strings start empty so that AddWebGroupChatTab still gets valid
                ' arguments when the member HTML step below is skipped, as it is for group chats
                ' and for rooms while at max users.
                addUserIDs = String.Empty
                removeUserIDs = String.Empty
                Dim isMaxUsers As Boolean = frmMain.IsMaxUsers()
                ' Member HTML is built inline only for chat rooms while IsMaxUsers is false; group
                ' chats never reach GetGroupUsersHtml here.
                If xArg.IsChatRoom AndAlso Not isMaxUsers Then
                    GetGroupUsersHtml(cMaster, xArg, addUserIDs, removeUserIDs, memberJSArray, False)
                End If
                IBROWSER_WINDOW_VIEW.AddWebGroupChatTab(cMaster, xArg, GetChatTab(xArg), addUserIDs, removeUserIDs, memberJSArray, GetChatTopIcons(xArg), isActive)
                ' The page resizes the active group user list only after the new group tab exists
                ' in the document.
                cMaster.webChat.Document.InvokeScript("resizeactivegchatuserlist")
                ICHAT_TABS.ShowAckIcon(cMaster, xArg)
                If xArg.IsChatRoom Then
                    If isMaxUsers Then
                        ' The task name contains the room key, so each room gets its own deferred
                        ' job. Only the key is passed, so DelayAddGroupUsers looks the chat up
                        ' again at run time and quietly stops if it is gone by then.
                        ToDoIntervalTask.Add(String.Format("DelayAddGroupUsersHtml_{0}", xArg.Key), AddressOf DelayAddGroupUsers, 1, New String() {xArg.Key})
                    End If
                End If
            ElseIf Not xArg.IsPlugin AndAlso xArg.ToUser IsNot Nothing Then
                ' The status CSS class comes from ToUser through GetUserStatusHtmlClass, and the
                ' top icons from the same args used for the group path.
                IBROWSER_WINDOW_VIEW.AddWebUserChatTab(cMaster, xArg, isActive, GetChatTab(xArg.ToUser), GetChatTopIcons(xArg), GetUserStatusHtmlClass(xArg.ToUser, True, CType(-1, UserStatus)))
                ICHAT_TABS.ShowAckIcon(cMaster, xArg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deferred member-list load scheduled by AddWebChatTab; args(0) is the chat key. It returns
    ''' without error when the key no longer resolves to args or when the window is missing or
    ''' disposed.
    ''' </summary>
    Private Sub DelayAddGroupUsers(args As String())
        Try
            Dim extendsArg As ExtendsChatArgs = GetExtendsArg(args(0))
            If extendsArg Is Nothing Then Return
            Dim sForm = ICHAT_TABS.GetChatForm(extendsArg.Key)

            If sForm Is Nothing OrElse sForm.IsDisposed Then Return
            ' BeginInvoke queues the work on the thread that owns sForm, so the browser document
            ' is used there and this callback returns without waiting.
            sForm.BeginInvoke(DirectCast(Sub()
                                             Dim removeUserIDs As String
                                             Dim addUserIDs As String
                                             Dim memberJSArray As Int16
                                             ' The two ID strings are passed to GetGroupUsersHtml
                                             ' in the reverse order from AddWebChatTab and
                                             ' DelayAddChatRoomUsers; the InvokeScript call below
                                             ' then sends them by variable name.
                                             GetGroupUsersHtml(sForm, extendsArg, removeUserIDs, addUserIDs, memberJSArray, False)
                                             ' The Int16 member value goes into the String array
                                             ' in its string form, next to the key and the trimmed
                                             ' remove list.
                                             sForm.webChat.Document.InvokeScript("addgroupusers", New String() {extendsArg.Key, addUserIDs, removeUserIDs.Trim, memberJSArray})
                                         End Sub, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the room member HTML and hands it to the page's "clearaddgroupuser" function directly
    ''' on the calling thread, with no BeginInvoke step.
    ''' </summary>
    Private Sub DelayAddChatRoomUsers(cForm As ChatMaster, xArg As ExtendsChatArgs)
        Try
            Dim addUserIDs As String
            Dim removeUserIDs As String
            Dim memberJSArray As Int16
            GetGroupUsersHtml(cForm, xArg, addUserIDs, removeUserIDs, memberJSArray, False)
            cForm.webChat.Document.InvokeScript("clearaddgroupuser", New String() {xArg.Key, addUserIDs, removeUserIDs})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Web Browser Common Handlers and Events"

    ''' <summary>
    ''' Each Append helper first checks IsWebBrowserDisposed(True) and returns quietly when it is
    ''' true; key tells the page script which tab receives the HTML.
    ''' </summary>
    Public Sub AppendHtml(cMaster As ChatMaster, key As String, msg As String) Implements IChatTabs.AppendHtml
        Try
            If cMaster.IsWebBrowserDisposed(True) Then Return
            cMaster.webChat.Document.InvokeScript("appendhtml", {key, msg})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as AppendHtml, aimed at the gallery area of the tab through
    ''' "appendgalleryhtml".
    ''' </summary>
    Public Sub AppendGalleryHtml(cMaster As ChatMaster, key As String, msg As String) Implements IChatTabs.AppendGalleryHtml
        Try
            If cMaster.IsWebBrowserDisposed(True) Then Return
            cMaster.webChat.Document.InvokeScript("appendgalleryhtml", {key, msg})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gallery append that calls "appendgalleryhtmlend" instead, with the same disposal guard.
    ''' </summary>
    Public Sub AppendGalleryHtmlEnd(cMaster As ChatMaster, key As String, msg As String) Implements IChatTabs.AppendGalleryHtmlEnd
        Try
            If cMaster.IsWebBrowserDisposed(True) Then Return
            cMaster.webChat.Document.InvokeScript("appendgalleryhtmlend", {key, msg})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowHidePhoto(cMaster As ChatMaster) Implements IChatTabs.ShowHidePhoto
    End Sub

    ''' <summary>
    ''' Empties the tab identified by xArg.Key in the page; a disposed browser returns first.
    ''' </summary>
    Public Sub ClearBody(cMaster As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.ClearBody
        Try
            If cMaster.IsWebBrowserDisposed(True) Then Return
            cMaster.webChat.Document.InvokeScript("clearbody", {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gallery version of ClearBody, keyed by the same xArg.Key.
    ''' </summary>
    Public Sub GalleryClearBody(cMaster As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.GalleryClearBody
        Try
            If cMaster.IsWebBrowserDisposed(True) Then Return
            cMaster.webChat.Document.InvokeScript("galleryclearbody", {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Calls "addloadimageinwebtab" with no IsWebBrowserDisposed check first; any failure from
    ''' InvokeScript is caught and logged.
    ''' </summary>
    Public Sub InsertTopLoadingImage(cMaster As ChatMaster, key As String, img As String) Implements IChatTabs.InsertTopLoadingImage
        Try


            cMaster.webChat.Document.InvokeScript("addloadimageinwebtab", {key, img})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Insert helpers call their script directly, unlike the Append helpers; any exception is
    ''' logged and nothing is returned to the caller.
    ''' </summary>
    Public Sub InsertHtml(cMaster As ChatMaster, key As String, msg As String) Implements IChatTabs.InsertHtml
        Try
            cMaster.webChat.Document.InvokeScript("inserthtml", {key, msg})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gallery counterpart of InsertHtml through "insertgalleryhtml".
    ''' </summary>
    Public Sub InsertGalleryHtml(cMaster As ChatMaster, key As String, msg As String) Implements IChatTabs.InsertGalleryHtml
        Try
            cMaster.webChat.Document.InvokeScript("insertgalleryhtml", {key, msg})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Opens a one-to-one chat, optionally jumping to a searched message. isNewChat is true only
    ''' when this call creates the BrowserChat, and it decides whether tabs and first messages load.
    ''' On any exception the error is logged and the function returns Nothing.
    ''' </summary>
    Public Function OpenChatWindow(U As LUser, Optional isOpen As Boolean = True, Optional isBlink As Boolean = False, Optional SearchMessageDate As String = "", Optional SearchMessageId As String = "", Optional SearchMessage As String = "") As ChatMaster Implements IChatTabs.OpenChatWindow
        Try
            ' Chats are registered once per user key; a later call reuses the same BrowserChat and
            ' its ExtendsArgs.
            Dim ch As BrowserChat = BrowserChatCollection.GetChat(U.Key)
            Dim isNewChat As Boolean
            If ch Is Nothing Then
                ch = New BrowserChat
                ch.Key = U.Key
                ch.ExtendsArgs.ToUser = U
                ch.ExtendsArgs.Key = U.Key
                ch.ExtendsArgs.SendKey = U.JKey

                ch.ExtendsArgs.MessageType = MessageType.chat
                ch.ExtendsArgs.Open = isOpen
                BrowserChatCollection.Add(U.Key, ch)
                isNewChat = True
            End If

            ' Search fields are overwritten on every call, including with empty strings, so an
            ' earlier search does not carry into a plain open.
            ch.ExtendsArgs.SearchMessageDate = SearchMessageDate
            ch.ExtendsArgs.SearchMessageId = SearchMessageId
            ch.ExtendsArgs.SearchMessage = SearchMessage
            Dim sForm As ChatMaster
            Dim isOpenChatWindow As Boolean
            ' Checking for an existing window and creating one happen under _lock, so callers that
            ' share this lock cannot both pass the check and create two windows for one key.
            SyncLock _lock
                If Not IBROWSER_WINDOW_VIEW.IsWebChatFormExsits(U.Key) Then
                    sForm = New frmChat(U, Nothing, False, isOpen, False, False, isBlink)
                    frmMain.ShowDetailScreen(sForm, "", "", True, isBlink)
                    sForm.AddControlsHandler(ch.ExtendsArgs)
                    frmUsers.ChangeUserSelection(U.Key, False)
                    ' Marks that this call created the window, which changes how the first
                    ' messages are loaded below.
                    isOpenChatWindow = True
                Else
                    sForm = GetChatForm(U.Key)
                    ' The window's current tab is scrolled to its bottom before this chat's tab is
                    ' handled.
                    SetActiveTabScrollBottom(sForm, sForm.GetExtendsArg())
                End If
                ch.ChatForm = sForm

                If isNewChat Then
                    If Not isOpenChatWindow Then
                        ' The window already existed, so this chat needs its own tab and first
                        ' messages; both get Not isBlink, so a blinking open passes False.
                        ch.AddTab(Not isBlink)
                        ch.LoadInitMessages(Not isBlink, False)
                    Else
                        Dim xa As ExtendsChatArgs = sForm.GetExtendsArg()
                        ' A newly created window gets LoadInitMessages here only when the arg it
                        ' reports is for another key. For example, when xa.Key equals U.Key no
                        ' load is started from this method.
                        If xa IsNot Nothing AndAlso xa.Key <> U.Key Then
                            ch.LoadInitMessages(Not isBlink, False)
                        End If
                    End If
                    ' The chat is added to the recent grid only when the recent tab is selected
                    ' and the filtered user grid is visible.
                    If RECENT_TAB_SELECTED AndAlso frmUsers.dgvFilterUsers.Visible Then
                        frmUsers.AddOpenChatwindowToRecentGrid(U.Key, False, False, False, True)
                        frmUsers.ChangeUserSelection(U.Key, False)
                    End If

                    ' When the chat is not opened for display, its title goes to the taskbar and
                    ' ChangeChatWindowState runs with no message.
                    If Not isOpen Then
                        AddTitleInTaskBar(U.Key)
                        sForm.ChangeChatWindowState(ch.ExtendsArgs, Nothing)
                    End If

                    ' Both arg objects are marked loaded before ProcessMessageFromQueue, so queued
                    ' messages are handled only after the first messages and tab are in place.
                    ch.ExtendsArgs.IsLoaded = True
                    sForm.ExtendsArgs.IsLoaded = True
                    sForm.ProcessMessageFromQueue(ch.ExtendsArgs)
                    ' RequestUserLeave is sent only for users whose status is not Offline.
                    If U.UserStatus <> UserStatus.Offline Then RequestUserLeave(U.JKey, False)
                Else
                    ' Chat already registered: expand the chat panel in the default view, then
                    ' activate it unless the open is a blink.
                    If DEFAULTVIEW Then
                        frmMain.ExpandChatPanel()
                    End If
                    If Not isBlink Then SetActiveChatWindow(U.Key, False)

                    ' A search id clears the earlier tab content and reloads the logs around that
                    ' message; otherwise the tab keeps what it shows.
                    If Not String.IsNullOrEmpty(SearchMessageId) Then
                        sForm.ClearPrevData(ch.ExtendsArgs)
                        sForm.LoadSmoothChatLogs(ch.ExtendsArgs, SearchMessageDate, SearchMessageId, True, False, False)
                    End If
                    ' The send box gets focus unless the args are in search-message mode, so
                    ' search results keep the view.
                    If sForm IsNot Nothing AndAlso Not ch.ExtendsArgs.IsSearchMessage Then sForm.SetSendFocus(True)
                End If
                ' The opened chat is the one the window sends to (besides the page's tab activation).
                If Not isBlink AndAlso Not sForm.IsActiveChatTab(U.Key) Then sForm.ActiveChatTab(ch.ExtendsArgs)
            End SyncLock

            ' Settings load outside the lock, after the window and tab are settled.
            ch.LoadSettings()


            ' Drafts and pin messages are kept per user, looked up by UserID(U.Key), and apply
            ' only to chats that are neither group chats nor chat rooms.
            If Not (ch.ExtendsArgs.IsGroupChat OrElse ch.ExtendsArgs.IsChatRoom) Then
                Dim draftMessage As String = OMDB.GetUserDraftMessage(UserID(U.Key))
                If Not String.IsNullOrEmpty(draftMessage) Then
                    ' The draft is stored in SendBox as well as shown in the input, so the args
                    ' and the visible text agree.
                    ch.ExtendsArgs.SendBox = draftMessage
                    sForm.SetSendText(draftMessage, ch.ExtendsArgs.Key)
                End If

                Dim pinMessage As String = OMDB.GetUserPinMessage(UserID(U.Key))
                If Not String.IsNullOrEmpty(pinMessage) Then

                    sForm.DisplayPinMessage(ch.ExtendsArgs, pinMessage, True)
                End If
            End If

            Return sForm
        Catch ex As Exception
            LogData(ex)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Works only in the default view: Tag "M" restores the main form maximized with focus, and any
    ''' other tag shows it normal without focus, before activating it and raising it to the top.
    ''' </summary>
    Public Function SetChatWindowToFront()
        Try
            If DEFAULTVIEW Then
                If frmMain.Tag = "M" Then
                    ExShowWindow(frmMain.Handle, AppWinStyle.MaximizedFocus)
                Else
                    ExShowWindow(frmMain.Handle, AppWinStyle.NormalNoFocus)
                End If
                frmMain.Activate()
                frmMain.BringToFront()
                MakeWindowTop(frmMain.Handle)
            End If
        Catch ex As Exception
            LogData(ex)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Opens a one-to-one chat for an incoming or given message. isNewChat defaults to True, so
    ''' unless the caller passes False, a chat that is already registered still goes through AddTab
    ''' and LoadInitMessages. A Nothing user returns Nothing at once.
    ''' </summary>
    Public Function OpenChatWindow(U As LUser, msg As Message, Optional isNewChat As Boolean = True, Optional isTryToChat As Boolean = False, Optional autoSend As Boolean = False, Optional Open As Boolean = False, Optional Notes As Boolean = False, Optional AlertOnStatus As Boolean = False, Optional isBlink As Boolean = False) As ChatMaster Implements IChatTabs.OpenChatWindow
        Try
            If U Is Nothing Then
                OpenChatWindow = Nothing : Exit Function
            End If
            Dim ch As BrowserChat = BrowserChatCollection.GetChat(U.Key)
            If ch Is Nothing Then
                ch = New BrowserChat
                ch.Key = U.Key
                ch.ExtendsArgs.ToUser = U
                ch.ExtendsArgs.Key = U.Key
                ch.ExtendsArgs.SendKey = U.JKey
                ch.ExtendsArgs.MessageType = MessageType.chat
                BrowserChatCollection.Add(U.Key, ch)
                isNewChat = True
            End If

            ' Any message forces blink mode, so the ActiveChatTab step at the end of the lock is
            ' skipped and a message does not take over the active tab.
            If Not msg Is Nothing Then isBlink = True

            ch.ExtendsArgs.NewChat = True
            ch.ExtendsArgs.DefaultMessage = msg
            ' IsReceivedBuzz is set when the message has a "buzz" attribute or a "rid" attribute
            ' equal to "6". Every other case resets it to False, so an earlier flag does not carry
            ' over.
            If msg IsNot Nothing AndAlso ((msg.HasAttribute("buzz")) OrElse (msg.HasAttribute("rid") AndAlso msg.GetAttribute("rid") = "6")) Then

                ch.ExtendsArgs.IsReceivedBuzz = True
            Else
                ch.ExtendsArgs.IsReceivedBuzz = False
            End If
            Dim sForm As ChatMaster
            Dim isOpenChatWindow As Boolean
            SyncLock _lock
                If Not IBROWSER_WINDOW_VIEW.IsWebChatFormExsits(U.Key) Then
                    sForm = New frmChat(U, msg, autoSend, Open, Notes, AlertOnStatus, False)
                    frmMain.ShowDetailForm(sForm, isTryToChat, False)
                    If RECENT_TAB_SELECTED Then
                        frmUsers.AddOpenChatwindowToRecentGrid(U.Key, False, False, False, True)
                    End If
                    frmUsers.ChangeUserSelection(U.Key, False)
                    sForm.AddControlsHandler(ch.ExtendsArgs)
                    isOpenChatWindow = True
                    ' CHAT_POPUP is compared without regard to case. In "Always on Top" mode the
                    ' window state changes with the message; otherwise only AlertOnStatus brings
                    ' the main window forward.
                    If CHAT_POPUP.ToUpper = "Always on Top".ToUpper Then
                        sForm.ChangeChatWindowState(ch.ExtendsArgs, msg)
                    ElseIf CHAT_POPUP.ToUpper <> "Always on Top".ToUpper Then
                        If AlertOnStatus Then
                            SetChatWindowToFront()
                        End If
                    End If
                Else
                    sForm = GetChatForm(U.Key)
                    SetActiveTabScrollBottom(sForm, sForm.GetExtendsArg())
                    If msg IsNot Nothing AndAlso (Not isBlink) Then isBlink = True
                End If
                ch.ChatForm = sForm
                If isNewChat Then

                    If Not isOpenChatWindow Then
                        ' The active tab's scroll position is saved before AddTab and restored
                        ' after it, so adding a background tab does not move the view the user is
                        ' reading.
                        Dim scrollTop As Long = GetActiveTabScrollTop(sForm)
                        ch.AddTab(Not isBlink)
                        SetActiveTabScrollTop(sForm, scrollTop)
                        ch.LoadInitMessages(Not isBlink, False)
                        If AlertOnStatus Then sForm.AlertOnStatusMessage(ch.ExtendsArgs)

                        If isBlink Then
                            Dim msgFromMe As Boolean = False
                            ' A message counts as the user's own only when msg.From resolves,
                            ' through UserID, to ExClient.Client.UserId.
                            If msg IsNot Nothing AndAlso msg.From IsNot Nothing Then
                                If UserID(msg.From) = ExClient.Client.UserId Then
                                    msgFromMe = True
                                End If
                            End If
                            ' Messages from others flash the taskbar entry and change the window
                            ' state; the user's own message only calls the page's new-message
                            ' alert for this tab.
                            If Not msgFromMe Then
                                AddTitleInTaskBar(U.Key)
                                sForm.ChangeChatWindowState(ch.ExtendsArgs, msg)
                            Else
                                sForm.webChat.Document.InvokeScript("shownewmsgalert", New String() {U.Key, 0})
                            End If
                        End If
                    End If

                    ch.ExtendsArgs.IsLoaded = True
                    sForm.ExtendsArgs.IsLoaded = True
                    sForm.ProcessMessageFromQueue(ch.ExtendsArgs)
                End If
                ' The opened chat is the one the window sends to (besides the page's tab activation).
                If Not isBlink AndAlso Not sForm.IsActiveChatTab(U.Key) Then sForm.ActiveChatTab(ch.ExtendsArgs)
            End SyncLock

            ch.LoadSettings()

            Return sForm
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Opens a chat room tab, creating its BrowserChat from the room data the first time. SendKey
    ''' joins the room key and the display name, so room "r@x" and name "Ann" give the Jid
    ''' "r@x/Ann". On any exception the error is logged and Nothing is returned.
    ''' </summary>
    Public Function OpenChatRoom(cRoom As OM.OMDB.DTO.ChatRoom, Optional msg As Message = Nothing, Optional isBlinkWindow As Boolean = False,
                                 Optional isOpen As Boolean = False, Optional SearchMessageDate As String = "",
                                 Optional SearchMessageId As String = "", Optional SearchMessage As String = "", Optional noScrolling As Boolean = False) As ChatMaster Implements IChatTabs.OpenChatRoom
        Try


            Dim chatRoomKey As String = cRoom.GetRoomKey

            Dim ch As BrowserChat = BrowserChatCollection.GetChat(chatRoomKey)
            Dim isNewChat As Boolean
            If ch Is Nothing Then
                ch = New BrowserChat
                ch.Key = chatRoomKey
                ch.ExtendsArgs.Key = chatRoomKey
                ch.ExtendsArgs.Name = cRoom.GetRoomName
                ch.ExtendsArgs.SendKey = New Jid(String.Format("{0}/{1}", chatRoomKey, ExClient.Client.Displayname))
                ch.ExtendsArgs.IsChatRoom = True
                ch.ExtendsArgs.ChatRoomID = cRoom.ChatRoomID
                ch.ExtendsArgs.ChatRoomTitle = cRoom.GetRoomName
                ch.ExtendsArgs.IsRemoteServer = cRoom.IsRemoteServer
                ch.ExtendsArgs.RemoteServerID = cRoom.RemoteServerID
                ch.ExtendsArgs.IsAdminOnlyChat = cRoom.AdminOnlyChat
                ch.ExtendsArgs.MessageType = MessageType.groupchat
                ch.ExtendsArgs.Open = isOpen
                ' Owner or admin status comes from OMDB for the current client user and is read
                ' once, when the chat is first registered.
                ch.ExtendsArgs.AmOwnerGroupChat = OMDB.IsChatRoomOwnerAdminUser(ch.Key, ExClient.Client.UserId)
                ' A room opened with no message, no blink and isOpen false is still marked Open,
                ' so it is treated as opened by the user.
                If Not isOpen AndAlso msg Is Nothing AndAlso Not isBlinkWindow Then
                    ch.ExtendsArgs.Open = True
                End If
                BrowserChatCollection.Add(chatRoomKey, ch)
                isNewChat = True
            End If
            ch.ExtendsArgs.SearchMessage = SearchMessage
            ch.ExtendsArgs.SearchMessageDate = SearchMessageDate
            ch.ExtendsArgs.SearchMessageId = SearchMessageId
            ' DefaultMessage is replaced on every call, including with Nothing.
            ch.ExtendsArgs.DefaultMessage = msg
            Dim sForm As ChatMaster
            Dim isOpenChatWindow As Boolean
            SyncLock _lock
                If Not IBROWSER_WINDOW_VIEW.IsWebGroupChatFormExsits(chatRoomKey) Then
                    sForm = New frmChat(New Jid(chatRoomKey), cRoom.ChatRoomID, cRoom.GetRoomName, msg, isBlinkWindow, isOpen)

                    ' The same Open rule is applied to the new window's own args.
                    If msg Is Nothing AndAlso Not isBlinkWindow Then
                        sForm.ExtendsArgs.Open = True
                    End If
                    frmMain.ShowDetailScreen(sForm, "", "", True, isBlinkWindow)
                    frmUsers.ChangeUserSelection(chatRoomKey, False)
                    sForm.AddControlsHandler(ch.ExtendsArgs)
                    If CHAT_POPUP.ToUpper = "Always on Top".ToUpper Then sForm.ChangeChatWindowState(ch.ExtendsArgs, msg)
                    isOpenChatWindow = True
                Else
                    sForm = GetChatForm(chatRoomKey)
                    SetActiveTabScrollBottom(sForm, sForm.GetExtendsArg())
                    ' A message to a window that already exists switches to blink mode, so the
                    ' room is loaded without being made the active tab.
                    If msg IsNot Nothing AndAlso (Not isBlinkWindow) Then isBlinkWindow = True
                End If
                ch.ChatForm = sForm
                If isNewChat Then
                    If Not isOpenChatWindow Then
                        Dim scrollTop As Long = GetActiveTabScrollTop(sForm)
                        ch.AddTab(Not isBlinkWindow)
                        SetActiveTabScrollTop(sForm, scrollTop)
                        ' noScrolling is passed to the first message load, both here and for a
                        ' newly created window.
                        ch.LoadInitMessages(Not isBlinkWindow, noScrolling)
                    Else
                        Dim xa As ExtendsChatArgs = sForm.GetExtendsArg()
                        If xa IsNot Nothing AndAlso xa.Key <> chatRoomKey Then
                            ch.LoadInitMessages(Not isBlinkWindow, noScrolling)
                        End If
                    End If
                    ch.ExtendsArgs.IsLoaded = True
                    sForm.ExtendsArgs.IsLoaded = True
                    sForm.ProcessMessageFromQueue(ch.ExtendsArgs)
                Else


                    If DEFAULTVIEW Then
                        frmMain.ExpandChatPanel()
                    End If

                    ' Unlike the one-to-one path, an existing room window is activated even in
                    ' blink mode. A search loads logs around the message without clearing earlier
                    ' content first.
                    SetActiveChatWindow(chatRoomKey, False)
                    If Not String.IsNullOrEmpty(SearchMessageId) Then
                        sForm.LoadSmoothChatLogs(ch.ExtendsArgs, SearchMessageDate, SearchMessageId, True, False, noScrolling)
                    Else
                        sForm.SetSendFocus(True)
                    End If
                End If
                ' The opened room is the chat the window sends to (besides the page's tab activation).
                If Not isBlinkWindow AndAlso Not sForm.IsActiveChatTab(chatRoomKey) Then sForm.ActiveChatTab(ch.ExtendsArgs)
            End SyncLock
            ch.LoadSettings()
            ' The pin comes from the room data and is passed False where the one-to-one path
            ' passes True.
            If Not String.IsNullOrEmpty(cRoom.PinMessage) Then sForm.DisplayPinMessage(ch.ExtendsArgs, cRoom.PinMessage, False)
            If Not isBlinkWindow Then
                ' A visible open adds the room to the recent grid only if it is not already listed
                ' there; a blink open puts its title in the taskbar instead.
                If (RECENT_TAB_SELECTED AndAlso (Not frmUsers.IsExistsInRecent(ch.Key))) Then

                    frmUsers.AddOpenChatwindowToRecentGrid(ch.Key, False, True, False, True)
                End If

            Else
                AddTitleInTaskBar(chatRoomKey)
            End If

            ' GroupChatDisableSend runs on every open, for new and existing rooms alike.
            ICHAT_TABS.GroupChatDisableSend(sForm, ch.ExtendsArgs)

            ' Room drafts are looked up by the room key, not a user id, and only for chat rooms
            ' that are not group chats. The draft is shown in the input but not stored in SendBox.
            If Not ch.ExtendsArgs.IsGroupChat AndAlso ch.ExtendsArgs.IsChatRoom Then
                Dim draftMessage As String = OMDB.GetChatRoomDraftMessage(ch.ExtendsArgs.Key)
                If Not String.IsNullOrEmpty(draftMessage) Then
                    sForm.SetSendText(draftMessage, ch.ExtendsArgs.Key)
                End If

            End If

            Return sForm
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Passes the arguments on to ExecuteOpenGroupChat by position, with needAddPresence True,
    ''' blink False and an empty string in one text slot.
    ''' </summary>
    Public Function OpenGroupChat(roomK As Jid, toUserKey As Jid, Optional isActiveTab As Boolean = True,
                                  Optional isRecentTab As Boolean = False, Optional isOpen As Boolean = False,
                                  Optional isNewChat As Boolean = False, Optional tabName As String = "",
                                  Optional isPluginGroupChat As Boolean = False, Optional chatHeader As String = "",
                                  Optional pluginName As String = "", Optional inviteUsers As String = "", Optional SearchMessageDate As String = "", Optional SearchMessageId As String = "", Optional SearchMessage As String = "",
                                  Optional amOwner As Boolean = False, Optional remoteServerID As Long = 0) As ChatMaster Implements IChatTabs.OpenGroupChat
        Return ExecuteOpenGroupChat(roomK, toUserKey, isActiveTab, isRecentTab, True, False, isOpen, isNewChat, tabName, isPluginGroupChat, chatHeader, pluginName, "", inviteUsers, isRecentTab, SearchMessageDate, SearchMessageId, SearchMessage, amOwner, False,
                                    remoteServerID)
    End Function

    ''' <summary>
    ''' Overload that opens a room by Jid alone: no target user, empty search and plugin fields, a
    ''' remote server id of 0, and the caller's presence, blink and tab flags passed through.
    ''' </summary>
    Public Function OpenGroupChat(roomK As Jid, Optional needAddPresence As Boolean = True, Optional isActiveTab As Boolean = True,
                             Optional isBlink As Boolean = False, Optional isOpen As Boolean = False, Optional chatHeader As String = "",
                             Optional isInvitePluginUsers As Boolean = False, Optional amOwner As Boolean = False, Optional tabName As String = "", Optional isRSSingleChat As Boolean = False) As ChatMaster Implements IChatTabs.OpenGroupChat
        Return ExecuteOpenGroupChat(roomK, Nothing, isActiveTab, False, needAddPresence, isBlink, isOpen, False, tabName, False, chatHeader, "", "", "", isInvitePluginUsers, "", "", "",
                                    amOwner, isRSSingleChat, 0)
    End Function

    ''' <summary>
    ''' Opens the group chat with default flags, finds its args by roomK.Bare, invites each listed
    ''' Jid, and only then sends msg through ExClient.Client. A Nothing list, or any failure along
    ''' the way, is logged and the function returns Nothing.
    ''' </summary>
    Public Function OpenGroupChat(roomK As Jid, toUserKeys As Jid(), msg As Message, Optional amOwner As Boolean = False) As ChatMaster Implements IChatTabs.OpenGroupChat
        Try
            Dim chatMaster As ChatMaster = ExecuteOpenGroupChat(roomK, Nothing, True, False, True, False, False, False, "", False, "", "", "", "", False, "", "", "", amOwner, False, 0)
            Dim extendsArg As ExtendsChatArgs = GetExtendsArg(chatMaster, roomK.Bare)

            For Each user As Jid In toUserKeys
                ExtendsGroupChat.InviteUser(chatMaster, extendsArg, user, False)
            Next

            ExClient.Client.Send(msg)
            Return chatMaster
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

End Class
