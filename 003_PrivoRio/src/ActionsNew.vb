Imports System.Management
Imports OM
Imports OM.Client
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.user
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.group
Imports OM.Common
Imports OM.User
Imports OM.File
Imports OM.RD
Imports OM.Plugin

Partial Friend NotInheritable Class Actions 


    ''' <summary>
    ''' Returns without doing anything when the client is not authenticated or the stanza is
    ''' Nothing. Otherwise it routes on the payload: an SI element goes to the file-transfer path,
    ''' and everything else except Pubsub goes to the vCard, error, room-owner, version or
    ''' byte-stream handling.
    ''' </summary>
    Public Shared Sub ProcessIQ(ByVal xClient As XMPPClient, ByVal iq As IQ)
        Try
            If Not xClient.Authenticated Then
                Exit Sub
            End If

            If iq Is Nothing Then
                Exit Sub
            End If

            If iq.HasTag(GetType(SI)) Then
                If Not xClient.ReceivedPresense AndAlso Not xClient.IsUsersAsFile Then
                    ToDoTask.Add(xClient, "IQSI", iq, False, False, 0)
                    Return
                End If
                ' Only set-type SI offers are acted on. An SI of any other type falls out of the
                ' method with no effect.
                If iq.Type = IqType.set Then
                    Dim siElement As SI = TryCast(iq.SelectSingleElement(GetType(SI)), SI)
                    If Not siElement.File Is Nothing Then
                        'filetransafer'
                        If iq.HasAttribute("downloadcalendarfile") Then
                            ' Calendar downloads go straight to MessageGrabber.OnElement. None of
                            ' the chat, notification or FileTransfer handling below applies to
                            ' them.
                            MessageGrabber.OnElement(iq)
                            Exit Sub
                        End If

                        Dim roomname, DisplayName As String
                        ' Each of these flags records only whether the attribute is present; its
                        ' value is never read. The exception is "sourcefrom", which counts only
                        ' when it equals "viewlog".
                        Dim isChatroom As Boolean = iq.HasAttribute("chatroom")
                        Dim isDownload As Boolean = iq.HasAttribute("downloadfile")
                        Dim isRetryFile As Boolean = iq.HasAttribute("retryfile")
                        Dim isOffline As Boolean = iq.HasAttribute("offline")
                        Dim isUserOfflineFile As Boolean = iq.HasAttribute("userofflinefile")
                        Dim isServerFirst As Boolean = iq.HasAttribute("serverfirst")
                        Dim SilentMode As Boolean = iq.HasAttribute("silent")
                        Dim drivefile As String = iq.HasAttribute("drivefile")
                        Dim isRemoteServer As Boolean = iq.HasAttribute("remoteserver")
                        Dim isViewLog As Boolean
                        If iq.HasAttribute("sourcefrom") Then
                            If iq.GetAttribute("sourcefrom").Equals("viewlog") Then
                                isViewLog = True
                            End If
                        End If

                        ' Marking the iq "remoteserver" overrides "offline", so such a file is
                        ' handled as a live transfer.
                        If isRemoteServer Then
                            isOffline = False
                        End If

                        ' A download, a retry, or a server-first file that is not a user offline
                        ' file is never treated as offline. For example, serverfirst plus offline
                        ' gives isOffline False, while serverfirst plus userofflinefile plus
                        ' offline stays offline.
                        If (isServerFirst AndAlso Not isUserOfflineFile) OrElse (isDownload OrElse isRetryFile) Then
                            If isOffline Then
                                isOffline = False
                            End If
                        End If

                        Dim isGroupChat As Boolean = False
                        Dim GroupForm As ChatMaster
                        Dim extendArgs As ExtendsChatArgs

                        If isDownload Then
                            ' For downloads the chatroom flag is re-derived from the "chatroomkey"
                            ' attribute alone, so a "chatroom" attribute on a download has no
                            ' effect.
                            isChatroom = iq.HasAttribute("chatroomkey")
                        End If

                        ' A transfer counts as group chat when either jid contains "conference.".
                        ' The room is the bare jid of that side, with From preferred, and the
                        ' display name is that jid's resource, or empty when it has none.
                        If (Not isChatroom) AndAlso Not iq.From Is Nothing Then
                            If iq.From.ToString.Contains("conference.") OrElse iq.To.ToString.Contains("conference.") Then
                                isGroupChat = True

                                If iq.From.ToString.Contains("conference.") Then
                                    roomname = iq.From.Bare
                                    DisplayName = IIf(iq.From.HasResource, iq.From.Resource, "")
                                Else
                                    roomname = iq.To.Bare
                                    DisplayName = IIf(iq.To.HasResource, iq.To.Resource, "")
                                End If

                                ' An echo of a file this user posted to the room is matched by
                                ' display name. It is rendered as an outgoing entry and processing
                                ' stops.
                                If DisplayName = ExClient.Client.Displayname Then
                                    AppendFileHtml(iq, roomname, DisplayName, True, isChatroom)
                                    Exit Sub
                                End If

                                If ICHAT_TABS.IsGroupChatFormExsits(roomname) Then GroupForm = ICHAT_TABS.GetGroupChatForm(roomname)
                                ' With the room's form already open, or when the request comes
                                ' from the log viewer, the offline, notification and task checks
                                ' below are skipped.
                                If Not GroupForm Is Nothing OrElse isViewLog Then GoTo continueProcess

                                ' An offline group file registers the room and, when chat logging
                                ' is off, writes the parsed file message to the user log. It then
                                ' continues to the common path.
                                If isOffline Then
                                    NewGroupChatHelper.AddGroup(roomname)
                                    If Not CHATLOG_SAVE AndAlso Not isChatroom Then
                                        ChatLogHelper.AddUserLog(ParseFileMessageIQ(iq))
                                    End If
                                    GoTo continueProcess
                                Else
                                    ' If no task is pending for this room, the file is either
                                    ' recorded without opening a form or a group chat form is
                                    ' created. If a task is pending, the iq joins that room's
                                    ' queue and the queue is run instead.
                                    If Not ToDoTask.CheckTaskExists(roomname) Then
                                        ' For "rssinglechat" the sender's resource is passed to
                                        ' CreatGroupChat; otherwise FromRes stays Nothing.
                                        Dim chatSingle As Boolean = iq.HasAttribute("rssinglechat")
                                        Dim FromRes As String
                                        If chatSingle Then
                                            FromRes = iq.From.Resource
                                        End If

                                        Dim isSnooze As Boolean = CollectionHelper.CheckSnoozeExists(roomname)

                                        ' When the room's notification setting is off or the room
                                        ' is snoozed, the file is accepted and only the recent-tab
                                        ' row is updated, for example "bob:  report.pdf". No form
                                        ' is opened.
                                        If Not OMLOGDB.GetGroupChatNotificationByKey(roomname) OrElse isSnooze Then
                                            extendArgs = ICHAT_TABS.GetExtendsArg(GroupForm, roomname)
                                            ' The "unread" attribute is set before Init so that
                                            ' the FileTransfer built from this iq carries the
                                            ' snoozed-unread state.
                                            If isSnooze Then iq.SetAttribute("unread", "1")

                                            Dim offlineTransfer As New FileTransfer
                                            offlineTransfer.Init(iq)
                                            offlineTransfer.Acceptfile()

                                            ' The second argument is False for snoozed rooms,
                                            ' which keeps the row from being raised as a new alert
                                            ' while still showing the file text.
                                            frmUsers.ChangeRecentTabUserGrid(roomname, Not isSnooze, String.Format("{0}:  {1}", DisplayName, offlineTransfer.FileName), isGroupChat, isChatroom, False, False, DisplayName, False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
                                            Exit Sub
                                        Else
                                            frmMain.CreatGroupChat(New Jid(roomname), True, False, "", False, FromRes, chatSingle)
                                        End If
                                        GoTo continueProcess
                                    Else
                                        ' Adding the iq before DoTask makes it part of the room's
                                        ' pending work, so it is handled in order with what is
                                        ' already queued.
                                        ToDoTask.Add(xClient, roomname, iq, False, False, 0)
                                        ToDoTask.DoTask(roomname)
                                        Exit Sub
                                    End If
                                End If
                            End If
                        End If

                        If isChatroom Then
                            'recive file on chatroom'
                            Dim roomUser As User = UserCollection.GetUser(Modcommon.UserID(iq.From.Resource))
                            If roomUser Is Nothing AndAlso iq.HasAttribute("downloadfile") Then
                                Dim userId As Long
                                Long.TryParse(iq.From.User, userId)
                                roomUser = UserCollection.GetUser(userId)
                            End If
                            ' The display name falls back from the roster name, to the "fdname"
                            ' attribute, to the raw resource.
                            If Not roomUser Is Nothing Then
                                DisplayName = roomUser.Name
                            ElseIf iq.HasAttribute("fdname") Then
                                DisplayName = iq.GetAttribute("fdname")
                            Else
                                DisplayName = iq.From.Resource
                            End If

                            roomname = iq.From.Bare
                            ' The user's own chatroom upload, when not a download, is rendered as
                            ' an outgoing entry under their own display name, and processing
                            ' stops.
                            If Modcommon.UserID(iq.From.Resource).Equals(CStr(ExClient.Client.UserId)) AndAlso Not iq.HasAttribute("downloadfile") Then
                                AppendFileHtml(iq, iq.From.Bare, ExClient.Client.Displayname, True, True)
                                Exit Sub
                            End If
                            If isOffline Then
                                NewMessageChatroomHelper.AddChatroom(iq.From.Bare)
                            End If
                        Else
                            roomname = iq.From.Bare

                            ' For one-to-one files the conversation key is the sender's bare jid.
                            ' DisplayName stays Nothing when the sender is not in UserCollection
                            ' and is resolved again further down.
                            Dim user1 As LUser = UserCollection.GetUser(Modcommon.UserID(roomname))
                            If Not user1 Is Nothing Then
                                DisplayName = user1.Name
                            End If

                            ' A file whose sender id is this user but whose recipient is someone
                            ' else is shown as outgoing in the recipient's conversation. The label
                            ' is the roster name, or the jid user when unknown. Silent ones
                            ' continue below instead.
                            If Modcommon.UserID(iq.From).Equals(CStr(ExClient.Client.UserId)) Then
                                If Not Modcommon.UserID(iq.To).Equals(CStr(ExClient.Client.UserId)) AndAlso Not SilentMode Then
                                    Dim toUser As LUser = UserCollection.GetUser(Modcommon.UserID(iq.To))
                                    AppendFileHtml(iq, iq.To.Bare, If(toUser Is Nothing, iq.To.User, toUser.Name), False, False)
                                    Exit Sub
                                End If
                            End If

                        End If
' Reached by falling through from the branches above, and by GoTo from the group-chat branch when
' a form is open, when the log viewer asked, or after a group form was created.
continueProcess:

                        If Not SilentMode AndAlso Not isOffline Then
                            If isChatroom OrElse isGroupChat Then
                                If ICHAT_TABS.IsGroupChatFormExsits(iq.From.Bare) Then
                                    GroupForm = ICHAT_TABS.GetGroupChatForm(iq.From.Bare)
                                End If
                            Else
                                If ICHAT_TABS.IsChatFormExsits(iq.From.Bare) Then
                                    GroupForm = ICHAT_TABS.GetChatForm(iq.From.Bare)
                                End If
                            End If
                            If Not GroupForm Is Nothing AndAlso Not GroupForm.IsLoaded AndAlso Not iq.HasAttribute("todotask") Then
                                ToDoTask.Add(xClient, String.Format("FILE_{0}", iq.From.Bare), iq, False, False, 0)
                                Exit Sub
                            End If
                        End If

                        ' The file key is the "hash" attribute, replaced by "orghash" when
                        ' present. It identifies offline files and view-log downloads below.
                        Dim FILE_KEY As String = iq.GetAttribute("hash")

                        If iq.HasAttribute("orghash") Then
                            FILE_KEY = iq.GetAttribute("orghash")
                        End If


                        If isOffline Then
                            ' Offline file keys are collected in OFFLINE_FILE_LIST before the
                            ' transfer is created.
                            OFFLINE_FILE_LIST.Add(FILE_KEY)
                        End If

                        Dim FileTransfer1 As New FileTransfer
                        ' Init receives the handlers for the special transfer kinds: client
                        ' update, calendar element, downloaded logs, offline-file download, user
                        ' profile and room profile. FileTransfer1 then exposes flags such as
                        ' IsDownloadLogs and IsDriveFile that are tested next.
                        FileTransfer1.Init(iq, AddressOf AutoUpdateClient.Update,
                                           AddressOf MessageGrabber.OnElement,
                                           AddressOf DownloadLogsHelper.ProcessDownloadLogs,
                                           AddressOf DownloadOfflineFileHelper.ProcessDownloadOfflineFile,
                                           AddressOf DownloadProfileHelper.ProcessDownloadProfile,
                                           AddressOf RoomProfileHelper.ProcessDownloadProfile)
                        If FileTransfer1.IsDownloadLogs Then
                            ' The log-download worker is constructed but not kept, and processing
                            ' continues with the same FileTransfer.
                            Dim DownloadLogsFileProcess As New DownloadLogsFileWorker(FileTransfer1)
                        End If
                        ' Drive files end here in every case. Without a "pluginid" they get a
                        ' DriveFileWorker bound to the log viewer when their message id is a
                        ' pending view-log download, or otherwise to GroupForm, which may still be
                        ' Nothing.
                        If FileTransfer1.IsDriveFile Then
                            If Not iq.HasAttribute("pluginid") Then
                                If ViewLogDownloadFileHelper.CheckFileExists(FileTransfer1.MessageID) Then
                                    Dim viewlogFileProcess As New DriveFileWorker(FileTransfer1, frmViewLog)
                                Else
                                    Dim FileProcess As New DriveFileWorker(FileTransfer1, GroupForm)
                                End If
                            End If
                            Exit Sub
                        End If

                        ' The message time defaults to now. A "dt" attribute is parsed as UTC and
                        ' converted to local time.
                        Dim MessageDT As Date = Now
                        If iq.HasAttribute("dt") Then
                            MessageDT = StringHelper.UTCFormatDate(iq.GetAttribute("dt")).ToLocalTime
                        End If

                        ' A file requested from the log viewer is delivered to frmViewLog instead
                        ' of a chat form. The sender name comes from the log database by message
                        ' id, then from the roster, then from the jid user.
                        If ViewLogDownloadFileHelper.CheckFileExists(FILE_KEY) Then
                            Dim mId As String = FileTransfer1.SaveHash
                            ' The log lookup normally uses the transfer's SaveHash; when the iq
                            ' carries both "rid" and "messageid", the explicit message id is used
                            ' instead.
                            If iq.HasAttribute("rid") AndAlso iq.HasAttribute("messageid") Then mId = iq.GetAttribute("messageid")
                            DisplayName = OMLOGDB.GetFromName(mId, MessageDT)
                            If String.IsNullOrEmpty(DisplayName) Then
                                Dim logUser As LUser = UserCollection.GetUser(Modcommon.UserID(FileTransfer1._from))
                                DisplayName = If(logUser Is Nothing, FileTransfer1._from.User, logUser.Name)
                            End If
                            Dim viewlogFileProcess As New ViewLogFileWorker(frmViewLog, FileTransfer1, roomname, DisplayName, False, MessageDT)
                        Else
                            If iq.HasAttribute("usersasfile") Then
                                ' A users-as-file transfer registers its handler and then still
                                ' goes through the chat handling below.
                                frmMain.AddUsersFileHandler(FileTransfer1)
                            End If

                            ' Silent transfers, and offline files with no open one-to-one chat
                            ' form for roomname, stop here. Their FileTransfer has already been
                            ' initialised.
                            If FileTransfer1.SilentMode OrElse (isOffline AndAlso Not ICHAT_TABS.IsChatFormExsits(roomname)) Then
                                Exit Sub
                            End If
                            Dim DisplayNameNotify As String
                            ' The sender's bare jid keys one-to-one chat forms and is passed as
                            ' the notification key further down.
                            DisplayNameNotify = FileTransfer1._from.Bare

                            ' For chatrooms the room key is the "chatroomkey" attribute when
                            ' present, otherwise the sender's bare jid.
                            If isChatroom Then
                                roomname = iq.From.Bare
                                If iq.HasAttribute("chatroomkey") Then
                                    roomname = iq.GetAttribute("chatroomkey")
                                End If

                                If ICHAT_TABS.IsGroupChatFormExsits(roomname) Then
                                    GroupForm = ICHAT_TABS.GetGroupChatForm(roomname)
                                End If

                                Dim isSnooze As Boolean = CollectionHelper.CheckSnoozeExists(roomname)

                                ' With no open room form, the file is only accepted into the
                                ' recent tab in three cases: the room's notification setting is
                                ' off, the room is snoozed, or log searching has not ended.
                                ' Offline rooms are also flagged as having new messages. No form
                                ' is opened.
                                If GroupForm Is Nothing Then
                                    If Not Modcommon.OMDB.GetChatRoomNotificationByRoomKey(roomname) OrElse isSnooze OrElse Not END_SEARCH_LOG Then
                                        If Not FileTransfer1.SilentMode Then
                                            If isSnooze Then FileTransfer1.SnoozeUnread = True
                                            FileTransfer1.Acceptfile()
                                            frmUsers.ChangeRecentTabUserGrid(roomname, Not isSnooze, String.Format("{0}:  {1}", DisplayName, FileTransfer1.FileName), isGroupChat, isChatroom, False, False, DisplayName, False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
                                        End If

                                        If isOffline Then
                                            NewMessageChatroomHelper.AddChatroom(roomname)
                                        End If
                                        Exit Sub
                                    End If
                                End If

                                If isDownload Then
                                    ' Downloads take their room key from "chatroomkey" again,
                                    ' overriding the fallback to the sender's bare jid.
                                    roomname = iq.GetAttribute("chatroomkey")
                                End If

                                If GroupForm Is Nothing Then
                                    ' A missing room form is created with an empty chat message
                                    ' addressed to the sender's resource, then fetched back by key
                                    ' so a FileWorker can be bound to it.
                                    Dim MessageArgs As New Message
                                    MessageArgs.Type = MessageType.chat
                                    MessageArgs.To = New Jid(FileTransfer1._from.Resource)
                                    MessageArgs.Body = String.Empty
                                    ChatRoom.CreateChatRoomForm(roomname, MessageArgs, False)
                                    GroupForm = ICHAT_TABS.GetGroupChatForm(roomname)
                                    extendArgs = ICHAT_TABS.GetExtendsArg(GroupForm, roomname)
                                Else
                                    extendArgs = ICHAT_TABS.GetExtendsArg(GroupForm, roomname)
                                    If DEFAULTVIEW Then
                                        frmMain.ExpandChatPanel()
                                    End If
                                    ' The taskbar flashes only when the client is active, the room
                                    ' notifies, is not snoozed, and notifications are not paused.
                                    If xClient.IsActive AndAlso extendArgs.IsNotification AndAlso Not extendArgs.IsSnooze AndAlso Not IS_PAUSE_NOTIFY Then
                                        FlashWin.Flash(GroupForm.Handle, FlashWin.FLASH_COUNT)
                                    End If
                                End If
                                ' The FileWorker binds the transfer to the room form with the
                                ' resolved display name and message time.
                                Dim FileProcess As New FileWorker(GroupForm, extendArgs, FileTransfer1, DisplayName, False, MessageDT)
                            ElseIf isGroupChat Then
                                ' Group chat files are shown only if the room form exists at this
                                ' point; otherwise the transfer gets no worker.
                                GroupForm = ICHAT_TABS.GetGroupChatForm(roomname)
                                If Not GroupForm Is Nothing Then
                                    extendArgs = ICHAT_TABS.GetExtendsArg(GroupForm, roomname)
                                    If DEFAULTVIEW AndAlso Not CollectionHelper.CheckSnoozeExists(roomname) Then frmMain.ExpandChatPanel()
                                    Dim FileProcess As New FileWorker(GroupForm, extendArgs, FileTransfer1, DisplayName, False, MessageDT)
                                End If
                            Else
                                ' One-to-one file with no open chat form. An unknown sender causes
                                ' the transfer to be closed and the iq to be queued under the
                                ' sender's jid. A snoozed known sender only gets a recent-tab
                                ' entry. Otherwise a chat window is opened for the file.
                                If Not ICHAT_TABS.IsChatFormExsits(DisplayNameNotify) Then
                                    Dim user1 As LUser = UserCollection.GetUser(Modcommon.UserID(FileTransfer1._from))
                                    If user1 Is Nothing Then
                                        ' CloseFile(True) is called and the reference dropped
                                        ' before queuing, so no half-initialised transfer stays
                                        ' attached to this iq.
                                        FileTransfer1.CloseFile(True)
                                        FileTransfer1 = Nothing
                                        ToDoTask.Add(xClient, iq.From, iq, True)
                                        Exit Sub
                                    Else
                                        Dim isSnooze As Boolean = CollectionHelper.CheckSnoozeExists(DisplayNameNotify)
                                        ' The snooze shortcut applies only when no form was picked
                                        ' up at continueProcess. If one was, the chat window path
                                        ' below runs even for a snoozed sender.
                                        If GroupForm Is Nothing Then
                                            If isSnooze Then
                                                If Not FileTransfer1.SilentMode Then
                                                    FileTransfer1.Acceptfile()
                                                    frmUsers.ChangeRecentTabUserGrid(roomname, Not isSnooze, String.Format("{0}:  {1}", user1.Name, FileTransfer1.FileName), False, False, False, False, user1.Name, False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
                                                End If
                                                Exit Sub
                                            End If
                                        End If
                                        Dim MessageArgs As New Message
                                        MessageArgs.Type = MessageType.chat
                                        MessageArgs.To = user1.JKey
                                        MessageArgs.Body = String.Empty
                                        ' OpenChatWindow returns the form that receives the
                                        ' FileWorker. Its extension arguments are looked up by the
                                        ' sender's bare jid, the same key the notification uses.
                                        GroupForm = ICHAT_TABS.OpenChatWindow(user1, MessageArgs, False, False, False, False, False, False, False)
                                        extendArgs = ICHAT_TABS.GetExtendsArg(GroupForm, DisplayNameNotify)
                                        DisplayName = user1.Name
                                        Dim FileProcess As New FileWorker(GroupForm, extendArgs, FileTransfer1, user1.Name, False, MessageDT)
                                    End If
                                Else
                                    GroupForm = ICHAT_TABS.GetChatForm(DisplayNameNotify)
                                    If DEFAULTVIEW Then
                                        frmMain.ExpandChatPanel()
                                    End If
                                    extendArgs = ICHAT_TABS.GetExtendsArg(GroupForm, DisplayNameNotify)

                                    ' With the chat already open, the sender name comes from the
                                    ' log database by message id, falling back to the roster name
                                    ' and then the jid user, as in the view-log path.
                                    Dim mId As String = FileTransfer1.SaveHash
                                    If iq.HasAttribute("rid") AndAlso iq.HasAttribute("messageid") Then mId = iq.GetAttribute("messageid")
                                    DisplayName = OMLOGDB.GetFromName(mId, MessageDT)
                                    If String.IsNullOrEmpty(DisplayName) Then
                                        Dim logUser As LUser = UserCollection.GetUser(Modcommon.UserID(FileTransfer1._from))
                                        DisplayName = If(logUser Is Nothing, FileTransfer1._from.User, logUser.Name)
                                    End If

                                    Dim FileProcess As New FileWorker(GroupForm, extendArgs, FileTransfer1, DisplayName, False, MessageDT)
                                End If
                            End If

                            ' Downloads and retries are user-initiated, so they get no recent-tab
                            ' update or notification.
                            If isDownload OrElse isRetryFile Then
                                Exit Sub
                            End If

                            If Not GroupForm Is Nothing Then
                                If ICHAT_TABS.IsTabExists Then
                                    ' The recent tab is updated with the file name only when tabs
                                    ' are in use.
                                    UpdateFileInRecentTab(extendArgs, FileTransfer1._from.BareJid, siElement.File.Name.ToString, DisplayName, isGroupChat)
                                End If

                                ' A notification is raised only when the client is active and the
                                ' chat is not the one in view, either because its window is not
                                ' active or because its tab is not the active key. Bottom
                                ' notifications in the default view with the main window active
                                ' suppress it too.
                                If xClient.IsActive AndAlso (GroupForm Is Nothing OrElse Not IsActiveWindow(GroupForm.Handle) OrElse Not ICHAT_TABS.IsActiveChatKey(extendArgs)) AndAlso (Not MSG_NOTIFY_BOTTOM OrElse Not DEFAULTVIEW OrElse Not IsActiveWindow(frmMain.Handle)) Then
                                    ' Notification and snooze state come from the form's extension
                                    ' arguments, and paused notifications suppress the popup even
                                    ' when the window test above passed.
                                    If extendArgs.IsNotification AndAlso Not extendArgs.IsSnooze AndAlso Not IS_PAUSE_NOTIFY Then
                                        ShowMessageNotification(String.Format("{0}:  {1}", DisplayName, siElement.File.Name.ToString), DisplayNameNotify, GroupForm, Nothing, False, "", "", False, "", False)
                                        GroupForm.ChangeChatWindowState(extendArgs, Nothing)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                ' IQs carrying a Pubsub element are ignored entirely.
                If iq.SelectSingleElement(Of Pubsub)() Is Nothing Then
                    If Not iq.SelectSingleElement(Of Vcard)() Is Nothing Then
                        If iq.Type = IqType.get Then
                            ' A vCard get triggers ThreadSendUserAndSystemInformation; the
                            ' requesting iq itself is not answered here.
                            ThreadSendUserAndSystemInformation()
                        ElseIf iq.Type = IqType.result Then
                            Dim vCardIq As New VcardIq(iq)
                            ' The user id is derived from the full From jid and is used for every
                            ' roster, photo and database step below.
                            Dim uId As Integer = Modcommon.UserID(iq.From.ToString)
                            Dim vUser As LUser = UserCollection.GetUser(uId)
                            ' A result for a user who is unknown or has no name builds the roster
                            ' entry from the vCard. If the result carries "err", that user's
                            ' pending tasks are dropped instead, the delegate task keyed by the iq
                            ' id is dropped, and the photo is skipped.
                            If vUser Is Nothing OrElse String.IsNullOrEmpty(vUser.Name) Then
                                If iq.HasAttribute("err") Then
                                    ToDoTask.Remove(iq.From.ToString)
                                    ToDoDelegateArgTask.Remove(iq.Id)
                                    If iq.HasAttribute("pluginid") Then
                                        SendResponseToFilterUserPlugin(iq)
                                    End If
                                    Exit Sub
                                Else
                                    Dim RosItem As New RosterItem
                                    RosItem.Name = vCardIq.Vcard.Nickname
                                    RosItem.Jid = iq.From
                                    Dim Gname As String
                                    Dim PhotoKey As String
                                    Dim IsOffline As Boolean
                                    ' GROUPNAME becomes the roster group and PHOTOKEY is stored. A
                                    ' USERSTATUS element of any value marks the user offline once
                                    ' the roster item has been processed.
                                    For Each childNode As Node In vCardIq.Vcard.ChildNodes
                                        Dim el As Element = TryCast(childNode, Element)
                                        If Not el Is Nothing Then
                                            Select Case el.TagName
                                                Case "GROUPNAME"
                                                    Gname = el.Value
                                                Case "PHOTOKEY"
                                                    PhotoKey = el.Value
                                                Case "USERSTATUS"
                                                    IsOffline = True
                                            End Select
                                        End If
                                    Next
                                    If Not String.IsNullOrEmpty(Gname) Then
                                        RosItem.AddGroup(Gname)
                                    End If
                                    ' The third argument tells ProcessRoster whether the user
                                    ' already existed. The user is then re-read, because a new
                                    ' user exists only after this call.
                                    Actions.ProcessRoster(xClient, RosItem, IIf(vUser Is Nothing, False, True), True, True)
                                    vUser = UserCollection.GetUser(uId)
                                    If Not vUser Is Nothing Then
                                        If IsOffline Then
                                            vUser.UserStatus = OM.User.UserStatus.Offline
                                        End If
                                    End If

                                    ' With the user in place, queued work for both the full and
                                    ' bare jid is run. Delegate tasks registered under the iq id
                                    ' receive a message carrying that id and the user's jid.
                                    Actions.UpdatePhotoToDB(uId, PhotoKey)

                                    ToDoTask.DoTask(iq.From.ToString)
                                    ToDoTask.DoTask(iq.From.Bare)

                                    If Not String.IsNullOrEmpty(iq.Id) AndAlso Not vUser Is Nothing Then
                                        Dim displayName As String = iq.Id
                                        Dim MessageArgs As New Message
                                        MessageArgs.Id = iq.Id
                                        MessageArgs.From = vUser.JKey
                                        ToDoDelegateArgTask.DoTask(displayName, MessageArgs)
                                    End If
                                End If
                            Else
                                ' For a user who already has a name, the recognised vCard fields
                                ' are copied onto the user. TITLE is not stored as a field; it is
                                ' passed as the text of OnReadInfo and SaveCurrentUserInfo.
                                If Not vUser Is Nothing Then
                                    Dim el As Element
                                    Dim editItem As Boolean = False
                                    Dim err As String = String.Empty

                                    For Each childNode As Node In vCardIq.Vcard.ChildNodes
                                        el = TryCast(childNode, Element)
                                        If Not el Is Nothing Then
                                            Select Case el.TagName
                                                Case "GENDER"
                                                    vUser.Gender = el.Value
                                                    editItem = True
                                                Case "EMAIL"
                                                    vUser.Email = el.Value
                                                    editItem = True
                                                Case "MOBILE_PHONE"
                                                    vUser.Phone = el.Value
                                                    editItem = True
                                                Case "TITLE"
                                                    err = el.Value
                                                    editItem = True
                                                Case "USERNAME"
                                                    vUser.SystemUserName = el.Value
                                                    editItem = True
                                                Case "HOSTNAME"
                                                    vUser.HostName = el.Value
                                                    editItem = True
                                                Case "HOSTIP"
                                                    vUser.HostIP = el.Value
                                                    editItem = True
                                                Case "HOSTIP4"
                                                    vUser.HostIP4 = el.Value
                                                    editItem = True
                                                Case "PHOTOKEY"
                                                    vUser.PhotoKey = el.Value
                                                    editItem = True
                                            End Select
                                        End If
                                    Next
                                    ' OnReadInfo fires and IsReadInfo is set only when at least
                                    ' one recognised tag was present.
                                    If editItem Then
                                        vUser.IsReadInfo = True
                                        vUser.RaiseEvent_OnReadInfo(err)
                                    End If
                                    ' When the vCard is the signed-in user's own, the details are
                                    ' also saved as the current user's info.
                                    If vUser.UserId = ExClient.Client.UserId Then
                                        Actions.SaveCurrentUserInfo(vUser, err)
                                    End If
                                    ToDoTask.DoTask(iq.From.ToString)
                                    ToDoTask.DoTask(iq.From.Bare)
                                End If
                            End If
                            ' Both result branches that did not exit reach the photo update. It
                            ' replaces the stored profile image, refreshes the large copy, records
                            ' the key in the database and updates the user grid and recent tab.
                            If Not vCardIq.Vcard.Photo Is Nothing Then
                                ' The image is saved in the vCard photo's own format, or as BMP
                                ' when none is given. The format name is what AddPhotoToDB
                                ' records.
                                Dim imfmt As Drawing.Imaging.ImageFormat = vCardIq.Vcard.Photo.ImageFormat
                                If imfmt Is Nothing Then
                                    imfmt = Drawing.Imaging.ImageFormat.Bmp
                                End If

                                Dim PhotoKey As String
                                Dim photo As OM.OMDB.DTO.Photo = Modcommon.OMDB.GetPhoto(uId)
                                If photo Is Nothing Then
                                    ' The user's current key names the photo, as below; without
                                    ' one, a new key is "U", then the user id, then MMddhhmmss. For
                                    ' example, user 42 on 14 March at 09:05:07 gives
                                    ' "U420314090507". hh is the 12-hour clock, so 21:05:07 gives
                                    ' the same digits.
                                    PhotoKey = If(vUser IsNot Nothing AndAlso Not String.IsNullOrEmpty(vUser.PhotoKey), IO.Path.GetFileName(vUser.PhotoKey),
                                                  String.Format("U{0}{1}", uId, Now.ToString("MMddhhmmss", Globalization.CultureInfo.InvariantCulture)))
                                Else
                                    ' When the stored key differs from the user's current key, the
                                    ' stored file is deleted and the user's key is used, so only
                                    ' one photo file per user is kept.
                                    PhotoKey = IO.Path.GetFileName(photo.PhotoKey)

                                    If Not vUser Is Nothing Then
                                        If Not PhotoKey.Equals(vUser.PhotoKey) Then
                                            Actions.DeleteUserPhoto(PhotoKey)
                                            PhotoKey = IO.Path.GetFileName(vUser.PhotoKey)
                                        End If
                                    End If
                                End If
                                ' The target file is deleted before saving so the new image never
                                ' mixes with an older file of the same name.
                                Actions.DeleteUserPhoto(PhotoKey)

                                Dim ProfilePath As String = IO.Path.Combine(PROFILE_PATH, PhotoKey)

                                Try
                                    If Not vCardIq.Vcard.Photo.Image Is Nothing Then
                                        vCardIq.Vcard.Photo.Image.Save(ProfilePath, imfmt)

                                        ' The large profile copy is replaced by deleting and then
                                        ' copying with overwrite. Failures here are ignored so the
                                        ' normal-size photo still counts as saved.
                                        Try
                                            Dim biglg As String = Modcommon.GetProfileBigPath(PhotoKey)
                                            OM.Common.Func.DeleteFile(biglg)

                                            IO.File.Copy(ProfilePath, biglg, True)

                                        Catch
                                        End Try
                                    Else
                                        ' A vCard photo element without an image clears the key,
                                        ' and the user's letter image is removed.
                                        PhotoKey = String.Empty
                                        LetterImage.DeleteLetterImage(vUser.PhotoLetterKey)
                                    End If

                                    ' Resizing, and any failure in saving, is swallowed so that
                                    ' the database and UI updates below still run.
                                    Modcommon.CheckProfileImageAndResize(ProfilePath)
                                Catch ex As Exception
                                End Try

                                ' The database is updated even when the key was cleared, so a
                                ' removed photo is recorded with an empty key.
                                AddPhotoToDB(uId, PhotoKey, imfmt.ToString)

                                Dim ImgProfile As Image = GetUserPhotofromkey(PhotoKey, uId)

                                frmUsers.SetUserPhoto(uId, ImgProfile)

                                frmUsers.ChangePhotoInRecentGrid(vUser)
                            End If
                            ' Plugin-originated vCard requests, marked by "pluginid", get their
                            ' response after all user and photo updates are done.
                            If iq.HasAttribute("pluginid") Then
                                SendResponseToFilterUserPlugin(iq)
                            End If
                        End If
                    ElseIf iq.Type = IqType.error Then
                        ' An error iq is matched to its open transfer by the "filekey" attribute.
                        ' Without it, the key is rebuilt by hashing the iq id with its From and To
                        ' jids.
                        Dim filekey As String = iq.GetAttribute("filekey")
                        If String.IsNullOrEmpty(filekey) Then
                            filekey = OM.Common.Func.BuildHash(iq.Id, iq.From, iq.To)
                        End If

                        Dim ft As FileTransfer = OM.File.Util.FileForms(filekey)
                        If Not ft Is Nothing Then
                            ' Code 404 marks no devices found and 405 marks the file as too large,
                            ' both keeping the server's message. Any other code marks the transfer
                            ' cancelled. In every case the transfer is closed.
                            If iq.Error.Code = 404 Then
                                ft.NoDevicesFound = True
                                ft.ErrorMessage = iq.Error.Message
                            ElseIf iq.Error.Code = 405 Then
                                ft.LargerFile = True
                                ft.ErrorMessage = iq.Error.Message
                            Else
                                ft.Cancelled = True
                            End If
                            ft.CloseFile(True)
                        End If
                    ElseIf Not (iq.Query Is Nothing) AndAlso iq.Query.Namespace = "http://jabber.org/protocol/muc#owner" Then
                        ' A room-owner query hands the whole iq to ChatRoom.CreateChatRoom.
                        ChatRoom.CreateChatRoom(iq)
                    Else
                        If Not iq.Query Is Nothing Then
                            Select Case iq.Query.GetType
                                Case GetType(Version)
                                    Dim v As Version = TryCast(iq.Query, Version)
                                    ' A version get is answered in place: Swap exchanges the From
                                    ' and To jids, the type becomes result, the query is filled
                                    ' with client name, version and OS, and the same object is
                                    ' sent back. Version iqs of other types are ignored.
                                    If iq.Type = IqType.get Then
                                        'response versioner
                                        iq.Swap()
                                        iq.Type = IqType.result
                                        v.Name = "OMClient"
                                        v.Ver = "0.5"
                                        v.Os = Environment.OSVersion.ToString
                                        xClient.Send(iq)
                                    End If
                                Case GetType(protocol.advanced.ByteStream)
                                    ' Byte-stream offers without a stream id are ignored. A stream
                                    ' whose "received" attribute is "0" is checked at once, and
                                    ' other "received" values are ignored.
                                    If Not CType(iq.Query, ByteStream).Sid Is Nothing Then
                                        If iq.HasAttribute("received") Then
                                            If iq.GetAttribute("received") = "0" Then
                                                CheckFileByteStream(iq)
                                            End If
                                        Else
                                            iq.RemoveAttribute("received")
                                            ' The first arrival is stamped received="0" and queued
                                            ' under "BYTESTREAM", with an interval task registered
                                            ' to run DoTaskFileByteStream. If this iq is passed
                                            ' back through ProcessIQ, it therefore takes the
                                            ' immediate check instead of being queued again.
                                            iq.SetAttribute("received", "0")
                                            ToDoTask.Add(ExClient.Client, "BYTESTREAM", iq, False, False, 0)
                                            ToDoIntervalTask.Add("BYTESTREAM", New IntervalTaskDelegate(AddressOf DoTaskFileByteStream), 3)
                                        End If

                                    End If
                            End Select
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Failures are logged together with the stanza text when there is one. When log
            ' searching has not ended, a new view-log request is issued.
            If iq IsNot Nothing Then
                OM.Common.Func.LogData("ProcessIQ-" & iq.ToString, ex)
                If Not END_SEARCH_LOG Then
                    RequestViewLog()
                End If
            Else
                OM.Common.Func.LogData("ProcessIQ", ex)
            End If

        End Try
    End Sub

End Class
