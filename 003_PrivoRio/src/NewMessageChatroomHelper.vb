' Buffers incoming chatroom message packets in a shared queue, then turns them into user log
' records, writes the new ones to the log database and shows them in chatroom windows.
' AddQueueAndCheck processes the batch at once when the count set by SetTotalLogCount is reached.
' Otherwise it schedules TreadProcessQueue under the "CHATROOMLOGPROCESSQUEUE" task key.
' ProcessQueue parses and de-duplicates the messages, drops already stored ones through
' TrimUserLogs, inserts the rest and keeps them in _userLogs. It then clears the queue and either
' requests acknowledged message IDs or calls OpenChatroom. OpenChatroom pairs _userLogs with the
' room keys registered through AddChatroom, and every field is Shared, so all callers share one
' queue and one room list.
Imports OM.Packet
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.Packet.protocol.client
Imports PrivoRio.Common
Imports OM.RD
Imports OM.ChatCommands

Public Class NewMessageChatroomHelper

    ''' <summary>
    ''' Stays Nothing until InitQueue runs; while it is Nothing, AddQueue and AddQueueAndCheck pass
    ''' each message straight to SaveLog instead of buffering it.
    ''' </summary>
    Private Shared _elementQueue As Queue(Of OM.Packet.protocol.client.Message)
    ''' <summary>
    ''' Result of the last ProcessQueue run, read by OpenChatroom; set to Nothing by ClearChatroom
    ''' and when ProcessQueue finds it is sync time.
    ''' </summary>
    Private Shared _userLogs As List(Of UserLog)
    ''' <summary>
    ''' Expected number of messages in the current batch; 0 means unknown, so the batch is processed
    ''' only by the scheduled task. ClearQueue resets it to 0.
    ''' </summary>
    Private Shared _totLogs As Int16
    ''' <summary>
    ''' OpenChatroom drops logs for a room not yet shown that are not newer than the matching
    ''' entry's LastMessageDate; entries match on ChatRoomKey or NewChatRoomKey.
    ''' </summary>
    Public Shared LastSeenChatrooms As New List(Of OM.OMDB.DTO.ChatRoom)
    ''' <summary>
    ''' Room keys waiting for OpenChatroom; AddChatroom keeps them unique and OpenChatroom empties
    ''' the list after one pass.
    ''' </summary>
    Private Shared _chatrooms As New List(Of String)
    ''' <summary>
    ''' Creates the queue only once; later calls keep the existing queue and its pending messages.
    ''' </summary>
    Public Shared Sub InitQueue()
        If IsNothing(_elementQueue) Then
            _elementQueue = New Queue(Of OM.Packet.protocol.client.Message)
        End If
    End Sub

    Public Shared Sub AddQueue(m As OM.Packet.protocol.client.Message)
        Try
            If Not IsNothing(_elementQueue) Then
                _elementQueue.Enqueue(m)
            Else

                ' Without a queue the message is saved one at a time and is never de-duplicated or
                ' trimmed.
                SaveLog(ExClient.Client(), m)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' add to queue and check whether already added all elements
    ''' </summary>
    ''' <param name="m">Message</param>
    ''' <remarks></remarks>
    Public Shared Sub AddQueueAndCheck(m As OM.Packet.protocol.client.Message)
        Try
            If Not IsNothing(_elementQueue) Then
                _elementQueue.Enqueue(m)
                ' Example: after SetTotalLogCount(3), the third enqueue makes Count 3 >= 3, so the
                ' pending task is removed and the batch is processed on the calling thread. With
                ' only two queued, the task is added again under the same key with interval 2.
                If _totLogs > 0 AndAlso _elementQueue.Count >= _totLogs Then
                    ToDoIntervalTask.RemoveTask("CHATROOMLOGPROCESSQUEUE")
                    TreadProcessQueue()
                Else
                    ToDoIntervalTask.Add("CHATROOMLOGPROCESSQUEUE", AddressOf TreadProcessQueue, 2)
                End If
            Else
                SaveLog(ExClient.Client(), m)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the threshold AddQueueAndCheck compares against; it should be set before the batch
    ''' arrives, because an earlier message only schedules the task.
    ''' </summary>
    Public Shared Sub SetTotalLogCount(ByVal cnt As Int16)
        _totLogs = cnt
    End Sub

    Public Shared Sub ClearQueue()
        Try
            ' Reset comes before the null check, so a stale count never carries over even when no
            ' queue exists.
            _totLogs = 0
            If IsNothing(_elementQueue) Then Return
            _elementQueue.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function QueueCount() As Int16
        Try
            If Not IsNothing(_elementQueue) Then
                Return _elementQueue.Count
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        ' In this Int16 function Nothing becomes 0, so a missing queue and an exception both
        ' report 0.
        Return Nothing
    End Function

    Public Shared Sub TreadProcessQueue()
        Try
            ProcessQueue()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub ProcessQueue()
        Try
            If IsNothing(_elementQueue) Then Return
            Dim dtoUserLogs As New List(Of UserLog)
            If _elementQueue.Count > 0 Then
                While _elementQueue.Count > 0
                    Dim msgLog = ParseMessageLog(_elementQueue.Dequeue())
                    If Not IsNothing(msgLog) Then
                        Dim item = ParseLogToDTOLog(msgLog)
                        ' Edits, reactions and votes are kept even when their MessageID already
                        ' appeared in this batch. Other messages are kept only on the first
                        ' occurrence of their ID. An ID in OFFLINE_FILE_LIST is kept only when the
                        ' log is a file.
                        If item.IsEdit OrElse item.IsReactMessage OrElse item.IsVoteMessage OrElse (Not dtoUserLogs.Any(Function(log) log.MessageID = item.MessageID) AndAlso (Not OFFLINE_FILE_LIST.Contains(item.MessageID) OrElse item.IsFile)) Then
                            If OFFLINE_FILE_LIST.Contains(item.MessageID) Then
                                AssignOfflineFilePath(item)
                            End If
                            '-------Check & add to Document & Media Auto download workflow.
                            ChatLogHelper.AddAutoDownloadWorkflowFile(item)
                            dtoUserLogs.Add(item)
                        End If
                    End If
                End While

                If dtoUserLogs.Count > 0 Then
                    ' Time order, with OrderId breaking ties between logs that share a
                    ' CreatedTime.
                    dtoUserLogs = dtoUserLogs.OrderBy(Function(log) log.CreatedTime).ThenBy(Function(log) log.OrderId).ToList()
                    dtoUserLogs = TrimUserLogs(dtoUserLogs)
                    If Not IsNothing(dtoUserLogs) AndAlso dtoUserLogs.Count > 0 Then
                        'Filter NotExcludedUserLogs
                        Dim notExcLogs As List(Of String) = Nothing
                        ' When CHATLOG_SAVE is False, copies with an empty Message are inserted,
                        ' so the text is not stored while dtoUserLogs keeps it for display.
                        ' OrderId is not copied into these copies.
                        Dim UserLogs As List(Of UserLog) = If(CHATLOG_SAVE,
                                                              dtoUserLogs,
                                                              dtoUserLogs.Select(Function(log) New UserLog() With {.CreatedTime = log.CreatedTime, .UserID = log.UserID, .Type = log.Type, .FromName = log.FromName,
                                                                                           .ToName = log.ToName, .MsgFormat = log.MsgFormat, .MessageID = log.MessageID,
                                                                                           .Message = String.Empty, .IsUnread = log.IsUnread, .IsEdit = log.IsEdit, .IsAnnouncement = log.IsAnnouncement,
                                                                                           .IsFile = log.IsFile, .IsVoiceCall = log.IsVoiceCall, .IsApiNotify = log.IsApiNotify,
                                                                                           .ApiColor = log.ApiColor, .ApiTitle = log.ApiTitle, .FileName = log.FileName,
                                                                                           .FileMode = log.FileMode, .IsServerDelivered = log.IsServerDelivered,
                                                                                           .IsPluginFile = log.IsPluginFile, .ReplyMessageID = log.ReplyMessageID,
                                                                                           .IsDelivered = log.IsDelivered, .Files_Attached_Path = log.Files_Attached_Path,
                                                                                           .IsPeer = log.IsPeer, .IsAcknowledgement = log.IsAcknowledgement, .GroupChatKey = log.GroupChatKey,
                                                                                           .IsGroupChat = log.IsGroupChat, .IsChatRoom = log.IsChatRoom, .IsGroupchatSubject = log.IsGroupchatSubject,
                                                                                           .IsRightsideNotify = log.IsRightsideNotify, .FileDescription = log.FileDescription,
                                                                                           .IsHtml = log.IsHtml, .RemoteServerID = log.RemoteServerID, .IsReactMessage = log.IsReactMessage,
                                                                                           .TableName = log.TableName, .IsVoteMessage = log.IsVoteMessage}).ToList())
                        OMLOGDB.InsertUserLogTable(UserLogs, True, notExcLogs, ExClient.Client().Displayname)
                        ' Any MessageIDs returned in notExcLogs are removed from the logs kept for
                        ' display.
                        If Not IsNothing(notExcLogs) AndAlso notExcLogs.Count > 0 Then dtoUserLogs = dtoUserLogs.Where(Function(log) Not notExcLogs.Contains(log.MessageID)).ToList()
                    End If
                    ' Also reached when TrimUserLogs returns Nothing after an exception, which
                    ' leaves _userLogs as Nothing and OpenChatroom with nothing to show.
                    _userLogs = dtoUserLogs
                End If
            End If
            ' Runs whether or not anything was parsed, so the queue is empty and _totLogs is 0
            ' before the next batch.
            ClearQueue()
            ' At sync time the parsed logs are discarded and no chatroom is opened.
            If IsSyncTime() Then _userLogs = Nothing : Exit Try

            If Modcommon.Is_Above_1_4_3_Server() Then
                ChatRoom.RequestAcknowledgedChatRoomMessageIDLog()
            Else
                OpenChatroom()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Groups logs by table name and group chat key and asks the database which of their IDs are
    ''' already stored. It returns the logs not found, plus every reaction and vote. On an exception
    ''' it logs the error and returns Nothing.
    ''' </summary>
    Private Shared Function TrimUserLogs(ByVal dtoUserLogs As List(Of UserLog)) As List(Of UserLog)
        Try
            Dim rtList As List(Of UserLog)
            Dim midList As New List(Of String)
            Dim _editOrFileMsgList As New List(Of UserLog)
            Dim _validMsgIdList As New List(Of String)

            dtoUserLogs = dtoUserLogs.Select(Function(log)
                                                 ' Only logs that already have a TableName get it
                                                 ' recomputed from CreatedTime; an empty TableName
                                                 ' stays empty and the loop derives a local table
                                                 ' name instead.
                                                 If Not String.IsNullOrEmpty(log.TableName) Then log.TableName = OMLOGDB.CTableName(ConvertDateString(log.CreatedTime))
                                                 Return log
                                             End Function).OrderBy(Function(log) log.TableName).ThenBy(Function(log) log.GroupChatKey).ThenBy(Function(log) log.CreatedTime).ThenBy(Function(log) log.OrderId).ToList()

            Dim lastGC As String = Nothing
            Dim lastTbl As String = Nothing
            Dim ridArr() As String
            Dim _tbl As String
            For Each dtoUserLog In dtoUserLogs
                _tbl = dtoUserLog.TableName
                If String.IsNullOrEmpty(_tbl) Then _tbl = OMLOGDB.CTableName(ConvertDateString(dtoUserLog.CreatedTime))
                ' A change of room or table flushes the previous group's pending lists. On the
                ' first log both lists are empty, so nothing is queried.
                If lastGC <> dtoUserLog.GroupChatKey OrElse lastTbl <> _tbl Then
                    If Not _validMsgIdList.Count = 0 Then
                        ridArr = OMLOGDB.GetGroupChatMessageIDs(lastTbl, lastGC, _validMsgIdList.ToArray())
                        If Not IsNothing(ridArr) AndAlso ridArr.Count > 0 Then midList.AddRange(ridArr)
                        _validMsgIdList.Clear()
                    End If
                    If _editOrFileMsgList.Count > 0 Then
                        ' IDs of pending edits and files are removed from midList first, so only
                        ' the edit-or-file query decides whether those logs are dropped.
                        midList.RemoveAll(Function(mid) _editOrFileMsgList.Select(Function(em) em.MessageID).ToArray().Contains(mid))
                        ridArr = OMLOGDB.GetGroupChatEditOrFileMessageIDs(lastTbl, lastGC, _editOrFileMsgList.ToArray())
                        If Not IsNothing(ridArr) AndAlso ridArr.Count > 0 Then midList.AddRange(ridArr)
                        _editOrFileMsgList.Clear()
                    End If
                End If

                ' Edits and files are checked with the whole log object, all others by MessageID
                ' only.
                If dtoUserLog.IsEdit OrElse dtoUserLog.IsFile Then
                    _editOrFileMsgList.Add(dtoUserLog)
                Else
                    _validMsgIdList.Add(dtoUserLog.MessageID)
                End If
                lastGC = dtoUserLog.GroupChatKey
                lastTbl = _tbl
            Next
            ' Flushes the last group, which the loop never reaches because no further key change
            ' follows it.
            If Not _validMsgIdList.Count = 0 Then
                ridArr = OMLOGDB.GetGroupChatMessageIDs(lastTbl, lastGC, _validMsgIdList.ToArray())
                If Not IsNothing(ridArr) AndAlso ridArr.Count > 0 Then midList.AddRange(ridArr)
                _validMsgIdList.Clear()
            End If
            If _editOrFileMsgList.Count > 0 Then
                midList.RemoveAll(Function(mid) _editOrFileMsgList.Select(Function(em) em.MessageID).ToArray().Contains(mid))
                ridArr = OMLOGDB.GetGroupChatEditOrFileMessageIDs(lastTbl, lastGC, _editOrFileMsgList.ToArray())
                If Not IsNothing(ridArr) AndAlso ridArr.Count > 0 Then midList.AddRange(ridArr)
                _editOrFileMsgList.Clear()
            End If
            ' Reactions and votes pass even when their MessageID was reported as stored.
            rtList = dtoUserLogs.Where(Function(log) (log.IsReactMessage OrElse log.IsVoteMessage) OrElse Not midList.Contains(log.MessageID)).ToList()
            Return rtList
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns False when the check throws, because the function then ends without a return value.
    ''' </summary>
    Public Shared Function CheckChatroomExists(ByVal room As String) As Boolean
        Try
            Return _chatrooms.Contains(room)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Public Shared Sub RemoveChatroom(ByVal room As String)
        Try
            _chatrooms.Remove(room)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the room list, the processed logs and the last-seen rooms together, ending the
    ''' current batch.
    ''' </summary>
    Public Shared Sub ClearChatroom()
        Try
            _chatrooms.Clear()
            _userLogs = Nothing
            LastSeenChatrooms.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Sub AddChatroom(ByVal room As String)
        Try
            If Not CheckChatroomExists(room) Then
                _chatrooms.Add(room)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Sub OpenChatroom()
        Try
            ' At sync time everything pending is discarded instead of shown.
            If IsSyncTime() Then ClearChatroom() : Exit Try
            If _chatrooms.Count = 0 OrElse IsNothing(_userLogs) OrElse _userLogs.Count = 0 Then Exit Try
            For Each groupKey In _chatrooms.ToArray()
                If String.IsNullOrEmpty(groupKey) Then Continue For
                Dim ulogs As List(Of UserLog) = _userLogs.Where(Function(m) m.GroupChatKey = groupKey).OrderBy(Function(m) m.CreatedTime).ThenBy(Function(m) m.OrderId).ToList()
                If IsNothing(ulogs) OrElse ulogs.Count = 0 Then Continue For
                Dim c As ChatMaster = Nothing
                Dim cArg As ExtendsChatArgs = Nothing

                ' An open form gets all the room's logs appended directly, without the last-seen,
                ' deleted-message or notification filters below.
                If ICHAT_TABS.IsGroupChatFormExsits(groupKey) Then
                    c = ICHAT_TABS.GetGroupChatForm(groupKey)
                End If
                If IsNothing(c) Then
                    ChatLogHelper.RemoveDeletedMessages(ulogs)
                    Dim lastSeenRoom = (From chat In LastSeenChatrooms Where chat.ChatRoomKey = groupKey OrElse chat.NewChatRoomKey = groupKey).FirstOrDefault()
                    If Not IsNothing(lastSeenRoom) Then
                        ulogs = ulogs.Where(Function(m) m.CreatedTime > lastSeenRoom.LastMessageDate).ToList()
                    End If
                    If ulogs.Count = 0 Then Continue For
                    ' When notifications are off or snoozed for the room, a new form opens only if
                    ' some log's Message contains the user's display name.
                    If OMDB.GetChatRoomNotificationByRoomKey(groupKey) = False OrElse CollectionHelper.CheckSnoozeExists(groupKey) Then
                        If Not ulogs.Any(Function(m) Not IsNothing(m.Message) AndAlso m.Message.Contains(ExClient.Client().Displayname)) Then Continue For
                    End If
                    ChatRoom.CreateChatRoomForm(groupKey, Nothing, True)
                    c = ICHAT_TABS.GetGroupChatForm(groupKey)
                    If Not IsNothing(c) Then
                        cArg = ICHAT_TABS.GetExtendsArg(c, groupKey)
                        If Not IsNothing(cArg) Then
                            ' With CHATLOG_SAVE False the logs are appended from memory; otherwise
                            ' the form only shows its bottom notification.
                            If CHATLOG_SAVE = False Then
                                c.AppendLogsToHtml(cArg, ulogs)
                            Else
                                c.ShowNotifyBottom(cArg)
                            End If
                        End If
                    End If
                Else
                    cArg = ICHAT_TABS.GetExtendsArg(c, groupKey)
                    c.AppendLogsToHtml(cArg, ulogs)
                End If
                If Not IsNothing(ulogs) AndAlso ulogs.Count > 0 Then
                    ' The newest log in time order decides the notice: a reaction or vote from
                    ' another user triggers ShowReactNotify.
                    Dim _log As UserLog = ulogs.Item(ulogs.Count - 1)
                    If Not IsNothing(c) AndAlso (_log.IsReactMessage OrElse _log.IsVoteMessage) AndAlso _log.FromName <> ExClient.Client().Displayname Then
                        c.ShowReactNotify(cArg, _log.MessageID, _log.FromName, _log.Message, _log.TableName, Nothing, _log.IsVoteMessage)
                    End If
                End If
            Next
            ' Each registered room is handled for one batch only; it must be added again to be
            ' opened after later batches.
            ClearChatroom()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
