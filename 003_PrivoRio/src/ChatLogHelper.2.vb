''' <summary>
''' Buffers incoming chat messages during a sync, turns them into user log entries, stores or caches
''' them, and then opens or updates chat windows for conversations with unseen messages. InitQueue
''' resets the shared state, reads the server-side read and activity bookmarks, and creates the
''' queue. AddQueue and AddQueueAndCheck fill the queue, and ProcessQueue drains it through
''' SaveQueue. ProcessQueue then either requests read and activity logs from the server or calls
''' OpenChatWindows. All state is held in shared fields, so every caller works on one shared set of
''' queue, caches and bookmarks. The Get methods hand cached server logs to chat windows, and each
''' set is removed from the cache once it has been taken.
''' </summary>
Public Class ChatLogHelper
    '#Region "Variable"
    Private Shared _newChats As New List(Of String)
    ''' <summary>
    ''' Only InitQueue assigns this. Until InitQueue first runs it stays Nothing, and AddQueue and
    ''' AddQueueAndCheck then store each message directly instead of queueing it.
    ''' </summary>
    Private Shared _elementQueue As Queue(Of OM.Packet.protocol.client.Message)
    ''' <summary>
    ''' Log entries from the latest SaveQueue (or added through AddUserLog) that OpenChatWindows and
    ''' GetServerGroupChatLogs read. InitQueue keeps this list only if AddUserLog ran since the
    ''' previous InitQueue.
    ''' </summary>
    Private Shared _userLogs As List(Of OM.OMDB.DTO.UserLog)
    ''' <summary>
    ''' Logs loaded as previous messages while chat log saving is off. GetServerUserLogs and
    ''' GetServerRoomLogs take entries out of this list per user or room.
    ''' </summary>
    Private Shared _serverUserLogs As List(Of OM.OMDB.DTO.UserLog)
    ''' <summary>
    ''' React logs whose target message was not in the list handed out at the time. They are held
    ''' here until a later call hands out that message.
    ''' </summary>
    Private Shared _serverEmojiLogs As List(Of OM.OMDB.DTO.UserLog)
    Private Shared _sendLastReadMessageIDs As String()
    Private Shared _receiveLastReadMessageIDs As String()
    Private Shared _ackLastMessageIDs As String()
    Private Shared _activityLog As OM.OMDB.DTO.ActivityLog
    Private Shared _groupChatAckLastMessage As OM.OMDB.DTO.LastChatRoomLog
    Private Shared _ackUserID As Long
    ''' <summary>
    ''' Expected number of queued messages. When it is above zero, AddQueueAndCheck processes the
    ''' queue as soon as the count is reached instead of waiting for the interval task.
    ''' </summary>
    Private Shared _totLogs As Short
    Private Shared _newLogAdded As Boolean
    ''' <summary>
    ''' Lazy cache filled by KeepLastMessageID. ClearLastMessageID resets it so the next
    ''' GetLastMessageID reloads it.
    ''' </summary>
    Private Shared _aLastMessageID As OM.OMDB.DTO.RequestLogDetails()
    Private Shared _isDoneOpenChats As Boolean
    ''' <summary>
    ''' Deleted-message logs collected by RemoveAllDeletedMessages. They stay here so that later
    ''' lists drop the same message IDs, until ClearServerDeletedMessageIDs removes them.
    ''' </summary>
    Private Shared _serverDeletedMessageIDs As List(Of OM.OMDB.DTO.UserLog)
    '#End Region

    '#Region "Queue"
    Public Shared Sub InitQueue()
        Try
            ' Logs added through AddUserLog since the last init survive this reset. Otherwise the
            ' previous batch is dropped.
            If (Not _newLogAdded) Then _userLogs = Nothing
            _newLogAdded = False
            _isDoneOpenChats = False
            _serverUserLogs = Nothing
            _serverEmojiLogs = Nothing
            _serverDeletedMessageIDs = Nothing
            ClearValues()
            ' Newer servers track sync progress with a single activity-log bookmark. Older servers
            ' need separate send, receive and acknowledgement bookmarks, which ProcessQueue later
            ' sends back in its requests.
            If Modcommon.Is_Above_1_5_0_Server() Then
                Dim lastMessageId As String = Modcommon.OMDB.GetSettingsValue("LastSyncActivityMessageID ", "", True)
                _activityLog = Modcommon.OMLOGDB.GetLastActivityMessageID(lastMessageId)
                ' The stored bookmark ID did not resolve to a log row. The stored ID is cleared
                ' and the lookup is repeated with an empty ID.
                If _activityLog Is Nothing AndAlso Not String.IsNullOrEmpty(lastMessageId) Then
                    Actions.ClearLastActivitySyncMessageID()
                    _activityLog = Modcommon.OMLOGDB.GetLastActivityMessageID("")
                End If
                ' The activity log carries only a display name, so the user ID is filled in from
                ' the local user collection when that name is known.
                If _activityLog IsNot Nothing AndAlso Not String.IsNullOrEmpty(_activityLog.DisplayName) Then
                    Dim lu As LUser = UserCollection.GetUserByName(_activityLog.DisplayName)
                    If lu IsNot Nothing Then _activityLog.UserID = lu.UserId
                End If
            Else
                _sendLastReadMessageIDs = OMLOGDB.GetLastReadMessageID("S")
                _receiveLastReadMessageIDs = OMLOGDB.GetLastReadMessageID("R")
                _ackLastMessageIDs = OMLOGDB.GetAcknowledgementLastReadMessageID(_ackUserID)
                _groupChatAckLastMessage = OMLOGDB.GetAcknowledgementGroupChatLastReadMessageID
            End If
            ' The queue is created last. An exception above therefore leaves the previous queue
            ' (or none) in place.
            _elementQueue = New Queue(Of OM.Packet.protocol.client.Message)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function GetLastMessageID() As OM.OMDB.DTO.RequestLogDetails()
        ' Loads on the first call and after ClearLastMessageID. If the load fails, the field stays
        ' Nothing and the next call tries again.
        If _aLastMessageID Is Nothing Then
            KeepLastMessageID()
        End If
        Return _aLastMessageID
    End Function

    Public Shared Sub KeepLastMessageID()
        Try
            ' The lookup is given the current contents of OFFLINE_FILE_LIST.
            _aLastMessageID = OMLOGDB.GetLastMessageID(OFFLINE_FILE_LIST.ToArray)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearLastMessageID()
        Try
            _aLastMessageID = Nothing
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddQueue(m As OM.Packet.protocol.client.Message)
        Try
            If _elementQueue IsNot Nothing Then _elementQueue.Enqueue(m) Else SaveMessage(m)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddQueueAndCheck(m As OM.Packet.protocol.client.Message)
        Try
            If _elementQueue IsNot Nothing Then
                _elementQueue.Enqueue(m)
                ' Example: with _totLogs = 5, the fifth queued message cancels the pending delayed
                ' task and processes the queue at once. With _totLogs = 0, processing always goes
                ' through the delayed task.
                If _totLogs > 0 AndAlso _elementQueue.Count >= _totLogs Then
                    ToDoIntervalTask.RemoveTask("CHATLOGPROCESSQUEUE")
                    TreadProcessQueue()
                Else
                    ' Every message that does not complete the expected count registers the
                    ' "CHATLOGPROCESSQUEUE" interval task with 3 as its interval argument, so a
                    ' partial batch is still processed later.
                    ToDoIntervalTask.Add("CHATLOGPROCESSQUEUE", AddressOf TreadProcessQueue, 3)
                End If
            Else
                SaveMessage(m)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SetTotalLogCount(cnt As Short)
        _totLogs = cnt
    End Sub

    ''' <summary>
    ''' When no queue exists, the function ends without a Return and so yields the Short default of
    ''' 0.
    ''' </summary>
    Public Shared Function QueueCount() As Short
        Try
            If _elementQueue IsNot Nothing Then Return _elementQueue.Count
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Sub ClearQueue()
        Try
            If _elementQueue IsNot Nothing Then _elementQueue.Clear()
            ' Resetting the expected count stops the next sync batch from being triggered early by
            ' the previous batch's total.
            _totLogs = 0
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the bookmarks read by InitQueue once ProcessQueue has used them. Assigning Nothing to
    ''' the Long _ackUserID sets it to 0.
    ''' </summary>
    Private Shared Sub ClearValues()
        _sendLastReadMessageIDs = Nothing
        _receiveLastReadMessageIDs = Nothing
        _ackLastMessageIDs = Nothing
        _activityLog = Nothing
        _ackUserID = Nothing
    End Sub

    Public Shared Sub ClearNewChats()
        _newChats.Clear()
    End Sub

    ''' <summary>
    ''' Keys added here are visible through CheckNewChatsExists only while OpenChatWindows runs,
    ''' because it clears the list at its start and at its end.
    ''' </summary>
    Private Shared Sub AddNewChat(key As String)
        _newChats.Add(key)
    End Sub

    Public Shared Function CheckNewChatsExists(key As String) As Boolean
        Return _newChats.Contains(key)
    End Function
    '#End Region

    '#Region "Processing queue"
    Public Shared Sub TreadProcessQueue()
        Try
            ProcessQueue()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    'PROCESS_QUEUE
    Public Shared Sub TreadSaveSyncMessage(lastMessageId As String)
        Try
            ' Runs ProcessQueue on a thread-pool thread. ProcessQueue catches and logs its own
            ' exceptions, so an error there is not raised back here.
            Threading.ThreadPool.QueueUserWorkItem(AddressOf ProcessQueue)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub OpenChatWindows(messageIDs As String(), Optional sendMessageIDs As Generic.List(Of String) = Nothing)
        Try
            ClearNewChats()
            ' During sync time no windows are opened, and _isDoneOpenChats stays False.
            If Actions.IsSyncTime() Then Return
            If _userLogs Is Nothing OrElse _userLogs.Count = 0 Then
                ' With no collected logs, only group chats that were removed are processed, and
                ' _isDoneOpenChats is not set.
                NewGroupChatHelper.ProcessRemovedGroupChats(Nothing)
                Return
            End If
            NewGroupChatHelper.OpenGroupChat(_userLogs.Where(Function(m) m.IsGroupChat).ToList)
            ' Group chat logs were handed over on the previous line. Peer logs are dropped from
            ' the shared list itself, not only from this local view.
            _userLogs = _userLogs.Where(Function(m) Not m.IsPeer).ToList
            ' IDs in messageIDs count as already seen. Every other collected log counts as unseen.
            Dim unSeenElements As List(Of OM.OMDB.DTO.UserLog) = _userLogs.Where(Function(m) Not messageIDs.Contains(m.MessageID)).ToList
            Dim aUserID As Long?() = _userLogs.Select(Function(m) m.UserID).Distinct.ToArray
            Dim myUID As Long = ExClient.Client.UserId
            For Each uid As Long? In aUserID
                If Not uid.HasValue Then Continue For
                Dim cw As ChatMaster = Nothing
                Dim oArg As ExtendsChatArgs = Nothing
                Dim u As LUser = UserCollection.GetUser(uid)
                If u Is Nothing Then Continue For
                ' olastLog is the earliest one-to-one log for this user, and uLastMyMessage (on
                ' the next line) is the latest one.
                Dim olastLog As OM.OMDB.DTO.UserLog = _userLogs.Where(Function(m) m.UserID = uid AndAlso Not m.IsGroupChat).OrderBy(Function(m) m.CreatedTime).FirstOrDefault
                Dim uLastMyMessage As OM.OMDB.DTO.UserLog = _userLogs.Where(Function(m) m.UserID = uid AndAlso Not m.IsGroupChat).OrderByDescending(Function(m) m.CreatedTime).FirstOrDefault
                If Modcommon.ICHAT_TABS.IsChatFormExsits(u.Key) Then cw = Modcommon.ICHAT_TABS.GetChatForm(u.Key)
                Dim bIsNotifyType As Boolean = False
                Dim iMsgCount As Integer = 0
                Dim lUnseenLogs As List(Of OM.OMDB.DTO.UserLog) = Nothing
                Dim bLastNotify As Boolean = False
                Dim cnt As Integer
                ' When the latest log with this user has type "S", the incoming messages before it
                ' are treated as answered. Example: an "R" at 10:00 followed by an "S" at 10:05
                ' marks the "R" read and opens no window.
                If uLastMyMessage IsNot Nothing AndAlso uLastMyMessage.Type = "S" Then bLastNotify = True
                If unSeenElements IsNot Nothing Then
                    If uid = myUID Then
                        ' For the current user's own ID, only unseen logs with ReplyMessageID "5"
                        ' count. bIsNotifyType records whether any exist, and that decides below
                        ' whether a window is opened.
                        lUnseenLogs = unSeenElements.Where(Function(m) m.UserID = uid AndAlso m.ReplyMessageID = "5").OrderBy(Function(m) m.CreatedTime).ToList
                        bLastNotify = False
                        If lUnseenLogs IsNot Nothing AndAlso lUnseenLogs.Count > 0 Then bIsNotifyType = True
                    Else
                        lUnseenLogs = unSeenElements.Where(Function(m) m.UserID = uid AndAlso m.Type = "R").OrderBy(Function(m) m.CreatedTime).ToList()
                    End If
                    If lUnseenLogs IsNot Nothing Then
                        iMsgCount = lUnseenLogs.Count
                        If bLastNotify AndAlso iMsgCount > 0 Then
                            iMsgCount = 0
                            ' The Select lambda sets IsUnread to False on the shared log objects
                            ' themselves. ToList forces this to run before the changes are
                            ' persisted.
                            Dim uUnseenLogs As List(Of OM.OMDB.DTO.UserLog) = _userLogs _
                                                                        .Where(Function(m) m.UserID = uid AndAlso m.Type = "R") _
                                                                        .Select(Function(m)
                                                                                    m.IsUnread = False
                                                                                    Return m
                                                                                End Function).ToList
                            If uUnseenLogs.Count > 0 Then OMLOGDB.UpdateUnreadMessages(uUnseenLogs)
                        End If
                    End If
                End If
                Dim uLogs As List(Of OM.OMDB.DTO.UserLog) = _userLogs.Where(Function(m) m.UserID = uid AndAlso Not m.IsGroupChat).OrderBy(Function(m) m.CreatedTime).ToList
                If cw IsNot Nothing Then
                    oArg = Modcommon.ICHAT_TABS.GetExtendsArg(cw, u.Key)
                    If uLogs IsNot Nothing Then
                        If sendMessageIDs IsNot Nothing AndAlso sendMessageIDs.Count > 0 Then
                            ' Logs whose IDs appear in either sendMessageIDs or messageIDs are
                            ' marked read. cnt records how many there were, for the check after
                            ' the logs are rendered.
                            Dim noOfLogs As List(Of OM.OMDB.DTO.UserLog) = uLogs.Where(Function(m) sendMessageIDs.Contains(m.MessageID) OrElse messageIDs.Contains(m.MessageID)).ToList
                            If noOfLogs IsNot Nothing Then
                                cnt = noOfLogs.Count
                                For Each uLog As OM.OMDB.DTO.UserLog In noOfLogs
                                    uLog.IsUnread = False
                                Next
                            End If
                        End If
                        cw.AppendLogsToHtml(oArg, uLogs)
                        ' The latest message is re-rendered only when conditions hold: some logs
                        ' were not in the ID lists, there are unseen incoming messages, the latest
                        ' log is not type "S", and the user is not the current user.
                        If uLastMyMessage IsNot Nothing AndAlso uLogs IsNot Nothing AndAlso uLogs.Count > 0 AndAlso Not cnt = uLogs.Count AndAlso iMsgCount > 0 AndAlso Not bLastNotify AndAlso uid <> ExClient.Client.UserId Then
                            Dim m As OM.Packet.protocol.client.Message = Actions.ParseLogToMessage(uLastMyMessage)
                            If m IsNot Nothing Then cw.ChangeEmojiMsgToCodeIntab(oArg, m, False)
                        End If
                        ' A react or vote notification is shown only when the latest one-to-one
                        ' log is a react or vote from another user.
                        If uLogs IsNot Nothing AndAlso uLogs.Count > 0 AndAlso (uLastMyMessage.IsReactMessage OrElse uLastMyMessage.IsVoteMessage) AndAlso uLastMyMessage.UserID <> ExClient.Client.UserId Then
                            cw.ShowReactNotify(oArg, uLastMyMessage.MessageID, u.Name, uLastMyMessage.Message, uLastMyMessage.TableName, Nothing, uLastMyMessage.IsVoteMessage.Value)
                        End If
                    End If
                Else
                    ' With no window open, a conversation without unseen messages opens nothing.
                    If iMsgCount = 0 Then Continue For
                    ' Delivery reports go out before deleted messages are removed, so deleted
                    ' entries are reported as well.
                    SendDisplayReport(lUnseenLogs, u) 'SENDER REPORT ONLINE
                    ' A delivery report is sent, but no window is opened, when the latest log is
                    ' type "S", or when the logs are the user's own and none have ReplyMessageID
                    ' "5".
                    If bLastNotify OrElse (uid = ExClient.Client.UserId AndAlso Not bIsNotifyType) Then Continue For
                    Call RemoveDeletedMessages(lUnseenLogs) 'REMOVE DELETED MESSAGE CONTENT
                    If lUnseenLogs.Count = 0 Then Continue For
                    cw = Actions.OpenChatWindow(u, False, True, "", "", "") 'OPEN WINDOW
                    oArg = Modcommon.ICHAT_TABS.GetExtendsArg(cw, u.Key)
                    ' The key is recorded so that CheckNewChatsExists reports this window as newly
                    ' opened by the sync while the loop runs.
                    AddNewChat(u.Key)
                    If olastLog IsNot Nothing Then
                        ' When chat logs are not saved, the window is filled directly from this
                        ' batch. Otherwise it only shows the bottom notice.
                        If Not Modcommon.CHATLOG_SAVE Then
                            If uLogs IsNot Nothing AndAlso uLogs.Count > 0 Then cw.AppendLogsToHtml(oArg, uLogs) 'LOAD OFFLINE MESSAGE
                        Else
                            cw.ShowNotifyBottom(oArg)
                        End If
                    End If
                    If (uLogs IsNot Nothing AndAlso uLogs.Count > 0 AndAlso (uLastMyMessage.IsReactMessage OrElse uLastMyMessage.IsVoteMessage) AndAlso uLastMyMessage.UserID <> ExClient.Client.UserId) Then
                        cw.ShowReactNotify(oArg, uLastMyMessage.MessageID, u.Name, uLastMyMessage.Message, uLastMyMessage.TableName, Nothing, uLastMyMessage.IsVoteMessage.Value)
                    End If
                End If
            Next
            ' After the first full pass, ProcessQueue calls this method again for each later batch
            ' instead of requesting logs from the server.
            _isDoneOpenChats = True
            ClearNewChats()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function RemoveDeletedMessages(unSeenLogs As List(Of OM.OMDB.DTO.UserLog))
        Try
            ' An incoming edit with empty text marks a deleted message. Every entry sharing its
            ' MessageID is removed. Example: original ID 42 plus an empty edit of ID 42 leaves
            ' neither.
            Dim olistOfElements As List(Of OM.OMDB.DTO.UserLog) = unSeenLogs.Where(Function(m) m.Type = "R" AndAlso m.IsEdit AndAlso String.IsNullOrEmpty(m.Message)).ToList()
            If olistOfElements IsNot Nothing Then
                For Each element As OM.OMDB.DTO.UserLog In olistOfElements
                    unSeenLogs.RemoveAll(Function(m) m.MessageID = element.MessageID)
                Next
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function RemoveAllDeletedMessages(unSeenLogs As List(Of OM.OMDB.DTO.UserLog))
        Try
            Dim aMessageIDs() As String
            ' Unlike RemoveDeletedMessages, this matches edits of any type and also remembers
            ' them. The original and its deletion can then be dropped even when they arrive in
            ' different lists.
            Dim olistOfElements As List(Of OM.OMDB.DTO.UserLog) = unSeenLogs.Where(Function(m) m.IsEdit AndAlso String.IsNullOrEmpty(m.Message)).ToList()
            If olistOfElements IsNot Nothing Then
                aMessageIDs = olistOfElements.Select(Function(m) m.MessageID).ToArray
                unSeenLogs.RemoveAll(Function(m) aMessageIDs.Contains(m.MessageID))
                If olistOfElements.Count > 0 Then
                    If _serverDeletedMessageIDs Is Nothing Then _serverDeletedMessageIDs = New List(Of OM.OMDB.DTO.UserLog)
                    _serverDeletedMessageIDs.AddRange(olistOfElements)
                End If
            End If
            'remove deleted message list stored from the server
            If _serverDeletedMessageIDs IsNot Nothing Then
                ' Applies every deletion remembered so far, including those found in earlier
                ' calls, to this list.
                aMessageIDs = _serverDeletedMessageIDs.Select(Function(m) m.MessageID).ToArray
                unSeenLogs.RemoveAll(Function(m) aMessageIDs.Contains(m.MessageID))
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Sub ClearServerDeletedMessageIDs(Optional ByVal key As String = "")
        Try
            If _serverDeletedMessageIDs Is Nothing Then Return
            Dim userID As Long, gKey As String
            If Not String.IsNullOrEmpty(key) Then
                ' A key that resolves to a user ID clears that user's deletions. A key that
                ' resolves to 0 is treated as a group chat key. No key clears the whole list.
                userID = Modcommon.UserID(key)
                If userID = 0 Then gKey = key
            End If
            If userID > 0 Then
                _serverDeletedMessageIDs.RemoveAll(Function(m) m.UserID = userID)
            ElseIf Not String.IsNullOrEmpty(gKey) Then
                _serverDeletedMessageIDs.RemoveAll(Function(m) m.GroupChatKey = gKey)
            Else
                _serverDeletedMessageIDs = Nothing
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub SendDisplayReport(unSeenLogs As List(Of OM.OMDB.DTO.UserLog), u As LUser)
        Try
            Dim cTableName As String = String.Empty
            Dim lastTableName As String = String.Empty
            Dim messageIDs As New System.Text.StringBuilder
            For Each Log As OM.OMDB.DTO.UserLog In unSeenLogs
                ' The table name is derived from each log's creation time. One delivery report is
                ' sent per run of consecutive logs that share a table.
                cTableName = OMLOGDB.CTableName(OM.Common.Modcommon.ToDateTime(Log.CreatedTime))
                ' Example: logs A and B in table T1 followed by C in T2 send "A,B" for T1 here. C
                ' then starts the next group, which is sent for T2 after the loop.
                If Not String.IsNullOrEmpty(lastTableName) AndAlso cTableName <> lastTableName Then
                    ' Drops the trailing comma added by AppendFormat before the list is sent.
                    messageIDs.Remove(messageIDs.Length - 1, 1)
                    MessageAcknowledgement.SendDeliveryReport(u.JKey, messageIDs.ToString, lastTableName)
                    lastTableName = cTableName
                    messageIDs.Clear()
                End If
                If String.IsNullOrEmpty(lastTableName) Then lastTableName = cTableName
                messageIDs.AppendFormat("{0},", Log.MessageID)
            Next
            If messageIDs.Length > 0 Then
                messageIDs.Remove(messageIDs.Length - 1, 1)
                MessageAcknowledgement.SendDeliveryReport(u.JKey, messageIDs.ToString, lastTableName)
                messageIDs.Clear()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ProcessQueue()
        Try
            ' The queue is always saved first, so either of the branches below works on the
            ' freshly parsed logs.
            SaveQueue()
            If _isDoneOpenChats Then
                OpenChatWindows(New String() {})
                ' This Return skips ClearValues. The bookmarks were already used in the earlier
                ' pass.
                Return
            Else
                If Modcommon.Is_Above_1_5_0_Server() Then
                    ' The bookmarks read in InitQueue tell the server where to continue.
                    ' ClearValues below discards them after these requests.
                    ActivityLogHelper.RequestActivityLog(_activityLog)
                Else
                    Actions.RequestReadMessages("A", _ackLastMessageIDs, _ackUserID)
                    Actions.RequestReadMessages("S", _sendLastReadMessageIDs)
                    Actions.RequestReadMessages("R", _receiveLastReadMessageIDs)
                    ChatRoom.RequestAcknowledgedGroupChatMessageIDLog(_groupChatAckLastMessage)
                End If
            End If
            ClearValues()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ProcessPreviousMessageQueue(msg As OM.Packet.protocol.client.Message)
        Try
            ' Marks previous messages as loaded before saving. With chat log saving off, SaveQueue
            ' then fills _serverUserLogs instead of _userLogs.
            LOADED_PREV_MESSAGE = True
            Dim sKey As String = String.Empty
            If msg.From IsNot Nothing Then sKey = msg.From.Bare
            SaveQueue(True)
            ' With saving on, the saved previous messages are read from the store, so the
            ' in-memory list is dropped.
            If CHATLOG_SAVE Then _userLogs = Nothing
            If Modcommon.ICHAT_TABS.IsGroupChatFormExsits(sKey) OrElse Modcommon.ICHAT_TABS.IsChatFormExsits(sKey) OrElse ToDoTask.IsNewMessageTask(msg.Id) Then
                Dim sTask As TaskInfo = ToDoTask.GetTask(msg.Id)
                If sTask IsNot Nothing Then
                    ' Hands the "tcnt" attribute of the message to the pending task before running
                    ' it, when a chat or group chat form for the sender exists or the message ID
                    ' has a new-message task.
                    sTask.Arg1 = msg.GetAttribute("tcnt")
                    ToDoTask.DoTask(msg.Id)
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub SaveQueue(Optional isPreviousMessage As Boolean = False)
        Try
            Dim msg As OM.Packet.protocol.client.Message
            Dim unseenLogs As New List(Of OM.OMDB.DTO.UserLog)
            Dim saveLogs As New List(Of SaveLogDetail)
            Dim retryLogs As New List(Of SaveLogDetail)
            Dim myDisplayName As String = ExClient.Client.Displayname
            Dim saveLog As SaveLogDetail

            If _elementQueue IsNot Nothing AndAlso _elementQueue.Count > 0 Then
                While _elementQueue.Count > 0
                    msg = _elementQueue.Dequeue()
                    saveLog = Actions.ParseMessageLog(msg)
                    If saveLog IsNot Nothing Then saveLogs.Add(saveLog)
                    ' Retry entries are tracked by object reference, so the Contains check below
                    ' matches exactly the entry parsed from a retried message.
                    If msg.HasAttribute("retry") Then retryLogs.Add(saveLog)
                End While
                ' Sorting by creation time and then OrderId keeps messages with equal timestamps
                ' in their server order, both for the de-duplication below and for storage.
                saveLogs = saveLogs.OrderBy(Function(log) log.CreatedTime).ThenBy(Function(log) log.OrderId).ToList
                Dim backUpLog As SaveLogDetail
                For Each log As SaveLogDetail In saveLogs
                    Dim sMessageID As String = log.messageId
                    ' An entry whose own message carries the retry attribute is first checked
                    ' against the store.
                    If retryLogs.Contains(log) Then
                        ' A retried entry that is already stored is skipped so it is not inserted
                        ' twice.
                        If Modcommon.OMLOGDB.CheckLogExists(log.TableName, log.UserID, log.messageId, log.CreatedTime) Then
                            Continue For
                        End If
                    End If
                    If log.IsEdit AndAlso CHATLOG_SAVE Then
                        ' For an edit, the latest edit of the same message in this batch is
                        ' compared with the store, falling back to the latest entry of any kind.
                        ' The edit is skipped when that exact content is already stored.
                        backUpLog = saveLogs.Where(Function(m) m.messageId = sMessageID AndAlso m.IsEdit).LastOrDefault
                        If backUpLog Is Nothing Then backUpLog = saveLogs.Where(Function(m) m.messageId = sMessageID).LastOrDefault
                        If Modcommon.OMLOGDB.CheckLogExists(backUpLog.TableName, backUpLog.UserID, backUpLog.messageId, backUpLog.CreatedTime, backUpLog.Message) Then Continue For
                    End If
                    Dim userlog As OM.OMDB.DTO.UserLog = Actions.ParseLogToDTOLog(log)
                    ' One-to-one logs start unread unless they are peer logs. Group chat logs keep
                    ' the unread value set by parsing.
                    If Not userlog.IsGroupChat Then userlog.IsUnread = Not userlog.IsPeer
                    ' Edits, reacts and votes are always kept. A plain message is kept only the
                    ' first time its ID appears in this batch, and only if it is not already in
                    ' OFFLINE_FILE_LIST unless it is a file.
                    If userlog.IsEdit OrElse userlog.IsReactMessage OrElse userlog.IsVoteMessage _
                     OrElse (unseenLogs.Where(Function(m) Not m.IsEdit AndAlso Not m.IsReactMessage AndAlso Not m.IsVoteMessage AndAlso m.MessageID = userlog.MessageID).Count = 0 AndAlso (Not OFFLINE_FILE_LIST.Contains(userlog.MessageID) OrElse userlog.IsFile)) Then
                        If Not isPreviousMessage Then
                            If userlog.IsUnread Then Call Actions.AssignOfflineFilePath(userlog)
                        End If
                        unseenLogs.Add(userlog)
                    End If
                Next
                unseenLogs = unseenLogs.OrderBy(Function(log) log.CreatedTime).ToList
                ' Previous-message loads skip trimming, so the sync log file is not read or
                ' deleted by them.
                If Not isPreviousMessage Then TrimSyncLogs(unseenLogs)
                If Not CHATLOG_SAVE Then
                    If isPreviousMessage Then
                        If _serverUserLogs Is Nothing Then
                            _serverUserLogs = unseenLogs
                        Else
                            _serverUserLogs.AddRange(unseenLogs)
                        End If
                        ' The queue has already been drained above, so returning early leaves no
                        ' queued messages behind.
                        Return
                    End If
                End If
                If unseenLogs.Count > 0 Then
                    If CHATLOG_SAVE Then
                        Dim aInsertedMessageIDs As List(Of String) = Nothing
                        OMLOGDB.InsertUserLogTable(unseenLogs, True, aInsertedMessageIDs, myDisplayName)
                        If aInsertedMessageIDs IsNot Nothing AndAlso aInsertedMessageIDs.Count > 0 Then
                            ' Plain messages always stay. A react or vote stays only if its ID is
                            ' not among the IDs reported as inserted.
                            unseenLogs = unseenLogs.Where(Function(log) (log.IsReactMessage Is Nothing AndAlso log.IsVoteMessage Is Nothing) _
                                                              OrElse (Not log.IsReactMessage AndAlso Not log.IsVoteMessage) _
                                                              OrElse ((log.IsReactMessage OrElse log.IsVoteMessage) AndAlso Not aInsertedMessageIDs.Contains(log.MessageID))).ToList()
                            Dim lastSyncMessageId As String = Modcommon.OMDB.GetSettingsValue("LastSyncActivityMessageID ", "", True)
                            ' When the stored last-sync activity message is in the batch as a
                            ' plain message, only logs created after it are kept for window
                            ' opening.
                            Dim firstMessage As OM.OMDB.DTO.UserLog = unseenLogs.FirstOrDefault(Function(log) log.MessageID = lastSyncMessageId AndAlso Not log.IsEdit)
                            If firstMessage IsNot Nothing Then
                                unseenLogs = unseenLogs.Where(Function(log) log.CreatedTime > firstMessage.CreatedTime).ToList()
                            End If
                        End If
                    End If
                    ' Replaces the previous collected logs, including any added through
                    ' AddUserLog, but only when this batch produced any.
                    _userLogs = unseenLogs
                End If
            End If
            ClearQueue()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub TrimSyncLogs(dtoUserLogs As List(Of OM.OMDB.DTO.UserLog))
        Try
            Dim sSyncLogs As String = OM.OMDB.SyncMessageLog.Read
            If Not String.IsNullOrEmpty(sSyncLogs) Then
                ' The sync log file holds one message ID per line. Plain messages with those IDs
                ' are removed, while edits, reacts and votes with those IDs are kept.
                Dim messageIDs = Split(sSyncLogs, vbNewLine)
                If messageIDs.Count > 0 Then dtoUserLogs.RemoveAll(Function(m) Not m.IsEdit AndAlso Not m.IsReactMessage AndAlso Not m.IsVoteMessage AndAlso messageIDs.Contains(m.MessageID))
            End If
            ' The file is deleted after every run, so each set of recorded IDs is applied only
            ' once.
            OM.OMDB.SyncMessageLog.DeleteFile()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub SaveMessage(m As OM.Packet.protocol.client.Message)
        Try
            Dim log As SaveLogDetail = Actions.ParseMessageLog(m)
            If log Is Nothing Then Return
            ' Used when no queue exists. The message is parsed and inserted on its own, without
            ' de-duplication, ordering or unread marking.
            OMLOGDB.InsertUserLogTable(log.TableName, Actions.ParseLogToDTOLog(log))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    '#End Region

    '#Region "User Log"
    Public Shared Function GetServerRoomLogs(roomKey As String,
                                             Optional ByRef reactLogs As Generic.List(Of OM.OMDB.DTO.UserLog) = Nothing,
                                             Optional ByRef lastMessageID As String = "",
                                             Optional ByRef lastMessageDate As Date = #1/1/1900#,
                                             Optional ByRef messageCount As Int32 = 0) As List(Of OM.OMDB.DTO.UserLog)
        Dim logs As Generic.List(Of OM.OMDB.DTO.UserLog) = Nothing
        Try
            If _serverUserLogs Is Nothing Then Return Nothing
            ' Reads only the previous-message cache. Plain messages for the room are sorted by
            ' time and then OrderId to keep server order for equal timestamps.
            logs = _serverUserLogs.Where(Function(u) u.GroupChatKey = roomKey AndAlso Not u.IsReactMessage AndAlso Not u.IsVoteMessage).OrderBy(Function(u) u.CreatedTime).ThenBy(Function(u) u.OrderId).ToList
            reactLogs = FilterReactLogs(_serverUserLogs.Where(Function(u) u.GroupChatKey = roomKey AndAlso u.IsReactMessage).OrderBy(Function(u) u.CreatedTime).ToList)
            UpdateServerEmoji(logs, reactLogs)
            ' Each room's cached logs are handed out once. A later call for the same room returns
            ' an empty list until new logs are cached.
            _serverUserLogs.RemoveAll(Function(u) u.GroupChatKey = roomKey)
            RemoveAllDeletedMessages(logs)
            For Each u As OM.OMDB.DTO.UserLog In logs
                ' Logs handed to a window are marked read.
                u.IsUnread = False
            Next
            Return logs
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    Private Shared Sub UpdateServerEmoji(sLogs As List(Of OM.OMDB.DTO.UserLog), ByRef reactLogs As Generic.List(Of OM.OMDB.DTO.UserLog))
        Try
            Dim aReactMessageIDs() As String = New String() {}
            If reactLogs IsNot Nothing Then aReactMessageIDs = reactLogs.Select(Function(c) c.MessageID).Distinct.ToArray
            ' Example: reacts on IDs 3 and 7 with plain logs 1 to 5. The react on 7 is parked, and
            ' a later call whose logs contain 7 gets it back in reactLogs.
            Dim aNotReactMsgIDs() As String = sLogs.Select(Function(c) c.MessageID).Distinct.ToArray
            Dim aNotExistsMsgIDs() As String = aReactMessageIDs.Where(Function(c) Not aNotReactMsgIDs.Contains(c)).ToArray
            If _serverEmojiLogs Is Nothing Then _serverEmojiLogs = New List(Of OM.OMDB.DTO.UserLog)
            If _serverEmojiLogs.Count > 0 Then
                If reactLogs Is Nothing Then reactLogs = New List(Of OM.OMDB.DTO.UserLog)
                ' Every parked react is added to reactLogs. Those whose target message is in the
                ' current logs are then no longer parked.
                reactLogs.AddRange(_serverEmojiLogs)
                _serverEmojiLogs.RemoveAll(Function(c) aNotReactMsgIDs.Contains(c.MessageID))
            End If
            If aNotExistsMsgIDs IsNot Nothing AndAlso aNotExistsMsgIDs.Count > 0 Then _serverEmojiLogs.AddRange(reactLogs.Where(Function(c) aNotExistsMsgIDs.Contains(c.MessageID)).ToArray)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RemoveReactLogs(Optional userID As Int64 = 0, Optional roomKey As String = "")
        Try
            If _serverEmojiLogs Is Nothing OrElse _serverEmojiLogs.Count = 0 Then Return
            ' Both filters can apply in one call. Passing neither leaves the parked reacts
            ' unchanged.
            If userID > 0 Then _serverEmojiLogs.RemoveAll(Function(u) u.UserID = userID)
            If Not String.IsNullOrEmpty(roomKey) Then _serverEmojiLogs.RemoveAll(Function(u) u.GroupChatKey = roomKey)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Function FilterReactLogs(reactLogs As List(Of OM.OMDB.DTO.UserLog)) As List(Of OM.OMDB.DTO.UserLog)
        Try
            ' Returns Nothing rather than an empty list for no input, and callers pass that on as
            ' reactLogs.
            If reactLogs Is Nothing OrElse reactLogs.Count = 0 Then Return Nothing
            Dim filteredLogs As New List(Of OM.OMDB.DTO.UserLog)()
            For Each reactLog As OM.OMDB.DTO.UserLog In reactLogs
                ' The input is in time order, so a later react from the same sender on the same
                ' message replaces the earlier one. Example: a react on 9 followed by an empty
                ' react on 9 from the same sender leaves none for that sender.
                If filteredLogs.Where(Function(log) log.MessageID = reactLog.MessageID AndAlso ((Not String.IsNullOrEmpty(reactLog.UserID) AndAlso log.UserID = reactLog.UserID) OrElse (Not String.IsNullOrEmpty(reactLog.FromName) AndAlso log.FromName = reactLog.FromName))).Count > 0 Then filteredLogs.RemoveAll(Function(log) log.MessageID = reactLog.MessageID AndAlso log.FromName = reactLog.FromName)
                If Not String.IsNullOrEmpty(reactLog.Message) Then filteredLogs.Add(reactLog)
            Next
            Return filteredLogs
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Sub AddUserLog(uLog As OM.OMDB.DTO.UserLog)
        Try
            If _userLogs Is Nothing Then _userLogs = New List(Of OM.OMDB.DTO.UserLog)
            _userLogs.Add(uLog)
            ' The flag keeps these logs through the next InitQueue.
            _newLogAdded = True
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function GetServerGroupChatLogs(key As String) As List(Of OM.OMDB.DTO.UserLog)
        Dim logs As List(Of OM.OMDB.DTO.UserLog) = Nothing
        Try
            If _userLogs Is Nothing Then Return Nothing
            ' Reads the collected sync logs, not the previous-message cache. Each group chat's
            ' logs are removed once they have been returned.
            logs = _userLogs.Where(Function(u) u.GroupChatKey = key).OrderBy(Function(u) u.CreatedTime).ToList
            _userLogs.RemoveAll(Function(u) u.GroupChatKey = key)
            RemoveAllDeletedMessages(logs)
            Return logs
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return Nothing
    End Function
    'SERVER USER LOG
    Public Shared Function GetServerUserLogs(userID As Long,
                                             Optional ByRef reactLogs As Generic.List(Of OM.OMDB.DTO.UserLog) = Nothing,
                                             Optional ByRef lastMessageID As String = "",
                                             Optional ByRef lastMessageDate As Date = #1/1/1900#,
                                             Optional ByRef messageCount As Int32 = 0) As List(Of OM.OMDB.DTO.UserLog)
        Dim logs As List(Of OM.OMDB.DTO.UserLog) = Nothing
        Try
            If _serverUserLogs Is Nothing Then Return Nothing
            logs = _serverUserLogs.Where(Function(u) u.UserID = userID AndAlso Not u.IsReactMessage AndAlso Not u.IsVoteMessage).OrderBy(Function(u) u.CreatedTime).ThenBy(Function(u) u.OrderId).ToList
            reactLogs = FilterReactLogs(_serverUserLogs.Where(Function(u) u.UserID = userID AndAlso u.IsReactMessage).OrderBy(Function(u) u.CreatedTime).ToList)
            UpdateServerEmoji(logs, reactLogs)
            ' This user's cached entries are handed out once and removed, as in GetServerRoomLogs.
            _serverUserLogs.RemoveAll(Function(u) u.UserID = userID)
            Dim allLogs As List(Of OM.OMDB.DTO.UserLog)

            If _userLogs IsNot Nothing Then
                ' Left anti-join that keeps only handed-out logs whose MessageID is not in
                ' _userLogs. Only those are marked read below, and logs also collected by the sync
                ' keep their unread state.
                allLogs = (From s In logs
                           Group Join ul In _userLogs On s.MessageID Equals ul.MessageID Into loggroup = Group
                           From lg In loggroup.DefaultIfEmpty
                           Where lg Is Nothing
                           Select s).ToList()
            Else
                allLogs = logs
            End If

            If logs IsNot Nothing AndAlso logs.Count > 0 Then
                ' Outputs are set from the earliest log, and the count is taken before deleted
                ' messages are removed. Example: 10 logs with 2 deleted still report 10.
                lastMessageID = logs(0).MessageID
                lastMessageDate = OM.Common.Modcommon.ToDateTime(logs(0).CreatedTime)
                messageCount = logs.Count
            End If
            RemoveAllDeletedMessages(logs)
            For Each lg As OM.OMDB.DTO.UserLog In allLogs
                lg.IsUnread = False
            Next
            Return logs
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    '#End Region
End Class
