' Buffers chat messages that arrive during a sync, turns them into stored log records, and then
' opens or updates chat windows for the senders. InitQueue loads the read markers and creates the
' queue. AddQueue and AddQueueAndCheck fill the queue, or write each message at once when no queue
' exists. ProcessQueue calls SaveQueue, which parses, sorts and filters the batch and leaves the
' result in _userLogs, then asks the server for read state. OpenChatWindows uses _userLogs to show
' logs, mark them read and send delivery reports. Logs for earlier messages are held in
' _serverUserLogs until GetServerUserLogs or GetServerRoomLogs drains them for one chat.
Imports OM.OMDB.DTO
Imports OM.Packet.protocol
Imports System.Threading

''' <summary>
''' Every member is Shared, so this state is one per process; _autoDownloadWorkflowFiles is the only
''' field accessed under SyncLock.
''' </summary>
Public Class ChatLogHelper
    ''' <summary>
    ''' Nothing outside a sync; AddQueue and AddQueueAndCheck use this to choose between buffering a
    ''' message and saving it immediately.
    ''' </summary>
    Private Shared _elementQueue As Queue(Of OM.Packet.protocol.client.Message)
    ''' <summary>
    ''' Result of the last SaveQueue (or of AddUserLog), read and trimmed by OpenChatWindows and
    ''' GetServerGroupChatLogs.
    ''' </summary>
    Private Shared _userLogs As List(Of UserLog)
    ''' <summary>
    ''' Earlier-message logs held in memory when CHATLOG_SAVE is off; each user or room's entries
    ''' are removed once GetServerUserLogs or GetServerRoomLogs hands them out.
    ''' </summary>
    Private Shared _serverUserLogs As List(Of UserLog)
    ''' <summary>
    ''' React logs whose target message was not in the batch they came with, added back to reactLogs
    ''' on later calls to UpdateServerEmoji.
    ''' </summary>
    Private Shared _serverEmojiLogs As List(Of UserLog)
    ''' <summary>
    ''' Read markers, loaded by InitQueue only when Modcommon.Is_Above_1_5_0_Server is false, passed
    ''' to Actions.RequestReadMessages, then cleared by ClearValues.
    ''' </summary>
    Private Shared _sendLastReadMessageIDs() As String
    Private Shared _receiveLastReadMessageIDs() As String
    Private Shared _ackLastMessageIDs() As String
    ''' <summary>
    ''' Last activity log entry, used instead of the read markers when Is_Above_1_5_0_Server is
    ''' true.
    ''' </summary>
    Private Shared _activityLog As ActivityLog
    Private Shared _groupChatAckLastMessage As LastChatRoomLog
    ''' <summary>
    ''' Passed to GetAcknowledgementLastReadMessageID and then to RequestReadMessages for "A";
    ''' ClearValues sets it back to 0.
    ''' </summary>
    Private Shared _ackUserID As Long
    ''' <summary>
    ''' Expected number of queued messages; 0 means unknown, so AddQueueAndCheck never processes the
    ''' queue early.
    ''' </summary>
    Private Shared _totLogs As Short
    ''' <summary>
    ''' Set by AddUserLog so the next InitQueue keeps _userLogs.
    ''' </summary>
    Private Shared _newLogAdded As Boolean
    ''' <summary>
    ''' Lazily filled by GetLastMessageID; ClearLastMessageID forces a reload.
    ''' </summary>
    Private Shared _aLastMessageID() As RequestLogDetails
    ''' <summary>
    ''' Keys of chat windows opened by the current OpenChatWindows pass; emptied at the start and
    ''' end of that pass.
    ''' </summary>
    Private Shared _newChats As New List(Of String)
    ''' <summary>
    ''' Once true, ProcessQueue only reopens windows and skips the read-state requests.
    ''' </summary>
    Private Shared _isDoneOpenChats As Boolean
    ''' <summary>
    ''' Message IDs picked for automatic download; each ID is held once and removed when claimed.
    ''' </summary>
    Private Shared _autoDownloadWorkflowFiles As New List(Of String)
    ''' <summary>
    ''' Logs for messages deleted on the server, kept so later batches for the same chat can filter
    ''' them out.
    ''' </summary>
    Private Shared _serverDeletedMessageIDs As List(Of UserLog)

    ''' <summary>
    ''' Starts a new sync cycle; messages reach the queue only after this creates it.
    ''' </summary>
    Public Shared Sub InitQueue()
        Try
            ' Logs added through AddUserLog since the last cycle survive one InitQueue.
            If Not _newLogAdded Then
                _userLogs = Nothing
            End If
            _newLogAdded = False
            _isDoneOpenChats = False
            _serverUserLogs = Nothing
            _serverEmojiLogs = Nothing
            _serverDeletedMessageIDs = Nothing
            ' Drops the previous cycle's markers before the branch below loads new ones.
            ClearValues()
            If Modcommon.Is_Above_1_5_0_Server Then
                Dim strLastActivitySyncMessageID = Modcommon.OMDB.GetSettingsValue("LastSyncActivityMessageID ", "", True)
                _activityLog = Modcommon.OMLOGDB.GetLastActivityMessageID(strLastActivitySyncMessageID)
                ' If the saved sync ID no longer resolves to a log, the setting is cleared and the
                ' lookup is repeated with an empty ID.
                If _activityLog Is Nothing AndAlso Not String.IsNullOrEmpty(strLastActivitySyncMessageID) Then
                    Actions.ClearLastActivitySyncMessageID()
                    _activityLog = Modcommon.OMLOGDB.GetLastActivityMessageID("")
                End If
                ' The activity log has only a display name here, so the user ID is filled from the
                ' user collection when that name is found.
                If _activityLog IsNot Nothing AndAlso Not String.IsNullOrEmpty(_activityLog.DisplayName) Then
                    Dim usr = UserCollection.GetUserByName(_activityLog.DisplayName)
                    If usr IsNot Nothing Then
                        _activityLog.UserID = usr.UserId
                    End If
                End If
            Else
                _sendLastReadMessageIDs = Modcommon.OMLOGDB.GetLastReadMessageID("S")
                _receiveLastReadMessageIDs = Modcommon.OMLOGDB.GetLastReadMessageID("R")
                _ackLastMessageIDs = Modcommon.OMLOGDB.GetAcknowledgementLastReadMessageID(_ackUserID)
                _groupChatAckLastMessage = Modcommon.OMLOGDB.GetAcknowledgementGroupChatLastReadMessageID()
            End If
            ' A new queue replaces any earlier one, so entries left in the old queue are dropped.
            _elementQueue = New Queue(Of OM.Packet.protocol.client.Message)
        Catch ex As Exception
#If DEBUG Then
            ' Debug builds rethrow; release builds log and continue with whatever state was set
            ' before the failure.
            Throw
#End If
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the load in KeepLastMessageID fails, because that exception is logged
    ''' and not rethrown.
    ''' </summary>
    Public Shared Function GetLastMessageID() As RequestLogDetails()
        If (_aLastMessageID Is Nothing) Then
            KeepLastMessageID()
        End If
        Return _aLastMessageID
    End Function

    Public Shared Sub KeepLastMessageID()
        Try
            ' Reads from the log DB using the current OFFLINE_FILE_LIST; the result is cached
            ' until ClearLastMessageID runs.
            _aLastMessageID = Modcommon.OMLOGDB.GetLastMessageID(Modcommon.OFFLINE_FILE_LIST.ToArray)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearLastMessageID()
        Try
            ' The next GetLastMessageID reloads from the DB.
            _aLastMessageID = Nothing
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddAutoDownloadWorkflowFile(ByVal dtoUserLog As UserLog)
        Try
            ' Edits never start a download, and the client setting can turn the feature off.
            If dtoUserLog.IsEdit Then Return

            If ExClient.Client.IsDonotFileAutoDownload Then Return

            'Do not process offline file
            'Do not download old file
            If dtoUserLog.IsFile AndAlso dtoUserLog.ReplyMessageID = "5" AndAlso
                String.IsNullOrEmpty(dtoUserLog.FilePath) AndAlso
                Not Modcommon.OFFLINE_FILE_LIST.Contains(dtoUserLog.MessageID) AndAlso
                DateDiff(DateInterval.Day, OM.Common.Modcommon.ToDateTime(dtoUserLog.CreatedTime).Date, Now.Date) <= 7 AndAlso
                If(dtoUserLog.Type = "R", True, If(Not String.IsNullOrEmpty(dtoUserLog.GroupChatKey), False, dtoUserLog.UserID = ExClient.Client.UserId)) Then

                ' Reached only for a file log with ReplyMessageID "5", no local path, not on the
                ' offline list, and created at most 7 calendar days ago; for example, a log
                ' created 8 days ago gives DateDiff 8 and is skipped. Received logs qualify, while
                ' sent logs qualify only outside group chats and only for the current user.
                SyncLock _autoDownloadWorkflowFiles
                    ' The Contains check keeps each ID in the list once.
                    If Not _autoDownloadWorkflowFiles.Contains(dtoUserLog.MessageID) Then
                        _autoDownloadWorkflowFiles.Add(dtoUserLog.MessageID)
                    End If
                End SyncLock
            End If
        Catch ex As Exception
#If DEBUG Then
            Throw
#End If
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only for the first caller to claim an ID, because Remove deletes it; unknown
    ''' IDs give False.
    ''' </summary>
    Public Shared Function TakeAutoDownloadWorkflowFile(ByVal messageID As String) As Boolean
        Try
            SyncLock _autoDownloadWorkflowFiles
                Return _autoDownloadWorkflowFiles.Remove(messageID)
            End SyncLock
        Catch ex As Exception
#If DEBUG Then
            Throw
#End If
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' When no sync queue exists, the message is parsed and inserted into the DB at once through
    ''' SaveMessage.
    ''' </summary>
    Public Shared Sub AddQueue(ByVal m As OM.Packet.protocol.client.Message)
        Try
            If _elementQueue IsNot Nothing Then
                _elementQueue.Enqueue(m)
            Else
                SaveMessage(m)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Once the queue holds _totLogs messages, the pending "CHATLOGPROCESSQUEUE" task is removed
    ''' and the queue is processed on this thread. For example, with _totLogs 10, the tenth message
    ''' triggers processing; otherwise the task is added again with an argument of 3.
    ''' </summary>
    Public Shared Sub AddQueueAndCheck(ByVal m As OM.Packet.protocol.client.Message)
        Try
            If _elementQueue IsNot Nothing Then
                _elementQueue.Enqueue(m)
                If _totLogs > 0 AndAlso _elementQueue.Count >= _totLogs Then
                    ToDoIntervalTask.RemoveTask("CHATLOGPROCESSQUEUE")
                    TreadProcessQueue()
                Else
                    ToDoIntervalTask.Add("CHATLOGPROCESSQUEUE", AddressOf TreadProcessQueue, 3)
                End If
            Else
                SaveMessage(m)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Zero leaves AddQueueAndCheck relying only on the scheduled task.
    ''' </summary>
    Public Shared Sub SetTotalLogCount(ByVal cnt As Short)
        _totLogs = cnt
    End Sub

    ''' <summary>
    ''' Returns 0, the default Short, when no queue exists.
    ''' </summary>
    Public Shared Function QueueCount() As Short
        Try
            If _elementQueue IsNot Nothing Then
                Return CShort(_elementQueue.Count)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Sub ClearQueue()
        Try
            If _elementQueue IsNot Nothing Then
                ' The queue object is kept, so AddQueue continues to buffer after it is cleared.
                _elementQueue.Clear()
            End If
            ' Setting a Short to Nothing makes it 0, which turns off the count check in
            ' AddQueueAndCheck.
            _totLogs = Nothing
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs before InitQueue loads markers and after ProcessQueue sends its requests, so each
    ''' marker is used for one request; _groupChatAckLastMessage and _aLastMessageID are left as
    ''' they are.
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

    Private Shared Sub AddNewChat(ByVal key As String)
        _newChats.Add(key)
    End Sub

    ''' <summary>
    ''' True only between AddNewChat and the ClearNewChats at the end of OpenChatWindows.
    ''' </summary>
    Public Shared Function CheckNewChatsExists(ByVal key As String) As Boolean
        Return _newChats.Contains(key)
    End Function

    ''' <summary>
    ''' Target of the scheduled "CHATLOGPROCESSQUEUE" task; runs ProcessQueue on the calling thread.
    ''' </summary>
    Public Shared Sub TreadProcessQueue()
        Try
            ProcessQueue()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns at once; ProcessQueue runs later on a thread-pool thread.
    ''' </summary>
    Public Shared Sub TreadSaveSyncMessage(ByVal lastMessageId As String)
        Try
            ThreadPool.QueueUserWorkItem(AddressOf ProcessQueue)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' messageIDs lists logs that do not count as new (all others do); sendMessageIDs, when given,
    ''' marks matching logs read in windows that are already open. messageIDs must not be Nothing,
    ''' since it is used to build a HashSet; ProcessQueue passes an empty array.
    ''' </summary>
    Public Shared Sub OpenChatWindows(ByVal messageIDs() As String, Optional ByVal sendMessageIDs As List(Of String) = Nothing)
        Try
            ClearNewChats()
            ' During sync time nothing is opened, but _newChats has already been emptied.
            If Actions.IsSyncTime Then Return

            ' With no logs, only removed group chats are processed.
            If _userLogs Is Nothing OrElse _userLogs.Count = 0 Then
                NewGroupChatHelper.ProcessRemovedGroupChats(Nothing)
                Return
            End If

            Dim sendMessage As HashSet(Of String) = Nothing
            Dim sendMessageSet As HashSet(Of String)

            ' Group chat logs go to NewGroupChatHelper, and peer logs are dropped from the shared
            ' list for good.
            NewGroupChatHelper.OpenGroupChat((From m In _userLogs Where m.IsGroupChat).ToList)
            _userLogs = (From m In _userLogs Where Not m.IsPeer).ToList

            sendMessage = New HashSet(Of String)(messageIDs)
            sendMessageSet = Nothing

            If sendMessageIDs IsNot Nothing Then
                sendMessageSet = New HashSet(Of String)(sendMessageIDs)
            End If

            ' With an empty messageIDs, every log counts as new.
            Dim dtoSendMessages = (From m In _userLogs Where Not sendMessage.Contains(m.MessageID)).ToList
            ' Includes senders of group chat logs; those users find no entries in peerLog below.
            Dim chatUserIDs = (From m In _userLogs Select m.UserID).Distinct.ToArray

            Dim peerLog = (From m In _userLogs Where Not m.IsGroupChat).ToLookup(Function(m) m.UserID)
            Dim newLogs = dtoSendMessages.ToLookup(Function(m) m.UserID)

            Dim myID = ExClient.Client.UserId
            For Each userID As Object In chatUserIDs
                If userID IsNot Nothing Then
                    Dim cf As ChatMaster = Nothing
                    Dim ext As ExtendsChatArgs = Nothing
                    Dim uLog As List(Of UserLog) = Nothing

                    Dim firstNewLog As UserLog = Nothing
                    Dim lastNewLog As UserLog = Nothing

                    Dim u = UserCollection.GetUser(userID)
                    If u IsNot Nothing Then
                        Dim markedReadCount As Integer

                        ' uLog is in ascending time order, so firstNewLog is the oldest entry and
                        ' lastNewLog the newest.
                        uLog = peerLog(userID).OrderBy(Function(m) m.CreatedTime).ToList
                        firstNewLog = uLog.FirstOrDefault
                        lastNewLog = peerLog(userID).OrderByDescending(Function(m) m.CreatedTime).FirstOrDefault

                        If Modcommon.ICHAT_TABS.IsChatFormExsits(u.Key) Then
                            cf = Modcommon.ICHAT_TABS.GetChatForm(u.Key)
                        End If
                        Dim hasNewLogs As Boolean = False
                        Dim newLogCount As Integer = 0
                        Dim unReadLogsReceived As List(Of UserLog) = Nothing
                        Dim isSeenSentMessage As Boolean = False

                        ' When the newest log in the chat has Type "S", the received logs are
                        ' marked read instead of counted.
                        If lastNewLog IsNot Nothing AndAlso lastNewLog.Type = "S" Then
                            isSeenSentMessage = True
                        End If

                        If dtoSendMessages IsNot Nothing Then
                            ' In the chat with oneself, new logs are those with ReplyMessageID
                            ' "5", and the sent-message rule does not apply.
                            If userID = myID Then
                                unReadLogsReceived = (From m In newLogs(userID) Where m.ReplyMessageID = "5").OrderBy(Function(m) m.CreatedTime).ToList
                                isSeenSentMessage = False

                                If unReadLogsReceived IsNot Nothing AndAlso unReadLogsReceived.Count > 0 Then
                                    hasNewLogs = True
                                End If
                            Else
                                unReadLogsReceived = (From m In newLogs(userID) Where m.Type = "R").OrderBy(Function(m) m.CreatedTime).ToList
                            End If
                        End If
                        If unReadLogsReceived IsNot Nothing Then
                            newLogCount = unReadLogsReceived.Count()

                            ' For example, 3 new received logs with a newest log of Type "S" give
                            ' newLogCount 0, and every received log from that user in _userLogs is
                            ' stored as read.
                            If isSeenSentMessage AndAlso newLogCount > 0 Then
                                newLogCount = 0
                                ' Select changes the shared UserLog objects as it enumerates, and
                                ' ToList forces that to run. It marks this user's received logs
                                ' in _userLogs as read, and those logs are then written back.
                                Dim logs = (From m In _userLogs Where m.UserID = userID AndAlso m.Type = "R").Select(Function(m)
                                                                                               m.IsUnread = False
                                                                                               Return m
                                                                                           End Function).ToList
                                If logs.Count > 0 Then
                                    Modcommon.OMLOGDB.UpdateUnreadMessages(logs)
                                End If
                            End If
                        End If

                        ' Window already open: logs are appended there, and no delivery report is
                        ' sent from this branch.
                        If cf IsNot Nothing Then
                            ext = Modcommon.ICHAT_TABS.GetExtendsArg(cf, u.Key)
                            If uLog IsNot Nothing Then
                                If sendMessageIDs IsNot Nothing AndAlso sendMessageIDs.Count > 0 Then
                                    'To mark as read if user has already opened the chatform
                                    Dim lst = (From m In uLog Where sendMessageSet.Contains(m.MessageID) OrElse sendMessage.Contains(m.MessageID)).ToList
                                    If lst IsNot Nothing Then
                                        ' Counts the logs just marked read, so the check below can
                                        ' tell whether any unread log remains.
                                        markedReadCount = lst.Count
                                        For Each s In lst
                                            s.IsUnread = False
                                        Next
                                    End If
                                End If
                                cf.AppendLogsToHtml(ext, uLog)

                                ' Emoji conversion runs only when some log is still unread after
                                ' marking, there are new received logs, and the newest log is not
                                ' a sent one. For example, uLog.Count 5 with markedReadCount 5
                                ' skips it.
                                If lastNewLog IsNot Nothing AndAlso uLog IsNot Nothing AndAlso uLog.Count > 0 AndAlso
                                    markedReadCount <> uLog.Count AndAlso
                                    newLogCount > 0 AndAlso
                                    Not isSeenSentMessage Then

                                    If userID <> ExClient.Client.UserId Then
                                        Dim p = Actions.ParseLogToMessage(lastNewLog)
                                        If p IsNot Nothing Then
                                            cf.ChangeEmojiMsgToCodeIntab(ext, p, False)
                                        End If
                                    End If
                                End If

                                ' lastNewLog is set whenever uLog has entries, since both come
                                ' from the same peerLog group.
                                If uLog IsNot Nothing AndAlso uLog.Count > 0 AndAlso (lastNewLog.IsReactMessage OrElse lastNewLog.IsVoteMessage) Then
                                    If lastNewLog.UserID <> ExClient.Client.UserId Then
                                        cf.ShowReactNotify(ext, lastNewLog.MessageID, u.Name,
                                                           lastNewLog.Message,
                                                           lastNewLog.TableName,
                                                           Nothing,
                                                           lastNewLog.IsVoteMessage)
                                    End If
                                End If
                            End If
                        ElseIf newLogCount <> 0 Then
                            ' The delivery report is sent even when the window is not opened
                            ' below.
                            SendDisplayReport(unReadLogsReceived, u)
                            ' A window opens unless the newest log was sent, or the chat is with
                            ' oneself and has no logs with ReplyMessageID "5".
                            If (isSeenSentMessage OrElse (userID = ExClient.Client.UserId AndAlso Not hasNewLogs)) = False Then
                                ' If every new log is a deleted message, no window is opened for
                                ' that user.
                                RemoveDeletedMessages(unReadLogsReceived)

                                If unReadLogsReceived.Count = 0 Then Continue For

                                ' New windows are recorded in _newChats so CheckNewChatsExists can
                                ' report them while this pass runs.
                                cf = Actions.OpenChatWindow(u, False, True, "", "", "")
                                ext = Modcommon.ICHAT_TABS.GetExtendsArg(cf, u.Key)
                                AddNewChat(u.Key)
                                'Show unread logs in new Chat
                                If firstNewLog IsNot Nothing Then
                                    ' Without CHATLOG_SAVE the logs exist only in memory, so they
                                    ' are appended to the window; otherwise only a bottom notice
                                    ' is shown.
                                    If Not Modcommon.CHATLOG_SAVE Then
                                        If uLog IsNot Nothing AndAlso uLog.Count > 0 Then
                                            cf.AppendLogsToHtml(ext, uLog)
                                        End If
                                    Else
                                        cf.ShowNotifyBottom(ext)
                                    End If
                                End If

                                'Show message notifications for new Chat
                                If uLog IsNot Nothing AndAlso uLog.Count > 0 AndAlso (lastNewLog.IsReactMessage OrElse lastNewLog.IsVoteMessage) Then
                                    If lastNewLog.UserID <> ExClient.Client.UserId Then
                                        cf.ShowReactNotify(ext, lastNewLog.MessageID, u.Name,
                                                           lastNewLog.Message, lastNewLog.TableName, Nothing, lastNewLog.IsVoteMessage)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' Later ProcessQueue calls now only reopen windows.
            _isDoneOpenChats = True
            ClearNewChats()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works in place: each received edit with an empty message removes every log sharing its ID,
    ''' including the original. For example, a log with ID 42 and an empty edit with ID 42 are both
    ''' removed.
    ''' </summary>
    Public Shared Function RemoveDeletedMessages(ByVal unSeenLogs As List(Of UserLog))
        Try
            Dim editMessages = (From m In unSeenLogs Where m.Type = "R" AndAlso m.IsEdit AndAlso String.IsNullOrEmpty(m.Message)).ToList
            If editMessages IsNot Nothing Then
                For Each c In editMessages
                    unSeenLogs.RemoveAll(Function(m) m.MessageID = c.MessageID)
                Next
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Like RemoveDeletedMessages but for any Type; it also records the deletions in
    ''' _serverDeletedMessageIDs.
    ''' </summary>
    Public Shared Function RemoveAllDeletedMessages(ByVal unSeenLogs As List(Of UserLog))
        Try
            Dim editMessages = (From m In unSeenLogs Where m.IsEdit AndAlso String.IsNullOrEmpty(m.Message)).ToList
            Dim editMessageIDs As String()

            If editMessages IsNot Nothing Then
                editMessageIDs = (From m In editMessages Select m.MessageID).ToArray
                unSeenLogs.RemoveAll(Function(m) editMessageIDs.Contains(m.MessageID))
                If editMessages.Count > 0 Then
                    If _serverDeletedMessageIDs Is Nothing Then
                        _serverDeletedMessageIDs = New List(Of UserLog)
                    End If
                    _serverDeletedMessageIDs.AddRange(editMessages)
                End If
            End If

            ' Removes messages deleted in earlier batches, for when the original and the deleting
            ' edit arrive in different calls.
            If _serverDeletedMessageIDs IsNot Nothing Then
                editMessageIDs = (From m In _serverDeletedMessageIDs Select m.MessageID).ToArray
                unSeenLogs.RemoveAll(Function(m) editMessageIDs.Contains(m.MessageID))
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' A key that Modcommon.UserID maps to a nonzero ID clears that user's entries, any other
    ''' non-empty key is treated as a group chat key, and an empty key discards the whole list.
    ''' </summary>
    Public Shared Sub ClearServerDeletedMessageIDs(Optional ByVal key As String = "")
        Try
            Dim intUID As Long = 0
            Dim strGRPKey As String = ""
            If _serverDeletedMessageIDs Is Nothing Then Return
            If Not String.IsNullOrEmpty(key) Then
                intUID = Modcommon.UserID(key)
                If intUID = 0 Then
                    strGRPKey = key
                End If
            End If
            If intUID > 0 Then
                _serverDeletedMessageIDs.RemoveAll(Function(m) m.UserID = intUID)
            ElseIf Not String.IsNullOrEmpty(strGRPKey) Then
                _serverDeletedMessageIDs.RemoveAll(Function(m) m.GroupChatKey = strGRPKey)
            Else
                _serverDeletedMessageIDs = Nothing
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends delivery reports for the given logs to u.JKey, with their message IDs joined by
    ''' commas.
    ''' </summary>
    Private Shared Sub SendDisplayReport(ByVal unSeenLogs As List(Of UserLog), ByVal u As LUser)
        Try
            Dim tbName As String = String.Empty
            Dim lastTbName As String = String.Empty
            Dim sb As New Text.StringBuilder
            For Each l In unSeenLogs
                tbName = Modcommon.OMLOGDB.CTableName(OM.Common.Modcommon.ToDateTime(l.CreatedTime))

                If Not String.IsNullOrEmpty(lastTbName) AndAlso tbName <> lastTbName Then
                    ' Removes the trailing comma, so IDs "a" and "b" are sent as "a,b".
                    sb.Remove(sb.Length - 1, 1)
                    MessageAcknowledgement.SendDeliveryReport(u.JKey, sb.ToString, lastTbName)
                    lastTbName = tbName
                    sb.Clear()
                End If
                sb.AppendFormat("{0},", l.MessageID)
            Next

            If sb.Length > 0 Then
                sb.Remove(sb.Length - 1, 1)
                MessageAcknowledgement.SendDeliveryReport(u.JKey, sb.ToString, lastTbName)
                sb.Clear()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' SaveQueue runs first so _userLogs holds this batch before windows are opened or read state
    ''' is requested.
    ''' </summary>
    Public Shared Sub ProcessQueue()
        Try
            SaveQueue()
            If _isDoneOpenChats Then
                ' Empty exclusion list: every log counts as new. The return skips ClearValues.
                OpenChatWindows(New String() {})
                Return
            ElseIf Modcommon.Is_Above_1_5_0_Server Then
                ActivityLogHelper.RequestActivityLog(_activityLog)
            Else
                ' Older servers get separate requests for acknowledged ("A"), sent ("S") and
                ' received ("R") markers, plus one for group chat acknowledgements.
                Actions.RequestReadMessages("A", _ackLastMessageIDs, _ackUserID)
                Actions.RequestReadMessages("S", _sendLastReadMessageIDs, 0)
                Actions.RequestReadMessages("R", _receiveLastReadMessageIDs, 0)
                ChatRoom.RequestAcknowledgedGroupChatMessageIDLog(_groupChatAckLastMessage)
            End If
            ClearValues()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a reply to a request for earlier messages, then runs the pending task registered
    ''' under the message ID.
    ''' </summary>
    Public Shared Sub ProcessPreviousMessageQueue(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            Modcommon.LOADED_PREV_MESSAGE = True
            Dim from As String = String.Empty
            If msg.From IsNot Nothing Then
                from = msg.From.Bare
            End If
            ' The previous-message mode skips sync trimming and auto-download; without
            ' CHATLOG_SAVE, the logs go to _serverUserLogs.
            SaveQueue(True)
            If Modcommon.CHATLOG_SAVE Then
                ' With CHATLOG_SAVE on, SaveQueue has stored the logs and set _userLogs; clearing
                ' it keeps them from being opened as new chats.
                _userLogs = Nothing
            End If
            ' The task runs only if a window for the sender's bare address is open or a
            ' new-message task exists for msg.Id; the "tcnt" attribute is passed to it as Arg1.
            If Modcommon.ICHAT_TABS.IsGroupChatFormExsits(from) OrElse Modcommon.ICHAT_TABS.IsChatFormExsits(from) OrElse ToDoTask.IsNewMessageTask(msg.Id) Then
                Dim nTaskinfo = ToDoTask.GetTask(msg.Id)
                If nTaskinfo IsNot Nothing Then
                    nTaskinfo.Arg1 = msg.GetAttribute("tcnt")
                    ToDoTask.DoTask(msg.Id)
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Drains the queue into UserLog records, keeping the final list in _userLogs or
    ''' _serverUserLogs, and writing it to the DB when CHATLOG_SAVE is on.
    ''' </summary>
    Private Shared Sub SaveQueue(Optional ByVal isPreviousMessage As Boolean = False)
        Try
            Dim dtoUserLogs As New List(Of UserLog)
            Dim logDetail As SaveLogDetail
            Dim saveLogDetails As New List(Of SaveLogDetail)
            Dim retryLogDetails As New List(Of SaveLogDetail)
            Dim owner As String = ExClient.Client.Displayname

            If _elementQueue IsNot Nothing AndAlso _elementQueue.Count > 0 Then
                Dim m As OM.Packet.protocol.client.Message

                While _elementQueue.Count > 0
                    m = _elementQueue.Dequeue
                    logDetail = Actions.ParseMessageLog(m)
                    ' Messages that fail to parse are dropped.
                    If logDetail Is Nothing Then Continue While
                    saveLogDetails.Add(logDetail)
                    If m.HasAttribute("retry") Then retryLogDetails.Add(logDetail)
                End While

                ' Sorts by time, with OrderId breaking ties between logs created at the same time.
                saveLogDetails = (From logs In saveLogDetails Order By logs.CreatedTime, logs.OrderId).ToList

                For Each l In saveLogDetails
                    Dim messageID = l.messageId

                    If retryLogDetails.Contains(l) Then
                        'Yes Retry then check exists
                        If Modcommon.OMLOGDB.CheckLogExists(l.TableName, l.UserID, l.messageId, l.CreatedTime) Then
                            Continue For
                        End If
                    End If

                    ' With CHATLOG_SAVE, an edit is skipped when the DB already holds the last
                    ' edit in this batch for that ID with the same text.
                    If l.IsEdit Then
                        If Modcommon.CHATLOG_SAVE Then
                            'For schedule
                            Dim preLog = saveLogDetails.Where(Function(log) log.messageId = messageID AndAlso log.IsEdit).LastOrDefault
                            If preLog Is Nothing Then preLog = saveLogDetails.Where(Function(log) log.messageId = messageID).LastOrDefault
                            If Modcommon.OMLOGDB.CheckLogExists(preLog.TableName, preLog.UserID, preLog.messageId, preLog.CreatedTime, preLog.Message) Then Continue For
                        End If
                    End If

                    Dim dtoUserLog = Actions.ParseLogToDTOLog(l)
                    ' Peer chat logs: IsUnread is False for IsPeer logs and True for the rest;
                    ' group chat logs keep the parsed value.
                    If dtoUserLog.IsGroupChat = False Then
                        dtoUserLog.IsUnread = Not dtoUserLog.IsPeer
                    End If
                    ' Edits, reactions and votes are always kept. Other logs are kept only if no
                    ' plain log with the same ID has been added, and a log on the offline file
                    ' list only if it is a file. For example, a second plain log with ID "x" is
                    ' dropped.
                    If (dtoUserLog.IsEdit OrElse dtoUserLog.IsReactMessage OrElse dtoUserLog.IsVoteMessage) OrElse
                        (If((From u In dtoUserLogs Where Not u.IsEdit AndAlso Not u.IsReactMessage AndAlso Not u.IsVoteMessage AndAlso u.MessageID = dtoUserLog.MessageID).Count = 0, If(Not Modcommon.OFFLINE_FILE_LIST.Contains(dtoUserLog.MessageID), True, dtoUserLog.IsFile), False)) Then

                        If dtoUserLog.IsUnread AndAlso Not isPreviousMessage Then
                            Actions.AssignOfflineFilePath(dtoUserLog)
                        End If

                        If Not isPreviousMessage Then AddAutoDownloadWorkflowFile(dtoUserLog)
                        dtoUserLogs.Add(dtoUserLog)
                    End If
                Next

                ' Sorts by time again; LINQ ordering is stable, so logs created at the same time
                ' keep their OrderId order.
                dtoUserLogs = (From log In dtoUserLogs Order By log.CreatedTime).ToList

                If Not isPreviousMessage Then
                    TrimSyncLogs(dtoUserLogs)
                End If

                ' Returns before ClearQueue, so _totLogs stays as it was; the loop above has
                ' already emptied the queue.
                If Not Modcommon.CHATLOG_SAVE Then
                    If isPreviousMessage Then
                        If _serverUserLogs Is Nothing Then
                            _serverUserLogs = dtoUserLogs
                        Else
                            _serverUserLogs.AddRange(dtoUserLogs)
                        End If
                        Return
                    End If
                End If

                If dtoUserLogs.Count > 0 Then
                    If Modcommon.CHATLOG_SAVE Then
                        Dim editedMessageIDs As List(Of String) = Nothing
                        ' When the insert reports edited IDs, react and vote logs for those IDs
                        ' are removed from the in-memory list.
                        Modcommon.OMLOGDB.InsertUserLogTable(dtoUserLogs, True, editedMessageIDs, owner)
                        If editedMessageIDs IsNot Nothing AndAlso editedMessageIDs.Count > 0 Then

                            'Remove old deleted message id in group chat or peer chat for schedule service
                            dtoUserLogs = (From l In dtoUserLogs Where ((l.IsReactMessage Is Nothing AndAlso l.IsVoteMessage Is Nothing) OrElse (Not l.IsReactMessage AndAlso Not l.IsVoteMessage)) OrElse
                                           ((l.IsReactMessage OrElse l.IsVoteMessage) AndAlso Not editedMessageIDs.Contains(l.MessageID))).ToList

                            ' Drops logs created at or before the last activity sync message when
                            ' that message is in this batch. For example, if that message was
                            ' created at 10:00, only logs after 10:00 remain.
                            Dim strLastActivitySyncMessageID = Modcommon.OMDB.GetSettingsValue("LastSyncActivityMessageID ", "", True)
                            Dim firstActivitySyncLog = (From log In dtoUserLogs Where log.MessageID = strLastActivitySyncMessageID AndAlso Not log.IsEdit).FirstOrDefault

                            If firstActivitySyncLog IsNot Nothing Then
                                dtoUserLogs = (From log In dtoUserLogs Where log.CreatedTime > firstActivitySyncLog.CreatedTime).ToList
                            End If
                        End If
                    End If

                    ' An empty batch leaves _userLogs unchanged.
                    _userLogs = dtoUserLogs
                End If
            End If
            ClearQueue()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes plain logs whose IDs appear in the sync message log, which holds IDs separated by
    ''' CRLF; edits, reactions and votes stay. The file is deleted afterwards, so its IDs affect one
    ''' batch only.
    ''' </summary>
    Private Shared Sub TrimSyncLogs(ByVal dtoUserLogs As List(Of UserLog))
        Try
            Dim strSyncLogs = OM.OMDB.SyncMessageLog.Read
            If Not String.IsNullOrEmpty(strSyncLogs) Then
                Dim lists = Split(strSyncLogs, vbCrLf)
                If lists.Count > 0 Then
                    dtoUserLogs.RemoveAll(Function(m) m.IsEdit = False AndAlso m.IsReactMessage = False AndAlso m.IsVoteMessage = False AndAlso lists.Contains(m.MessageID))
                End If
            End If
            OM.OMDB.SyncMessageLog.DeleteFile()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one message straight to the log table chosen when it is parsed, without sorting or
    ''' filtering.
    ''' </summary>
    Private Shared Sub SaveMessage(ByVal m As OM.Packet.protocol.client.Message)
        Try
            Dim log As SaveLogDetail = Actions.ParseMessageLog(m)
            If log Is Nothing Then Return

            Modcommon.OMLOGDB.InsertUserLogTable(log.TableName, Actions.ParseLogToDTOLog(log))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hands out and removes the buffered logs for one room. The result is sorted by time and
    ''' OrderId, has deleted messages removed, and is marked read. reactLogs receives the room's
    ''' current reactions. Returns Nothing when nothing is buffered.
    ''' </summary>
    Public Shared Function GetServerRoomLogs(ByVal roomKey As String,
                                             Optional ByRef reactLogs As List(Of UserLog) = Nothing,
                                             Optional ByRef lastMessageID As String = "",
                                             Optional ByRef lastMessageDate As Date = #1/1/1900#,
                                             Optional ByRef messageCount As Integer = 0) As List(Of UserLog)
        Try
            If _serverUserLogs IsNot Nothing Then
                Dim dtologIDs = (From u In _serverUserLogs Where u.GroupChatKey = roomKey AndAlso Not u.IsReactMessage AndAlso Not u.IsVoteMessage Order By u.CreatedTime, u.OrderId Select u).ToList

                reactLogs = FilterReactLogs((From u In _serverUserLogs Where u.GroupChatKey = roomKey AndAlso u.IsReactMessage Order By u.CreatedTime Select u).ToList)
                UpdateServerEmoji(dtologIDs, reactLogs)

                ' Removes every entry for the room, including reactions and votes, so a second
                ' call returns an empty list.
                _serverUserLogs.RemoveAll(Function(u) u.GroupChatKey = roomKey)

                RemoveAllDeletedMessages(dtologIDs)

                For Each log In dtologIDs
                    log.IsUnread = False
                Next
                Return dtologIDs
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Keeps reactions whose target message is not in sLogs, so a later batch can pair them. For
    ''' example, messages {1,2} and reactions on {2,3} give a missing set {3}, and the reaction on 3
    ''' is stashed. Stashed reactions are added to reactLogs, and those whose target is now present
    ''' leave the stash.
    ''' </summary>
    Private Shared Sub UpdateServerEmoji(ByVal sLogs As List(Of UserLog), ByRef reactLogs As List(Of UserLog))
        Try
            Dim reactMessages() As String = {}
            If reactLogs IsNot Nothing Then
                reactMessages = (From c In reactLogs Select c.MessageID).Distinct.ToArray
            End If

            Dim nonReactMessages() As String = (From c In sLogs Select c.MessageID).Distinct.ToArray
            Dim missingReactMsgs() As String = (From c In reactMessages Where Not nonReactMessages.Contains(c)).ToArray

            If _serverEmojiLogs Is Nothing Then _serverEmojiLogs = New List(Of UserLog)
            If _serverEmojiLogs.Count > 0 Then
                If reactLogs Is Nothing Then reactLogs = New List(Of UserLog)
                reactLogs.AddRange(_serverEmojiLogs)
                _serverEmojiLogs.RemoveAll(Function(c) nonReactMessages.Contains(c.MessageID))
            End If
            If missingReactMsgs IsNot Nothing AndAlso missingReactMsgs.Count > 0 Then
                _serverEmojiLogs.AddRange((From c In reactLogs Where missingReactMsgs.Contains(c.MessageID)).ToArray)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both filters apply when both a user ID and a room key are given.
    ''' </summary>
    Public Shared Sub RemoveReactLogs(Optional ByVal userID As Long = 0, Optional ByVal roomKey As String = "")
        Try
            If _serverEmojiLogs Is Nothing OrElse _serverEmojiLogs.Count = 0 Then Return
            If userID > 0 Then
                _serverEmojiLogs.RemoveAll(Function(u) u.UserID = userID)
            End If
            If Not String.IsNullOrEmpty(roomKey) Then
                _serverEmojiLogs.RemoveAll(Function(u) u.GroupChatKey = roomKey)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the reactions in time order so the latest state from each sender wins. An earlier
    ''' reaction on the same message from the same user or name is replaced, and a reaction with an
    ''' empty message works as a removal. For example, "x" and then "" from one sender on message 5
    ''' leaves nothing. Returns Nothing for empty input.
    ''' </summary>
    Private Shared Function FilterReactLogs(ByVal reactLogs As List(Of UserLog)) As List(Of UserLog)
        Try

            If reactLogs Is Nothing OrElse reactLogs.Count = 0 Then Return Nothing
            Dim unDeletedLogs As New List(Of UserLog)
            For Each log In reactLogs
                If (From l In unDeletedLogs Where l.MessageID = log.MessageID AndAlso
                        ((Not String.IsNullOrEmpty(log.UserID) AndAlso l.UserID = log.UserID) OrElse
                         (Not String.IsNullOrEmpty(log.FromName) AndAlso l.FromName = log.FromName))).Count > 0 Then
                    unDeletedLogs.RemoveAll(Function(l) l.MessageID = log.MessageID AndAlso l.FromName = log.FromName)
                End If
                If Not String.IsNullOrEmpty(log.Message) Then

                    unDeletedLogs.Add(log)
                End If
            Next
            Return unDeletedLogs
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Sub AddUserLog(ByVal uLog As UserLog)
        Try
            ' Sets _newLogAdded so the next InitQueue keeps this list.
            If _userLogs Is Nothing Then _userLogs = New List(Of UserLog)
            _userLogs.Add(uLog)
            _newLogAdded = True
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the group's logs out of _userLogs, so each one is returned at most once, and removes
    ''' deleted messages from them.
    ''' </summary>
    Public Shared Function GetServerGroupChatLogs(ByVal key As String) As List(Of UserLog)
        Try
            If _userLogs IsNot Nothing Then
                Dim lst = (From u In _userLogs Where u.GroupChatKey = key Order By u.CreatedTime).ToList
                _userLogs.RemoveAll(Function(u) u.GroupChatKey = key)
                RemoveAllDeletedMessages(lst)
                Return lst
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same as GetServerRoomLogs but for one user. It also reports the oldest buffered log's ID and
    ''' date, and the count of logs before deleted messages are removed.
    ''' </summary>
    Public Shared Function GetServerUserLogs(ByVal userID As Long,
                                             Optional ByRef reactLogs As List(Of UserLog) = Nothing,
                                             Optional ByRef lastMessageID As String = "",
                                             Optional ByRef lastMessageDate As Date = #1/1/1900#,
                                             Optional ByRef messageCount As Integer = 0) As List(Of UserLog)
        Try
            If _serverUserLogs IsNot Nothing Then
                Dim dtologIDs = (From u In _serverUserLogs Where u.UserID = userID AndAlso Not u.IsReactMessage AndAlso Not u.IsVoteMessage Order By u.CreatedTime, u.OrderId Select u).ToList

                reactLogs = FilterReactLogs((From u In _serverUserLogs Where u.UserID = userID AndAlso u.IsReactMessage Order By u.CreatedTime Select u).ToList)
                UpdateServerEmoji(dtologIDs, reactLogs)
                _serverUserLogs.RemoveAll(Function(u) u.UserID = userID)
                ' Left anti-join: keeps only logs whose IDs are not in _userLogs, so logs that
                ' arrived as new in this sync keep their unread state.
                Dim seenLogs = If(_userLogs IsNot Nothing, (From u In dtologIDs Group Join l In _userLogs
                                                        On u.MessageID Equals l.MessageID Into loggroup = Group
                                                            From lg In loggroup.DefaultIfEmpty
                                                            Where lg Is Nothing Select u).ToList, dtologIDs)

                ' The list is sorted ascending, so index 0 is the oldest log; if there are no
                ' logs, the ByRef values are not changed.
                If dtologIDs IsNot Nothing AndAlso dtologIDs.Count > 0 Then
                    lastMessageID = dtologIDs(0).MessageID
                    lastMessageDate = OM.Common.Modcommon.ToDateTime(dtologIDs(0).CreatedTime)
                    messageCount = dtologIDs.Count
                End If

                RemoveAllDeletedMessages(dtologIDs)

                For Each seen In seenLogs
                    seen.IsUnread = False
                Next

                Return dtologIDs
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
End Class
