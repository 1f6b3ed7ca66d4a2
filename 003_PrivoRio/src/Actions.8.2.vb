' Turns read receipts and acknowledgement notices from the chat server into local log-database
' updates, and asks the server for the central (offline) message log. It also converts between
' stored log rows and Message objects, and saves incoming and outgoing messages. The save path
' runs SaveLog, then ParseMessageLog, then either SaveLogDetail or an edit or delete call. When an
' edit's original row is not found yet, the edit is parked under the "EDITEDMESSAGE" task and
' ReSaveEditLog replays it later. The acknowledgement and read handlers share UNREAD_MESSAGE_IDS
' and schedule the "RECENTTAB" interval task, which runs LoadRecentTab to refresh the recent-users
' view.
Imports System.Threading
Imports OM.ChatCommands
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.User
Imports OM.Client

Partial Friend NotInheritable Class Actions

    ''' <summary>
    ''' The body holds comma-separated records, each split on "|": field 0 is the message id, field
    ''' 1 the read date, field 2 the reader's user id, and an optional field 4 is table data. For
    ''' example, a record "42|&lt;date&gt;|7" gives MessageID "42" and UserID 7. The display name is
    ''' user 7's name if that user is known, and TableName stays empty because there is no fifth
    ''' field.
    ''' </summary>
    Public Shared Sub ProcessAcknowledgementMessage(ByVal m As Message)
        Try
            Dim singleChatAck As New List(Of LastSingleChatAckLog)
            Dim displayName As String
            Dim u As LUser
            Dim userId As Long
            Dim tableName As String

            Dim ackStrings As String() = m.Body.Split(","c)
            For Each ackStr As String In ackStrings
                ' A trailing comma leaves an empty piece, and this check skips it.
                If Not String.IsNullOrEmpty(ackStr) Then
                    Dim strings As String() = ackStr.Split("|"c)
                    displayName = String.Empty
                    userId = 0L
                    tableName = String.Empty

                    If Not String.IsNullOrEmpty(strings(2)) Then
                        ' If the id does not parse, userId stays 0 and the lookup below runs with
                        ' 0.
                        Long.TryParse(strings(2), userId)
                        u = UserCollection.GetUser(userId)
                        If u IsNot Nothing Then
                            displayName = u.Name
                        End If
                    End If

                    ' The table field is optional, so it is read only when at least five pipe
                    ' fields are present.
                    If strings.Length > 4 Then
                        tableName = DownloadLogsHelper.ReadReplaceData(strings(4))
                    End If

                    singleChatAck.Add(New LastSingleChatAckLog With {
                        .MessageID = strings(0),
                        .ReadDate = ToDateTime(strings(1)),
                        .DisplayName = displayName,
                        .UserID = userId,
                        .TableName = tableName
                    })
                End If
            Next

            If singleChatAck.Count > 0 Then
                ' The sort is by MessageID as text and then by ReadDate, so "10" sorts before "9".
                ' The database update gets the rows in that order.
                singleChatAck = singleChatAck.OrderBy(Function(r) r.MessageID).ThenBy(Function(r) r.ReadDate).ToList()
                OMLOGDB.UpdateSingleChatAcknowledgedUsers(singleChatAck)
                ' The acknowledgement view is reloaded only when at least one row was written.
                AckActions.LoadAcknowledgementMessages()
            End If

            ' The recent tab refresh is scheduled whether or not any record was parsed.
            ToDoIntervalTask.Add("RECENTTAB", AddressOf LoadRecentTab, 5)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on the notice kind: a "chatroom" attribute goes to the room handler, and rmtype
    ''' "GA" goes to the group-chat handler. All other kinds are handled here as single-chat reads.
    ''' Both early exits, and the "A" exit below, leave the Try before SaveMessageUpdatedDate runs.
    ''' </summary>
    Private Shared Sub UpdateReadMessages(ByVal m As Message)
        Try
            If m.HasAttribute("chatroom") Then
                ChatRoom.UpdateReadMessages(m)
                Exit Sub
            Else
                Dim readMsgType As String = m.GetAttribute("rmtype")
                If readMsgType = "GA" Then
                    ChatRoom.UpdateGroupChatReadMessages(m)
                    Exit Sub
                Else
                    ' The shared list is created on first use and keeps growing across calls.
                    ' RequestCentralLog clears it through ClearUnreadMessageIDs.
                    If UNREAD_MESSAGE_IDS Is Nothing Then
                        UNREAD_MESSAGE_IDS = New List(Of String)()
                    End If

                    Dim sendAcknowledgement As Boolean = False

                    ' The body is processed only when matched="1". Otherwise the only work left is
                    ' the "R" window opening and saving the updated date.
                    If m.HasAttribute("matched") AndAlso m.GetAttribute("matched") = "1" Then
                        sendAcknowledgement = True
                    ElseIf readMsgType = "R" Then

                    End If

                    If sendAcknowledgement Then
                        If Not String.IsNullOrEmpty(m.Body) Then
                            ' A missing rmtype is treated as "S", and that value is also what the
                            ' later "R" check sees.
                            If String.IsNullOrEmpty(readMsgType) Then
                                readMsgType = "S"
                            End If

                            Dim abc As String() = m.Body.Split(","c)
                            Dim abcList As List(Of String) = abc.ToList()

                            ' "R" marks a receiver acknowledgement. Ids already held in
                            ' AckUnreadMessageCollection are dropped from the database update and
                            ' are not added to the shared unread list.
                            Dim receiverAcknowledgement As Boolean = (readMsgType = "R")

                            ' Type "A" is handed off to UpdateAcknowledgementMessages before any
                            ' id is collected.
                            If (readMsgType = "A") Then
                                UpdateAcknowledgementMessages(m)
                                Exit Sub
                            End If

                            For Each msgStr As String In abc
                                If Not String.IsNullOrEmpty(msgStr.Trim()) Then
                                    ' Only the first pipe field, the message id, is checked and
                                    ' collected, while the whole entry stays in the list sent to
                                    ' the database.
                                    Dim strings As String() = msgStr.Split("|"c)
                                    If receiverAcknowledgement AndAlso AckUnreadMessageCollection.CheckMessageExists(strings(0)) Then
                                        ' List.Remove drops the first equal string. For example,
                                        ' with body "a|x,b|y" where "a" is already known, abcList
                                        ' becomes ["b|y"].
                                        abcList.Remove(msgStr)
                                    Else
                                        UNREAD_MESSAGE_IDS.Add(strings(0))
                                    End If
                                End If
                            Next

                            ' For sent-side reads, open chat tabs receive the whole accumulated id
                            ' list, not just the ids from this message.
                            If readMsgType = "S" AndAlso ChatForms.Count > 0 Then
                                ICHAT_TABS.UpdateUnreadMessageToAllChats(UNREAD_MESSAGE_IDS)
                            End If

                            ' The array is replaced only when something was removed, so a non-"R"
                            ' update always uses the original entries.
                            If receiverAcknowledgement AndAlso abcList.Count <> abc.Count Then
                                abc = abcList.ToArray()
                            End If

                            ' The full pipe-delimited entries go to the database together with the
                            ' read type.
                            OMLOGDB.UpdateUnreadMessages(abc, readMsgType)
                            ToDoIntervalTask.Add("RECENTTAB", AddressOf LoadRecentTab, 5)
                        End If
                    End If
                End If

                ' For "R", chat windows open for every id in the shared list, including ids
                ' gathered by earlier calls and those gathered even when matched was not "1".
                If readMsgType = "R" Then
                    ChatLogHelper.OpenChatWindows(UNREAD_MESSAGE_IDS.ToArray(), Nothing)
                End If
            End If

            SaveMessageUpdatedDate()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When the recent tab is visible, the recent users are reloaded with an empty filter.
    ''' Otherwise only the tab's count is refreshed. Errors here are discarded without logging.
    ''' </summary>
    Public Shared Sub LoadRecentTab()
        Try
            If SHOW_RECENT_USERS Then
                If RECENT_TAB_SELECTED Then
                    frmUsers.ShowRecentUsers("")
                Else
                    frmUsers.SetRecentTabCount()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The UpdateClient flag "1" is used only once: it is cleared and saved before the version
    ''' request, so the next call does not request again. Without the flag, the queued "AUTOUPDATE"
    ''' task runs and the result is False.
    ''' </summary>
    Private Shared Function CheckAutoUpdateExists()
        Try
            Dim aUserSettings As UpdateClientOptions = UserSettings.GetUpdateClientOptions()

            If aUserSettings.UpdateClient.Equals("1") Then
                aUserSettings.UpdateClient = String.Empty
                UserSettings.SetUpdateClientOptions(aUserSettings)
                AutoUpdateClient.RequestLatestVersion()
                Return True
            End If
            ToDoTask.DoTask("AUTOUPDATE")
            Return False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Sub RequestCentralLog(ByVal xClient As XMPPClient)
        Try
            ' The shared unread-id list is emptied before a fresh central log request, so read
            ' handling afterwards only sees ids that arrive from then on.
            ClearUnreadMessageIDs()
            RequestCentralLogOnly()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an offline-type request with mt=15 that tells the server where to resume. With
    ''' logging on, mid is the stored sync id if one exists. Otherwise mid is the first local
    ''' record's id, amid lists every local id, and tdt is the first record's date. With no local
    ''' records, mday=1 is sent instead. For example, no stored id and local ids [5,9] give mid=5,
    ''' amid="5,9" and tdt from record 0. With logging off, only offline=1 is sent.
    ''' </summary>
    Public Shared Sub RequestCentralLogOnly(Optional ByVal msgCountOnly As Boolean = False, Optional ByVal isSyncLog As Boolean = False)
        Try

            ' The chat log queue is prepared before the request goes out.
            ChatLogHelper.InitQueue()
            Dim msg As Message = New Message()

            Dim messageId As String = String.Empty

            messageId = OMDB.GetSettingsValue("LastSyncMessageID ", "", True)

            Dim reqLogDetails As RequestLogDetails() = ChatLogHelper.GetLastMessageID()

            msg.Type = MessageType.offline
            msg.From = ExClient.Client().MyJid

            msg.SetAttribute("mt", 15)
            If msgCountOnly Then
                msg.SetAttribute("mcnt", 1)
            End If
            If isSyncLog Then
                ' A sync-log request resets END_CHAT_LOG to False, and the server is told it is a
                ' sync through synclog=1.
                END_CHAT_LOG = False
                msg.SetAttribute("synclog", 1)
            End If

            If CHATLOG_SAVE Then

                ' With no local records, any stored sync id is thrown away and cleared, so the
                ' request falls through to mday=1 instead of resuming from an id with no local
                ' rows.
                If (reqLogDetails Is Nothing OrElse reqLogDetails.Count() = 0) Then
                    messageId = String.Empty
                    ClearLastSyncMessageID()
                End If

                If Not String.IsNullOrEmpty(messageId) Then
                    msg.SetAttribute("mid", messageId)
                ElseIf reqLogDetails IsNot Nothing AndAlso reqLogDetails.Count() > 0 Then
                    msg.SetAttribute("mid", reqLogDetails(0).MessageID)
                    msg.SetAttribute("amid", String.Join(",", reqLogDetails.Select(Function(log) log.MessageID).ToArray()))
                    msg.SetAttribute("tdt", StringHelper.UTCFormatDate(reqLogDetails(0).CreatedDate))
                Else
                    msg.SetAttribute("mday", 1)
                End If

                msg.SetAttribute("os", "win")
            Else
                msg.SetAttribute("offline", 1)
            End If

            ExClient.Client().Send(msg)

            ' After sending, the queued "Message2" task runs and the cached last message id is
            ' cleared.
            ToDoTask.DoTask("Message2")
            ChatLogHelper.ClearLastMessageID()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearOfflineMessageID()
        Try
            ' Only OFFLINE_FILE_LIST is emptied, and a list that was never created is left as
            ' Nothing.
            If OFFLINE_FILE_LIST IsNot Nothing Then
                OFFLINE_FILE_LIST.Clear()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub ThreadSaveLog(ByVal xClient As XMPPClient, ByVal msg As Message)
        Try
            ' SaveLog runs on a thread-pool thread with msg as the state object, so
            ' chkEditMessageInDb keeps its default of True.
            ThreadPool.QueueUserWorkItem(AddressOf SaveLog, msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds a Message from a stored row. Type "S" means this user sent it, so From is the own
    ''' JID and To is the other user's JKey; any other type reverses them. Only the id, body and
    ''' reply id are set. If the UserID is unknown, the lookup result is Nothing, the catch logs it,
    ''' and the function returns Nothing.
    ''' </summary>
    Public Shared Function ParseLogToMessage(ByVal uLog As UserLog) As Message
        Try
            If uLog Is Nothing Then
                Return Nothing
            End If

            Dim msg As New Message
            Dim u As LUser = UserCollection.GetUser(uLog.UserID)

            msg.Id = uLog.MessageID

            If uLog.Type = "S" Then
                msg.From = ExClient.Client().MyJid
                msg.To = u.JKey
            Else
                msg.From = u.JKey
                msg.To = ExClient.Client().MyJid
            End If


            msg.Body = uLog.Message

            If Not String.IsNullOrEmpty(uLog.ReplyMessageID) Then
                msg.SetAttribute("rid", uLog.ReplyMessageID)
            End If

            Return msg
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a SaveLogDetail from a chat, offline, survey or group-chat message. Attributes are
    ''' read first, then the type-specific block fills sender, receiver and names and calls
    ''' GetLogDetail. The shared post-processing then adjusts direction, file data, format, peer and
    ''' table name. A message without From, or a displayed receipt, yields Nothing.
    ''' </summary>
    Public Shared Function ParseMessageLog(ByVal msg As Message) As SaveLogDetail
        Try
            If msg.From Is Nothing Then
                Return Nothing
            End If

            Dim senderId, receiverId As Integer
            Dim sender As String
            Dim senderName, receiverName As String
            Dim replyMessageId As String
            Dim msgTime As DateTime
            Dim messageId As String
            Dim msgContent As String
            Dim isFile As Boolean
            Dim fileName As String
            Dim u As User
            Dim isUnread As Boolean = False
            Dim notify As Boolean = True
            Dim callChat As Boolean
            Dim putFileMsg As Boolean
            Dim eventMsg As String
            Dim msgTable As String = String.Empty
            Dim isAck As Boolean = False
            Dim isReaction As Boolean
            Dim isVote As Boolean
            Dim hasSubject As Boolean
            Dim sLog As SaveLogDetail

            Dim isMultipleChatMessage As Boolean = False

            Dim isReplace As Boolean = False

            ' For chat-type messages this value is overwritten on received messages by the
            ' "unread" attribute check below.
            If msg.HasAttribute("sunread") Then
                isUnread = True
                notify = True
            End If

            If msg.HasAttribute("ack") Then
                isAck = True
            End If

            Dim isHtml As Boolean
            If msg.HasAttribute("ishtml") Then
                isHtml = (msg.GetAttribute("ishtml").Equals("1"))
            End If
            Dim replyId As String = String.Empty
            If msg.HasAttribute("rid") Then
                replyId = msg.GetAttribute("rid")
            End If
            Dim fileDesc As String = String.Empty
            If msg.HasAttribute("fdescription") Then
                fileDesc = msg.GetAttribute("fdescription")
            End If
            ' dt is parsed as UTC, converted to local time and capped at the current time. For
            ' example, a timestamp two minutes in the future is stored as now.
            If msg.HasAttribute("dt") Then
                msgTime = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime()
                If Date.Compare(msgTime, Now) > 0 Then
                    msgTime = Now
                End If
            Else
                msgTime = Now
            End If

            messageId = msg.Id
            msgContent = msg.Body

            ' fi="1" marks a file, and the file name is taken from the body with RegexHelper.
            If msg.HasAttribute("fi") Then
                isFile = msg.GetAttribute("fi").Equals("1")
                If isFile AndAlso Not String.IsNullOrEmpty(msgContent) Then
                    fileName = RegexHelper.FileName(msgContent)
                End If
            End If

            ' A replacement element together with file="1" also marks the message as a file, even
            ' without fi.
            If msg.SelectSingleElement("replace") IsNot Nothing AndAlso msg.HasAttribute("file") AndAlso msg.GetAttribute("file").Equals("1") Then
                isFile = True
            End If

            callChat = msg.HasAttribute("call")
            putFileMsg = msg.HasAttribute("pfi")
            Dim remoteServerId As Long
            If msg.HasAttribute("rsid") Then
                Long.TryParse(msg.GetAttribute("rsid"), remoteServerId)
            End If

            ' For reactions the content comes from "rm", and for votes from "vm". Both can carry
            ' an "mtable" table name. Displayed receipts are not logged at all. For every other
            ' event, the event's id replaces the message id.
            If msg.SelectSingleElement(GetType(x.Event)) IsNot Nothing Then
                Dim e As x.Event = CType(msg.SelectSingleElement(GetType(x.Event)), x.Event)
                If e.Reacted Then
                    msgContent = msg.GetAttribute("rm")
                    isReaction = True
                    If msg.HasAttribute("mtable") Then
                        msgTable = msg.GetAttribute("mtable")
                    End If
                ElseIf e.Voted Then
                    msgContent = msg.GetAttribute("vm")
                    isVote = True
                    If msg.HasAttribute("mtable") Then
                        msgTable = msg.GetAttribute("mtable")
                    End If
                ElseIf e.Displayed Then
                    Return Nothing
                End If
                messageId = e.Id
            End If

            Select Case msg.Type
                Case MessageType.chat, MessageType.offline, MessageType.survey
                    senderId = UserID(msg.From.ToString())
                    receiverId = UserID(msg.To.ToString())
                    If (msg.HasAttribute("messageid")) Then
                        messageId = msg.GetAttribute("messageid")
                    End If

                    ' Direction is decided by comparing the sender id with the logged-in user. "S"
                    ' means sent by this client and "R" means received.
                    If senderId.Equals(ExClient.Client().UserId) Then
                        sender = "S"
                        receiverId = receiverId
                        senderName = ExClient.Client().Displayname

                        ' For a sent message to a known user, the message is flagged as a
                        ' multiple-chat message unless that user is Disabled or EmailId.
                        Dim receiverUser As LUser = UserCollection.GetUser(receiverId)
                        If receiverUser IsNot Nothing Then
                            Select Case receiverUser.UserStatus
                                Case UserStatus.Disabled, UserStatus.EmailId
                                Case Else
                                    isMultipleChatMessage = True
                            End Select
                        End If
                    Else
                        sender = "R"
                        ' On received messages receiverId is set to the sender's id, so the row is
                        ' always keyed on the other party. For example, when user 8 writes to this
                        ' user (3), the row gets id 8 and type "R".
                        receiverId = senderId
                        receiverName = ExClient.Client().Displayname

                        isUnread = msg.HasAttribute("unread")
                    End If

                    ' A replacement's id attribute overrides the message id so the edit targets
                    ' the original row.
                    If msg.SelectSingleElement("replace") IsNot Nothing Then
                        messageId = msg.SelectSingleElement("replace").GetAttribute("id")
                        isReplace = True
                    End If

                    ' A positive id fills in the other party's name: the receiver name for sent
                    ' rows, the sender name for received rows.
                    If receiverId > 0 Then
                        u = UserCollection.GetUser(receiverId)

                        If u IsNot Nothing Then
                            If senderId.Equals(ExClient.Client().UserId) Then
                                receiverName = u.Name
                            Else
                                senderName = u.Name
                            End If
                        End If
                    ElseIf sender.Equals("S") AndAlso msg.HasAttribute("dest") Then
                        Dim receivers As String() = msg.GetAttribute("dest").Split(";"c)
                        Dim sb As New Text.StringBuilder

                        For Each rec In receivers
                            u = UserCollection.GetUser(rec)

                            If u IsNot Nothing Then
                                sb.AppendFormat("{0};", u.Name)
                            End If
                        Next

                        If sb.Length > 0 Then
                            sb.Remove(sb.Length - 1, 1)
                        End If

                        receiverName = sb.ToString
                    End If

                    ' A notify message carries its popup color and the APITITLE attribute, which
                    ' is stored as the reply message id.
                    Dim showNotifyPopup As Boolean = msg.HasAttribute("notify")
                    Dim notifyColor As String = String.Empty
                    If showNotifyPopup Then
                        notifyColor = msg.GetAttribute("color")
                        replyMessageId = msg.GetAttribute(ApiConstants.APITITLE)
                    End If

                    ' GetLogDetail takes its arguments by position, so their order must match its
                    ' signature. The offline flag is true only for MessageType.offline, and there
                    ' is no group key here.
                    sLog = GetLogDetail(msgTime, receiverId, sender, receiverName, senderName, messageId, msgContent, msg.Type.Equals(MessageType.offline),
                                        isFile, isUnread, showNotifyPopup, notifyColor, replyMessageId, fileName, "", notify, False,
                                        callChat, putFileMsg, eventMsg, replyId, isMultipleChatMessage, "", isAck, isReplace,
                                        "", False, False, False, False, "", isHtml, 0L, isReaction, msgTable, isVote)

                Case MessageType.groupchat
                    ' The group key defaults to the bare JID, and for chat rooms the sender's
                    ' display name is the JID resource.
                    Dim groupChatKey As String = msg.From.Bare
                    Dim isChatRoom As Boolean = msg.HasAttribute("chatroom")
                    If isChatRoom Then
                        groupChatKey = msg.From.Bare
                        senderName = msg.From.Resource
                    Else
                        ' A resource whose From maps to user id 0 is a display name. A "gckey"
                        ' attribute gives the key explicitly with the sender id taken from From.
                        ' Otherwise the resource itself is converted to the sender id.
                        If msg.From IsNot Nothing AndAlso msg.From.Resource IsNot Nothing AndAlso UserID(msg.From) = 0L Then
                            groupChatKey = msg.From.Bare
                            senderName = msg.From.Resource
                        ElseIf msg.HasAttribute("gckey") Then
                            groupChatKey = msg.GetAttribute("gckey")
                            senderId = UserID(msg.From)
                        Else
                            senderId = msg.From.Resource
                        End If

                        ' The sender name comes from the own display name or from the user
                        ' collection when the id is positive.
                        If senderId > 0 Then
                            If senderId.Equals(ExClient.Client().UserId) Then
                                senderName = ExClient.Client().Displayname
                            Else
                                u = UserCollection.GetUser(senderId)
                                If u IsNot Nothing Then
                                    senderName = u.Name
                                End If
                            End If
                        End If
                    End If

                    If msg.SelectSingleElement("replace") IsNot Nothing Then
                        ' Group replacements get their id from GetMessageID rather than from the
                        ' replace element's attribute directly.
                        messageId = GetMessageID(msg)
                        isReplace = True
                    End If

                    Dim showNotifyPopup = msg.HasAttribute("notify")
                    Dim notifyColor As String = String.Empty
                    ' Right-side notification takes the place of the popup, so showNotifyPopup is
                    ' switched off.
                    Dim enableRightsideNotify = msg.HasAttribute("rightnotify")
                    If enableRightsideNotify Then
                        showNotifyPopup = False
                    End If

                    isUnread = msg.HasAttribute("unread")

                    ' A subject replaces the body as the logged content, and a plugin id gives an
                    ' image file name such as "<pluginid>.png".
                    If msg.Subject IsNot Nothing Then
                        hasSubject = True
                        msgContent = msg.Subject
                        Dim pluginId As String = msg.GetAttribute("pluginid")

                        If Not String.IsNullOrEmpty(pluginId) Then
                            fileName = String.Format("{0}.png", pluginId)
                        End If
                    End If

                    If showNotifyPopup Then
                        notifyColor = msg.GetAttribute("color")
                        replyMessageId = msg.GetAttribute(ApiConstants.APITITLE)
                    End If

                    ' Unlike the single-chat call, this one passes the group key, group-chat true,
                    ' the chat-room flag, the subject flag and the right-side flag.
                    sLog = GetLogDetail(msgTime, senderId, sender, String.Empty, senderName, messageId, msgContent, False,
                                      isFile, False, showNotifyPopup, notifyColor, replyMessageId, fileName, "", notify, False, callChat,
                                      putFileMsg, eventMsg, replyId, False, "", isAck, isReplace, groupChatKey, True, isChatRoom,
                                      hasSubject, enableRightsideNotify, "", isHtml, 0L, isReaction, msgTable, isVote)

                    ' The message is registered as unread under its group key, with the raw dt
                    ' converted to local time and not the capped msgTime.
                    UnreadMessageCollection.Add(groupChatKey, messageId, StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime(), False)
            End Select

            ' order_id is parsed into OrderId, and TryParse writes 0 when the text is not a
            ' number.
            If sLog IsNot Nothing AndAlso msg.HasAttribute("order_id") Then
                Integer.TryParse(msg.GetAttribute("order_id"), sLog.OrderId)
            End If

            ' Group rows are unread while the client is not authenticated. Direction comes from
            ' matching FromName against the own display name, so a null name is first set to
            ' empty. Received rows with "unread" are always unread.
            If sLog.IsGroupChat Then
                sLog.IsUnread = Not ExClient.Client().Authenticated
                If sLog.FromName Is Nothing Then sLog.FromName = String.Empty
                If sLog.FromName.Equals(ExClient.Client().Displayname) Then
                    sLog.Type = "S"
                Else
                    sLog.Type = "R"
                    If msg.HasAttribute("unread") Then
                        sLog.IsUnread = True
                    End If
                End If
            End If

            ' File rows get defaults where they are empty: a file name taken from the message
            ' text, a mode of "file received" or "file sent" from the direction, and the
            ' fdescription attribute when one was given.
            If sLog.IsFile Then
                If String.IsNullOrEmpty(sLog.FileName) Then
                    sLog.FileName = RegexHelper.FileName(sLog.Message)
                End If

                If String.IsNullOrEmpty(sLog.FileMode) Then
                    If sLog.Type = "R" Then
                        sLog.FileMode = "file received"
                    Else
                        sLog.FileMode = "file sent"
                    End If
                End If

                If Not String.IsNullOrEmpty(fileDesc) Then
                    sLog.FileDescription = fileDesc
                End If
            End If

            ' The default font string is treated as no format and stored as empty.
            If sLog.MsgFormat Is Nothing OrElse sLog.MsgFormat.Equals("Segoe UI|10|#000000") Then
                sLog.MsgFormat = String.Empty
            End If

            sLog.IsPeer = False
            If msg.HasAttribute("peer") Then
                sLog.IsPeer = True
            End If

            If remoteServerId > 0 Then
                sLog.RemoteServerID = remoteServerId
            End If

            ' Rows without a table name get one derived from their creation time.
            If String.IsNullOrEmpty(sLog.TableName) Then
                sLog.TableName = Modcommon.OMLOGDB.CTableName(sLog.CreatedTime)
            End If

            Return sLog

        Catch ex As Exception
            ' On any error the detail is logged under "SaveLog2" and the function returns Nothing.
            Func.LogData("SaveLog2", ex)
        End Try
    End Function

    ''' <summary>
    ''' Nothing is stored while chat logging is off. Edits are handled here: an empty body deletes
    ''' the original row and a non-empty body rewrites it. All other messages go to SaveLogDetail.
    ''' </summary>
    Public Shared Sub SaveLog(ByVal msg As Message, Optional ByVal chkEditMessageInDb As Boolean = True)
        Try
            If CHATLOG_SAVE = False Then
                Exit Sub
            End If

            Dim sLog As SaveLogDetail = ParseMessageLog(msg)

            If sLog Is Nothing Then
                Exit Sub
            End If

            Dim tableName As String

            If sLog.IsGroupChat = False Then
                If sLog.IsEdit Then
                    tableName = sLog.TableName

                    If chkEditMessageInDb AndAlso Not Modcommon.OMLOGDB.CheckLogExists(tableName, sLog.UserID, sLog.messageId, sLog.CreatedTime) AndAlso Not msg.HasAttribute("todotask") Then
                        ToDoTask.Add(ExClient.Client(), "EDITEDMESSAGE", msg, False, False, 0)
                        ToDoIntervalTask.Add("EDITEDMESSAGE", AddressOf ReSaveEditLog, 3)
                        Exit Sub
                    End If

                    If String.IsNullOrEmpty(msg.Body) Then
                        DeleteLog(sLog.UserID, sLog.messageId, sLog.IsUnread, "", True)
                    Else
                        EditLog(sLog.UserID, sLog.messageId, sLog.Message, sLog.CreatedTime, sLog.IsUnread, sLog.IsClientDelivered,
                                True, sLog.IsAcknowledgement, sLog.IsFile, "")
                    End If
                    Exit Sub
                End If
            Else 'Group Chat
                ' For group chats other than rooms, the sender's display name is recorded as a
                ' member of the group before the row is saved or edited.
                If sLog.IsChatRoom = False Then
                    Modcommon.OMLOGDB.AddGroupChatUser(New GroupChatUser() With {
                        .GroupChatKey = sLog.GroupChatKey,
                        .DisplayName = sLog.FromName,
                        .CreatedDate = Now
                    })
                End If

                If sLog.IsEdit Then
                    tableName = sLog.TableName

                    ' The same deferral applies to group edits, checked against the group-chat
                    ' message table.
                    If chkEditMessageInDb AndAlso Not Modcommon.OMLOGDB.CheckGroupChatMessageLogTable(tableName, sLog.GroupChatKey, sLog.messageId, sLog.CreatedTime) AndAlso Not msg.HasAttribute("todotask") Then
                        ToDoTask.Add(ExClient.Client(), "EDITEDMESSAGE", msg, False, False, 0)
                        ToDoIntervalTask.Add("EDITEDMESSAGE", AddressOf ReSaveEditLog, 3)
                        Exit Sub
                    End If

                    If String.IsNullOrEmpty(msg.Body) Then
                        DeleteGroupChatLog(sLog.GroupChatKey, sLog.messageId, False, "", True)
                    Else
                        EditGroupChatLog(sLog.GroupChatKey, sLog.messageId, sLog.Message, sLog.CreatedTime, False,
                                         False, sLog.IsFile, "")
                    End If
                    Exit Sub
                End If
            End If

            ' Only non-edit messages of both kinds reach this point.
            SaveLogDetail(sLog)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub ReSaveEditLog()
        Try
            ' Replays the queued edits, which flow back through the save path once their original
            ' rows may exist.
            ToDoTask.DoTask("EDITEDMESSAGE")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
