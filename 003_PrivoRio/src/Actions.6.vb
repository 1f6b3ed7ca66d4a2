Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.advanced

Imports OM.Client
Imports OM.File
Imports OM.User
Imports OM.Common

Partial Friend NotInheritable Class Actions
    ''' <summary>
    ''' Single entry point for IQ handling. The SI branch resolves `from` (room or bare JID) and
    ''' `fromname` (display name) in stages, and the later stages rely on the values the earlier
    ''' ones left. Many branches end with Exit Sub as soon as the file has been echoed, queued or
    ''' accepted in the background.
    ''' </summary>
    Public Shared Sub ProcessIQ(ByVal xClient As XMPPClient, ByVal iq As IQ)
        ' Chat arguments of whichever window the file ends up in; they are read later for the
        ' recent-tab update and notification checks, and stay Nothing when no window branch
        ' assigns them.
        Dim e As ExtendsChatArgs = Nothing
        Try
            ' Unauthenticated clients and null stanzas are dropped before anything is queued or
            ' logged.
            If Not xClient.Authenticated Then Return
            If iq Is Nothing Then Return

            ' Until presence has arrived, and unless the user list comes as a file, SI offers are
            ' parked under the fixed key "IQSI" and nothing else is done with them now.
            If iq.HasTag(GetType(SI)) Then
                If Not xClient.ReceivedPresense AndAlso Not xClient.IsUsersAsFile Then
                    ToDoTask.Add(xClient, "IQSI", iq, False, False, 0)
                Else
                    ' Only set-type SI stanzas are routed; SI stanzas of other types fall out of
                    ' this branch with no effect.
                    If iq.Type = IqType.set Then
                        ' HasTag already confirmed an SI child, so the cast result is dereferenced
                        ' directly to reach the offered file.
                        Dim _file As protocol.advanced.File = TryCast(iq.SelectSingleElement(GetType(SI)), SI).File

                        If Not _file Is Nothing Then
                            ' Calendar downloads go straight to MessageGrabber and skip all chat
                            ' routing below.
                            If iq.HasAttribute("downloadcalendarfile") Then
                                MessageGrabber.OnElement(iq)
                                Exit Sub
                            End If

                            Dim from As String
                            Dim fromname As String
                            Dim singleChatFrom As String = Nothing

                            ' Each flag depends only on whether the attribute is present, not on
                            ' its value.
                            Dim isChatRoom As Boolean = iq.HasAttribute("chatroom")
                            Dim isDownloadFile As Boolean = iq.HasAttribute("downloadfile")
                            Dim isRetryFile As Boolean = iq.HasAttribute("retryfile")
                            Dim isOffline As Boolean = iq.HasAttribute("offline")
                            Dim isUserOfflineFile As Boolean = iq.HasAttribute("userofflinefile")
                            Dim isServerFirst As Boolean = iq.HasAttribute("serverfirst")

                            Dim isSilentMode As Boolean = iq.HasAttribute("silent")
                            Dim isdriveFile As String = iq.HasAttribute("drivefile")
                            Dim isRemoteServer As Boolean = iq.HasAttribute("remoteserver")

                            Dim isViewLogSource As Boolean = False

                            ' The source check is an exact, case-sensitive match on "viewlog".
                            If iq.HasAttribute("sourcefrom") AndAlso iq.GetAttribute("sourcefrom").Equals("viewlog") Then
                                isViewLogSource = True
                            End If

                            ' A remote-server transfer is never treated as an offline file.
                            If isRemoteServer Then
                                isOffline = False
                            End If
                            ' AndAlso binds tighter than OrElse, so this reads (serverfirst and
                            ' not userofflinefile) or downloadfile or retryfile. With serverfirst,
                            ' userofflinefile and retryfile all present, offline is still cleared
                            ' because retryfile alone satisfies the test.
                            If isServerFirst AndAlso Not isUserOfflineFile OrElse (isDownloadFile OrElse isRetryFile) Then
                                If isOffline Then
                                    isOffline = False
                                End If
                            End If

                            ' For explicit downloads, chatroom status is taken only from the
                            ' presence of chatroomkey, replacing the earlier "chatroom" test.
                            If isDownloadFile Then isChatRoom = iq.HasAttribute("chatroomkey")

                            ' Marks a group chat recognised from a "conference." address rather
                            ' than from the chatroom attribute; later stages use it to pick the
                            ' group-chat paths.
                            Dim isChatroomTemp As Boolean = False

                            Dim frmChat As ChatMaster = Nothing
                            If Not isChatRoom AndAlso iq.From IsNot Nothing Then
                                ' Either side carrying "conference." makes this a group chat. The
                                ' room is taken from the side that carries it, and the resource
                                ' becomes the sender's nickname.
                                If iq.From.ToString().Contains("conference.") OrElse iq.To.ToString().Contains("conference.") Then
                                    isChatroomTemp = True
                                    If iq.From.ToString().Contains("conference.") Then
                                        from = iq.From.Bare
                                        ' An address without a resource gives an empty nickname.
                                        fromname = IIf(iq.From.HasResource, iq.From.Resource, "")
                                    Else
                                        from = iq.To.Bare
                                        fromname = IIf(iq.To.HasResource, iq.To.Resource, "")
                                    End If
                                    ' A file posted under this user's own nickname is only echoed
                                    ' into the local window; no transfer is started.
                                    If fromname = ExClient.Client.DisplayName Then
                                        AppendFileHtml(iq, from, fromname, True, isChatRoom)
                                        Exit Sub
                                    End If
                                    If ICHAT_TABS.IsGroupChatFormExsits(from) Then
                                        frmChat = ICHAT_TABS.GetGroupChatForm(from)
                                    End If
                                    ' With no open group window, and when not requested from the
                                    ' view log, the file is registered in the background, handled
                                    ' by a new or queued task, or routed via ExitLoop.
                                    If frmChat Is Nothing AndAlso Not isViewLogSource Then
                                        ' Offline group files only mark the group as having news.
                                        ' A user log entry is written when CHATLOG_SAVE is false,
                                        ' then processing resumes at ExitLoop.
                                        If isOffline Then
                                            NewGroupChatHelper.AddGroup(from)
                                            If Not CHATLOG_SAVE AndAlso Not isChatRoom Then
                                                ChatLogHelper.AddUserLog(ParseFileMessageIQ(iq))
                                            End If
                                            GoTo ExitLoop
                                        End If
                                        ' First arrival for this room: nothing is queued for it
                                        ' yet.
                                        If Not ToDoTask.CheckTaskExists(from) Then
                                            Dim singlechat As Boolean = iq.HasAttribute("rssinglechat")
                                            ' For an rssinglechat file, the sender's resource is
                                            ' passed to CreatGroupChat as the single-chat partner.
                                            If singlechat Then singleChatFrom = iq.From.Resource

                                            Dim snooze As Boolean = CollectionHelper.CheckSnoozeExists(from)
                                            ' If notifications are off for this group or the group
                                            ' is snoozed, the file is accepted without opening a
                                            ' window. Only the recent-tab row is updated, with
                                            ' text such as "sender:  report.pdf" (two spaces after
                                            ' the colon).
                                            If Not OMLOGDB.GetGroupChatNotificationByKey(from) OrElse snooze Then
                                                e = ICHAT_TABS.GetExtendsArg(frmChat, from)
                                                ' The unread marker is set before Init so it is part
                                                ' of the IQ handed to the FileTransfer.
                                                If snooze Then iq.SetAttribute("unread", "1")
                                                Dim groupFile As New FileTransfer()
                                                groupFile.Init(iq)
                                                groupFile.Acceptfile()
                                                frmUsers.ChangeRecentTabUserGrid(from, Not snooze, String.Format("{0}:  {1}", fromname, groupFile.FileName), isChatroomTemp, isChatRoom, False, False, fromname, False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
                                                Exit Sub
                                            End If
                                            ' Otherwise a group chat window is created for the
                                            ' room and routing continues at ExitLoop.
                                            frmMain.CreatGroupChat(New Jid(from), True, False, "", False, singleChatFrom, singlechat)
                                            GoTo ExitLoop
                                        End If
                                        ' A task already exists for this room, so this stanza
                                        ' joins it and the queue is run in arrival order.
                                        ToDoTask.Add(xClient, from, iq, False, False, 0)
                                        ToDoTask.DoTask(from)
                                        Exit Sub
                                    End If
                                    ' A window already exists, or the request came from the view
                                    ' log, so the sender resolution below is skipped and `from`
                                    ' and `fromname` keep the values set above.
                                    GoTo ExitLoop
                                End If
                            End If

                            If isChatRoom Then
                                ' Chatroom senders are identified by the numeric user id in the
                                ' JID resource.
                                Dim u As User = UserCollection.GetUser(CInt(UserID(iq.From.Resource)))
                                ' For downloads, the user part of From is tried as the id.
                                ' TryParse leaves 0 when parsing fails, so the lookup then uses id
                                ' 0.
                                If u Is Nothing AndAlso iq.HasAttribute("downloadfile") Then
                                    Dim uId As Long
                                    Long.TryParse(iq.From.User, uId)
                                    u = UserCollection.GetUser(CInt(uId))
                                End If
                                ' Name fallback order: known user name, then the fdname attribute,
                                ' then the raw resource.
                                If Not u Is Nothing Then
                                    fromname = u.Name
                                ElseIf iq.HasAttribute("fdname") Then
                                    fromname = iq.GetAttribute("fdname")
                                Else
                                    fromname = iq.From.Resource
                                End If
                                from = iq.From.Bare

                                ' This user's own chatroom upload is echoed locally instead of
                                ' downloaded, unless it is an explicit download request.
                                If UserID(iq.From.Resource).Equals(CLng(ExClient.Client.UserId)) AndAlso Not iq.HasAttribute("downloadfile") Then
                                    AppendFileHtml(iq, iq.From.Bare, ExClient.Client.DisplayName, True, True)
                                    Exit Sub
                                ElseIf isOffline Then
                                    NewMessageChatroomHelper.AddChatroom(iq.From.Bare)
                                End If
                            Else
                                ' One-to-one: `fromname` is set only when the sender is a known
                                ' user; otherwise it keeps no value here.
                                from = iq.From.Bare
                                Dim u As LUser = UserCollection.GetUser(CInt(UserID(from)))
                                If Not u Is Nothing Then fromname = u.Name

                                ' A file sent by this same account from another session to someone
                                ' else is shown in the recipient's window and not downloaded.
                                ' Silent mode skips the echo and continues, and so does a file
                                ' sent to self.
                                If UserID(iq.From).Equals(CLng(ExClient.Client.UserId)) Then
                                    If Not UserID(iq.To).Equals(CLng(ExClient.Client.UserId)) AndAlso Not isSilentMode Then
                                        Dim toUser As LUser = UserCollection.GetUser(CInt(UserID(iq.To)))
                                        AppendFileHtml(iq, iq.To.Bare, If(toUser Is Nothing, iq.To.User, toUser.Name), False, False)
                                        Exit Sub
                                    End If
                                End If
                            End If

' Shared continuation point for the group-chat branches above, so they skip the chatroom and
' one-to-one sender resolution.
ExitLoop:

                            ' For visible, online files, the matching window is looked up: the
                            ' group form for rooms, otherwise the one-to-one form keyed by the
                            ' bare sender.
                            If Not isSilentMode AndAlso Not isOffline Then
                                If isChatRoom OrElse isChatroomTemp Then
                                    If ICHAT_TABS.IsGroupChatFormExsits(iq.From.Bare) Then
                                        frmChat = ICHAT_TABS.GetGroupChatForm(iq.From.Bare)
                                    End If
                                Else
                                    If ICHAT_TABS.IsChatFormExsits(iq.From.Bare) Then
                                        frmChat = ICHAT_TABS.GetChatForm(iq.From.Bare)
                                    End If
                                End If

                                If Not (frmChat Is Nothing OrElse frmChat.IsLoaded) AndAlso Not iq.HasAttribute("todotask") Then
                                    ToDoTask.Add(xClient, String.Format("FILE_{0}", iq.From.Bare), iq, False, False, 0)
                                    Exit Sub
                                End If
                            End If

                            ' orghash, when present, replaces hash as the file identity used for
                            ' the offline list and the view-log lookup.
                            Dim fileHash As String = iq.GetAttribute("hash")
                            If iq.HasAttribute("orghash") Then fileHash = iq.GetAttribute("orghash")

                            ' Offline file hashes are collected in OFFLINE_FILE_LIST.
                            If isOffline Then OFFLINE_FILE_LIST.Add(fileHash)

                            Dim fs As New FileTransfer
                            ' The transfer receives handlers for updates, calendar elements, logs,
                            ' offline files and profiles; FileTransfer decides which one runs for
                            ' this payload.
                            fs.Init(iq, AddressOf AutoUpdateClient.Update, AddressOf MessageGrabber.OnElement, AddressOf DownloadLogsHelper.ProcessDownloadLogs, AddressOf DownloadOfflineFileHelper.ProcessDownloadOfflineFile, _
                                    AddressOf DownloadProfileHelper.ProcessDownloadProfile, AddressOf RoomProfileHelper.ProcessDownloadProfile)

                            If fs.IsDownloadLogs Then
                                ' The worker is created and not stored here; any work it does
                                ' starts from its constructor.
                                Dim downloadLogsFileWorker As New DownloadLogsFileWorker(fs)
                            End If

                            ' Drive files get a DriveFileWorker. It is bound to the view log when
                            ' the message id is already known there, and to the chat window
                            ' otherwise. Stanzas with a pluginid get no worker, and drive files
                            ' always end here.
                            If fs.IsDriveFile Then
                                If Not iq.HasAttribute("pluginid") Then
                                    If ViewLogDownloadFileHelper.CheckFileExists(fs.MessageID) Then
                                        Dim viewLogFileworker As New DriveFileWorker(fs, frmViewLog)
                                    Else
                                        Dim fileWorker As New DriveFileWorker(fs, frmChat)
                                    End If
                                End If
                                Exit Sub
                            End If

                            ' The timestamp defaults to the current local time. A dt attribute is
                            ' parsed as UTC and converted to local time.
                            Dim _date As DateTime = Now
                            If iq.HasAttribute("dt") Then _date = StringHelper.UTCFormatDate(iq.GetAttribute("dt")).ToLocalTime

                            ' The view log requested this file. The sender name is read from the
                            ' log database, keyed by the message id (messageid when rid is
                            ' present, otherwise SaveHash) and the date, with the user collection
                            ' as fallback, and the view log gets the file.
                            If ViewLogDownloadFileHelper.CheckFileExists(fileHash) Then
                                Dim msgID As String = fs.SaveHash
                                If iq.HasAttribute("rid") AndAlso iq.HasAttribute("messageid") Then msgID = iq.GetAttribute("messageid")
                                fromname = OMLOGDB.GetFromName(msgID, _date)
                                If String.IsNullOrEmpty(fromname) Then fromname = UserCollection.GetUser(CInt(UserID(fs._from))).Name
                                Dim viewLogFileworker As New ViewLogFileWorker(frmViewLog, fs, from, fromname, False, _date)
                                Exit Sub
                            ElseIf iq.HasAttribute("usersasfile") Then
                                frmMain.AddUsersFileHandler(fs)
                            End If

                            ' Silent transfers stop here. Offline files continue only when a
                            ' one-to-one window for `from` is already open.
                            If fs.SilentMode Then Exit Sub
                            If isOffline AndAlso Not ICHAT_TABS.IsChatFormExsits(from) Then Exit Sub

                            ' Bare JID of the sender as resolved by FileTransfer, used as the key
                            ' for one-to-one windows.
                            Dim _fromB As String = fs._from.Bare

                            If isChatRoom Then
                                from = iq.From.Bare
                                ' chatroomkey, when present, replaces the From address as the room
                                ' key.
                                If iq.HasAttribute("chatroomkey") Then from = iq.GetAttribute("chatroomkey")
                                If ICHAT_TABS.IsGroupChatFormExsits(from) Then
                                    frmChat = ICHAT_TABS.GetGroupChatForm(from)
                                End If
                                Dim snooze As Boolean = CollectionHelper.CheckSnoozeExists(from)
                                If frmChat Is Nothing Then
                                    ' With no window, the room stays closed if notifications are
                                    ' off, the room is snoozed, or the log search has not
                                    ' finished. The file is accepted in the background, the
                                    ' recent-tab row is updated, and offline rooms are flagged.
                                    If Not OMDB.GetChatRoomNotificationByRoomKey(from) OrElse snooze OrElse Not END_SEARCH_LOG Then
                                        If Not fs.SilentMode Then
                                            If snooze Then
                                                fs.SnoozeUnread = True
                                            End If
                                            fs.Acceptfile()
                                            frmUsers.ChangeRecentTabUserGrid(from, Not snooze, String.Format("{0}:  {1}", fromname, fs.FileName), isChatroomTemp, isChatRoom, False, False, fromname, False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
                                        End If

                                        If isOffline Then NewMessageChatroomHelper.AddChatroom(from)
                                        Exit Sub
                                    End If
                                End If

                                ' Download requests take the room key from chatroomkey again
                                ' before the form is opened or looked up.
                                If isDownloadFile Then from = iq.GetAttribute("chatroomkey")

                                ' The room form is created from an empty chat message addressed to
                                ' the sender resource, then fetched back to get its chat
                                ' arguments.
                                If frmChat Is Nothing Then
                                    Dim msg As New protocol.client.Message
                                    msg.Type = MessageType.chat
                                    msg.To = New Jid(fs._from.Resource)
                                    msg.Body = String.Empty
                                    ChatRoom.CreateChatRoomForm(from, msg, False)
                                    frmChat = ICHAT_TABS.GetGroupChatForm(from)
                                    e = ICHAT_TABS.GetExtendsArg(frmChat, from)
                                Else
                                    e = ICHAT_TABS.GetExtendsArg(frmChat, from)

                                    ' An existing room window expands the chat panel in the
                                    ' default view. When the client is active it flashes the
                                    ' window, unless notifications are off, snoozed or paused.
                                    If DEFAULTVIEW Then frmMain.ExpandChatPanel()

                                    If xClient.IsActive Then
                                        If e.IsNotification AndAlso Not e.IsSnooze AndAlso Not IS_PAUSE_NOTIFY Then
                                            FlashWin.Flash(frmChat.Handle, FlashWin.FLASH_COUNT)
                                        End If
                                    End If
                                End If

                                ' Binds the transfer to the room window so its progress shows
                                ' there.
                                Dim fileWorker As New FileWorker(frmChat, e, fs, fromname, False, _date)
                            Else
                                ' Conference-address chats are only attached when the group form
                                ' exists; otherwise no worker is created.
                                If isChatroomTemp Then
                                    frmChat = ICHAT_TABS.GetGroupChatForm(from)
                                    If Not frmChat Is Nothing Then
                                        e = ICHAT_TABS.GetExtendsArg(frmChat, from)

                                        ' The panel is not expanded for snoozed groups.
                                        If DEFAULTVIEW AndAlso Not CollectionHelper.CheckSnoozeExists(from) Then frmMain.ExpandChatPanel()

                                        Dim fileWorker As New FileWorker(frmChat, e, fs, fromname, False, _date)
                                    End If
                                Else
                                    ' No one-to-one window is open. An unknown sender makes the
                                    ' transfer close and the stanza be queued under its From JID;
                                    ' the vcard-result branch below runs DoTask for the sender's
                                    ' full and bare JID.
                                    If Not ICHAT_TABS.IsChatFormExsits(_fromB) Then
                                        Dim u As LUser = UserCollection.GetUser(CInt(UserID(fs._from)))

                                        If u Is Nothing Then
                                            fs.CloseFile(True)
                                            fs = Nothing
                                            ToDoTask.Add(xClient, iq.From, iq, True)
                                            Exit Sub
                                        End If

                                        Dim snooze As Boolean = CollectionHelper.CheckSnoozeExists(_fromB)
                                        ' Snoozed senders get a background accept and a recent-tab
                                        ' row instead of a new window.
                                        If frmChat Is Nothing AndAlso snooze Then
                                            If Not fs.SilentMode Then
                                                fs.Acceptfile()
                                                frmUsers.ChangeRecentTabUserGrid(from, Not snooze, String.Format("{0}:  {1}", u.Name, fs.FileName), False, False, False, False, u.Name, False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
                                            End If
                                            Exit Sub
                                        End If

                                        ' Otherwise a chat window is opened with an empty message
                                        ' to the user, and the transfer is bound to it under the
                                        ' user's name.
                                        Dim msg As New protocol.client.Message
                                        msg.Type = MessageType.chat
                                        msg.To = u.JKey
                                        msg.Body = String.Empty
                                        frmChat = ICHAT_TABS.OpenChatWindow(u, msg, False, False, False, False, False, False, False)
                                        e = ICHAT_TABS.GetExtendsArg(frmChat, _fromB)
                                        fromname = u.Name
                                        Dim fileWorker As New FileWorker(frmChat, e, fs, u.Name, False, _date)
                                    Else
                                        frmChat = ICHAT_TABS.GetChatForm(_fromB)

                                        If DEFAULTVIEW Then frmMain.ExpandChatPanel()
                                        e = ICHAT_TABS.GetExtendsArg(frmChat, _fromB)

                                        ' Same name lookup as the view-log path: message id (or
                                        ' SaveHash) plus date in the log database, with the user
                                        ' collection as fallback.
                                        Dim msgID As String = fs.SaveHash
                                        If iq.HasAttribute("rid") AndAlso iq.HasAttribute("messageid") Then msgID = iq.GetAttribute("messageid")
                                        fromname = OMLOGDB.GetFromName(msgID, _date)
                                        If String.IsNullOrEmpty(fromname) Then fromname = UserCollection.GetUser(CInt(UserID(fs._from))).Name
                                        Dim fileWorker As New FileWorker(frmChat, e, fs, fromname, False, _date)
                                    End If
                                End If
                            End If


                            ' Explicit download and retry requests update no recent tab and raise
                            ' no notification.
                            If isDownloadFile OrElse isRetryFile Then Exit Sub

                            If Not frmChat Is Nothing Then
                                ' The recent-tab entry for the sender is refreshed with the file
                                ' name when tabs exist.
                                If ICHAT_TABS.IsTabExists Then UpdateFileInRecentTab(e, fs._from.BareJid, _
                                                                                        _file.Name.ToString(), fromname, isChatroomTemp)

                                If xClient.IsActive Then
                                    ' A notification is shown only when the chat window is not the
                                    ' active window or its chat key is not the active tab.
                                    If frmChat Is Nothing OrElse Not WinMod.IsActiveWindow(frmChat.Handle) OrElse Not ICHAT_TABS.IsActiveChatKey(e) Then
                                        ' It is also suppressed when bottom notifications and the
                                        ' default view are on and the main window is active, since
                                        ' the chat is then already in view.
                                        If Not MSG_NOTIFY_BOTTOM OrElse Not DEFAULTVIEW OrElse Not WinMod.IsActiveWindow(frmMain.Handle) Then
                                            If e.IsNotification AndAlso Not e.IsSnooze AndAlso Not IS_PAUSE_NOTIFY Then
                                                ' The notification text has the same "name:  file"
                                                ' form as the recent-tab rows.
                                                ShowMessageNotification(String.Format("{0}:  {1}", fromname, _file.Name.ToString()), _fromB, frmChat, Nothing, False, "", "", False, "", False)
                                                ' The window state is changed only together with the
                                                ' notification, so muted or snoozed chats keep their
                                                ' state.
                                                frmChat.ChangeChatWindowState(e, Nothing)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            ElseIf iq.SelectSingleElement(Of protocol.iq.Pubsub)() Is Nothing Then
                ' A vcard get is answered by sending user and system information; a result updates
                ' local data.
                If iq.SelectSingleElement(Of protocol.iq.Vcard)() IsNot Nothing Then
                    If iq.Type = IqType.get Then
                        ThreadSendUserAndSystemInformation()
                    ElseIf iq.Type = IqType.result Then
                        Dim vcardIQ As New protocol.iq.VcardIq(iq)
                        Dim uId As Integer = CInt(UserID(iq.From.ToString()))
                        Dim u As LUser = UserCollection.GetUser(uId)
                        ' Unknown user or empty name: the vcard is treated as roster data. An err
                        ' attribute instead drops the tasks queued for this sender and the
                        ' delegate task for this IQ id, answering the plugin if one asked.
                        If u Is Nothing OrElse String.IsNullOrEmpty(u.Name) Then
                            If iq.HasAttribute("err") Then
                                ToDoTask.Remove(iq.From.ToString())
                                ToDoDelegateArgTask.Remove(iq.Id)

                                If iq.HasAttribute("pluginid") Then SendResponseToFilterUserPlugin(iq)
                                Exit Sub
                            End If
                            ' Roster item is built from the nickname and JID. GROUPNAME and
                            ' PHOTOKEY supply values, and USERSTATUS counts by its presence alone.
                            Dim ri As New protocol.iq.RosterItem
                            ri.Name = vcardIQ.Vcard.Nickname
                            ri.Jid = iq.From

                            Dim groupName As String = String.Empty
                            Dim photoKey As String = String.Empty
                            Dim bUserStatus As Boolean = False
                            For Each node As Node In vcardIQ.Vcard.ChildNodes
                                Dim el As Element = TryCast(node, Element)
                                If Not el Is Nothing Then
                                    Select Case el.TagName
                                        Case "GROUPNAME"
                                            groupName = el.Value
                                        Case "PHOTOKEY"
                                            photoKey = el.Value
                                        Case "USERSTATUS"
                                            bUserStatus = True
                                    End Select
                                End If
                            Next
                            If Not String.IsNullOrEmpty(groupName) Then ri.AddGroup(groupName)

                            ' The second argument is True when the user existed but had no name.
                            ProcessRoster(xClient, ri, IIf(u Is Nothing, False, True), True, True)

                            ' The user is read again because ProcessRoster may have just added
                            ' them.
                            u = UserCollection.GetUser(uId)
                            If Not u Is Nothing Then
                                If bUserStatus Then u.UserStatus = UserStatus.unknowuserstatus
                            End If

                            ' The photo key is stored, then work queued under either form of the
                            ' sender's JID is replayed now that the user is known.
                            UpdatePhotoToDB(CLng(uId), photoKey)
                            ToDoTask.DoTask(iq.From.ToString())
                            ToDoTask.DoTask(iq.From.Bare)

                            ' A delegate task keyed by the IQ id receives a message carrying that
                            ' id and the user's JID.
                            If Not String.IsNullOrEmpty(iq.Id) AndAlso Not u Is Nothing Then
                                Dim key As String = iq.Id
                                Dim msg As New protocol.client.Message()
                                msg.Id = iq.Id
                                msg.From = u.JKey

                                ToDoDelegateArgTask.DoTask(key, msg)
                            End If
                        ElseIf Not u Is Nothing Then
                            ' Known user: the recognised tags fill profile fields. TITLE is passed
                            ' to the read-info event and the save instead of being stored on the
                            ' user.
                            Dim getValue As Boolean = False
                            Dim uDisplayName As String = String.Empty

                            For Each node As Node In vcardIQ.Vcard.ChildNodes
                                Dim el As Element = TryCast(node, Element)
                                If Not el Is Nothing Then
                                    Select Case el.TagName
                                        Case "GENDER"
                                            u.Gender = el.Value
                                            getValue = True
                                        Case "EMAIL"
                                            u.Email = el.Value
                                            getValue = True
                                        Case "MOBILE_PHONE"
                                            u.Phone = el.Value
                                            getValue = True
                                        Case "TITLE"
                                            uDisplayName = el.Value
                                            getValue = True
                                        Case "USERNAME"
                                            u.SystemUserName = el.Value
                                            getValue = True
                                        Case "HOSTNAME"
                                            u.HostName = el.Value
                                            getValue = True
                                        Case "HOSTIP"
                                            u.HostIP = el.Value
                                            getValue = True
                                        Case "HOSTIP4"
                                            u.HostIP4 = el.Value
                                            getValue = True
                                        Case "PHOTOKEY"
                                            u.PhotoKey = el.Value
                                            getValue = True
                                    End Select
                                End If
                            Next

                            ' Only when at least one recognised tag was present is the user marked
                            ' as read and the event raised.
                            If getValue Then
                                u.IsReadInfo = True
                                u.RaiseEvent_OnReadInfo(uDisplayName)
                            End If

                            ' The user's own vcard is also persisted as the current user's
                            ' information.
                            If u.UserId = ExClient.Client().UserId Then
                                SaveCurrentUserInfo(u, uDisplayName)
                            End If
                            ToDoTask.DoTask(iq.From.ToString())
                            ToDoTask.DoTask(iq.From.Bare)
                        End If
                        If Not vcardIQ.Vcard.Photo Is Nothing Then
                            ' A photo with no stated format is saved as BMP.
                            Dim imageFormat As Imaging.ImageFormat = vcardIQ.Vcard.Photo.ImageFormat
                            If imageFormat Is Nothing Then imageFormat = System.Drawing.Imaging.ImageFormat.Bmp
                            Dim drPhoto As OM.OMDB.DTO.Photo = OMDB.GetPhoto(CLng(uId))

                            Dim _letterKey As String

                            ' A first photo gets a new key "U<id>" plus a ten-digit
                            ' month-day-hour-minute-second suffix, for example "U42" followed by
                            ' ten digits for user 42. hh is the 12-hour clock, so the same clock
                            ' reading in the morning and afternoon gives the same suffix.
                            If drPhoto Is Nothing Then
                                _letterKey = String.Format("U{0}{1}", uId, Now.ToString("MMddhhmmss", Globalization.CultureInfo.InvariantCulture))
                            Else
                                ' An existing photo keeps its file name as key unless the user's
                                ' PhotoKey differs; then the old file is deleted and the user's
                                ' key is used.
                                _letterKey = IO.Path.GetFileName(drPhoto.PhotoKey)
                                If Not u Is Nothing AndAlso Not _letterKey.Equals(u.PhotoKey) Then
                                    DeleteUserPhoto(_letterKey)
                                    _letterKey = IO.Path.GetFileName(u.PhotoKey)
                                End If
                            End If

                            ' Any file under the chosen key is removed before the new image is
                            ' written there.
                            DeleteUserPhoto(_letterKey)

                            Dim fPath As String = IO.Path.Combine(PROFILE_PATH, _letterKey)

                            Try
                                If Not vcardIQ.Vcard.Photo.Image Is Nothing Then
                                    ' The image is saved under PROFILE_PATH and copied over the
                                    ' large-profile file; failures of that copy are ignored.
                                    vcardIQ.Vcard.Photo.Image.Save(fPath, imageFormat)

                                    Try
                                        Dim fPathBig As String = GetProfileBigPath(_letterKey)

                                        OM.Common.Func.DeleteFile(fPathBig)

                                        IO.File.Copy(fPath, fPathBig, True)
                                    Catch
                                    End Try
                                Else
                                    ' A vcard photo without image data clears the key and removes
                                    ' the user's letter image.
                                    _letterKey = String.Empty
                                    LetterImage.DeleteLetterImage(u.PhotoLetterKey)
                                End If

                                ' Resize and save errors are swallowed so the database and UI
                                ' updates below still run.
                                CheckProfileImageAndResize(fPath)
                            Catch ex As Exception

                            End Try

                            ' The database record stores the key and the format's name.
                            AddPhotoToDB(uId, _letterKey, imageFormat.ToString)

                            ' The list and recent grid are refreshed with the image loaded for the
                            ' new key.
                            Dim uImage As Image = GetUserPhotofromkey(_letterKey, uId)
                            frmUsers.SetUserPhoto(uId, uImage)
                            frmUsers.ChangePhotoInRecentGrid(u)

                        End If

                        ' Plugin requests get a response after either vcard path.
                        If iq.HasAttribute("pluginid") Then SendResponseToFilterUserPlugin(iq)

                    End If
                ElseIf iq.Type = IqType.error Then
                    ' An error IQ is matched to its pending transfer by the filekey attribute, or
                    ' else by a hash of id, From and To, looked up in Util.FileForms.
                    Dim fileKey As String = iq.GetAttribute("filekey")
                    If String.IsNullOrEmpty(fileKey) Then
                        fileKey = OM.Client.Func.BuildHash(iq.Id, iq.From, iq.To)
                    End If
                    Dim fs As FileTransfer = CType(Util.FileForms.Item(fileKey), FileTransfer)
                    If Not fs Is Nothing Then
                        ' Code 404 marks no devices found and 405 marks the file as too large,
                        ' both keeping the server message; any other code counts as cancelled. In
                        ' every case the transfer is closed.
                        If CInt(iq.Error.Code) = 404 Then
                            fs.NoDevicesFound = True
                            fs.ErrorMessage = iq.Error.Message
                        ElseIf CInt(iq.Error.Code) = 405 Then
                            fs.LargerFile = True
                            fs.ErrorMessage = iq.Error.Message
                        Else
                            fs.Cancelled = True
                        End If

                        fs.CloseFile(True)
                    End If
                ElseIf Not iq.Query Is Nothing AndAlso iq.Query.Namespace = "http://jabber.org/protocol/muc#owner" Then
                    ChatRoom.CreateChatRoom(iq)
                Else

                    Dim query As Element = iq.Query

                    If Not query Is Nothing Then
                        ' Types are matched exactly, so subclasses of these query types are not
                        ' handled.
                        If query.GetType().Equals(GetType(protocol.iq.Version)) Then
                            Dim q As protocol.iq.Version = TryCast(query, protocol.iq.Version)
                            If iq.Type = IqType.get Then
                                ' The version query is answered in place: Swap exchanges the
                                ' addresses, the type becomes result, and fixed client name and
                                ' version plus the OS string are sent.
                                iq.Swap()
                                iq.Type = IqType.result
                                q.Name = "OMClient"
                                q.Ver = "0.5"
                                q.Os = Environment.OSVersion.ToString()

                                xClient.Send(iq)
                            End If
                        ElseIf query.GetType().Equals(GetType(protocol.advanced.ByteStream)) Then
                            ' A byte-stream query without a Sid is ignored.
                            If Not (TryCast(iq.Query, ByteStream)).Sid Is Nothing Then
                                If iq.HasAttribute("received") Then
                                    ' A stanza already marked "0" goes to CheckFileByteStream; any
                                    ' other marker value is ignored.
                                    If iq.GetAttribute("received") = "0" Then
                                        CheckFileByteStream(iq)
                                    End If
                                Else
                                    iq.RemoveAttribute("received")
                                    ' On first arrival the stanza is marked "0" and queued under
                                    ' "BYTESTREAM", and DoTaskFileByteStream is registered as an
                                    ' interval task with interval 3.
                                    iq.SetAttribute("received", "0") 'Not Recieved

                                    ToDoTask.Add(ExClient.Client, "BYTESTREAM", iq, False, False, 0)
                                    ToDoIntervalTask.Add("BYTESTREAM", AddressOf DoTaskFileByteStream, 3)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Failures are logged with the full IQ text when available. While the log search has
            ' not finished, a view-log request is sent again.
            If Not iq Is Nothing Then
                OM.Common.Func.LogData("ProcessIQ-" & iq.ToString(), ex)
                If Not END_SEARCH_LOG Then RequestViewLog()
            Else
                OM.Common.Func.LogData("ProcessIQ", ex)
            End If
        End Try
    End Sub

End Class
