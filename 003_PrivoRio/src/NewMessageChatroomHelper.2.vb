' Batches incoming chat-room messages, saves them to the local log database and opens or updates
' the chat-room windows they belong to. Messages are queued by AddQueue or AddQueueAndCheck and
' drained by ProcessQueue, either on a named interval task or as soon as the count set by
' SetTotalLogCount is reached. ProcessQueue drops duplicates and already-stored messages, inserts
' the rest, and keeps them in _userLogs. OpenChatroom then pairs those logs with the room keys
' collected in _chatrooms. Both lists are shared state: they are cleared after each run and on
' sync time.
Imports OM
Imports OM.Common
Imports OM.Packet
Imports OM.OMDB.DTO

Public Class NewMessageChatroomHelper

#Region "Properity"

    ''' <summary>
    ''' Stays Nothing until InitQueue runs; while it is Nothing, messages skip batching and are
    ''' saved one by one.
    ''' </summary>
    Dim Shared _elementQueue As Queue(Of protocol.client.Message)
    ''' <summary>
    ''' Room keys waiting for OpenChatroom; it reads a snapshot of this list and then clears it.
    ''' </summary>
    Private Shared _chatrooms As New List(Of String)
    ''' <summary>
    ''' Logs from the last ProcessQueue run, grouped per room by OpenChatroom; reset by
    ''' ClearChatroom and on sync time.
    ''' </summary>
    Private Shared _userLogs As List(Of UserLog)
    ''' <summary>
    ''' Expected number of queued messages; 0 means unknown, so processing then waits for the
    ''' interval task.
    ''' </summary>
    Private Shared _totLogs As Int16
    ''' <summary>
    ''' Used by OpenChatroom to drop logs that are not newer than a room's LastMessageDate.
    ''' </summary>
    Public Shared LastSeenChatrooms As New List(Of OM.OMDB.DTO.ChatRoom)

#End Region

#Region "Queue"
    Public Shared Sub InitQueue()
        ' Calling this again leaves the existing queue and its pending messages untouched.
        If Not _elementQueue Is Nothing Then Exit Sub
        _elementQueue = New Queue(Of protocol.client.Message)()
    End Sub

    Public Shared Sub AddQueue(m As protocol.client.Message)
        Try
            If Not _elementQueue Is Nothing Then
                _elementQueue.Enqueue(m)
            Else
                ' With no queue, the message is saved immediately instead of waiting for a batch.
                Actions.SaveLog(ExClient.Client, m)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddQueueAndCheck(m As protocol.client.Message)
        Try
            If Not _elementQueue Is Nothing Then
                _elementQueue.Enqueue(m)
                ' With SetTotalLogCount(5), the fifth queued message processes the batch at once.
                ' Messages one to four each register TreadProcessQueue under the named task key,
                ' so the batch is still processed if the count is never reached.
                If _totLogs > 0 AndAlso _elementQueue.Count >= _totLogs Then
                    ' The scheduled task is removed first, so the timer does not start a second
                    ' pass after this one has drained the queue.
                    ToDoIntervalTask.RemoveTask("CHATROOMLOGPROCESSQUEUE")
                    TreadProcessQueue()
                Else
                    ToDoIntervalTask.Add("CHATROOMLOGPROCESSQUEUE", AddressOf TreadProcessQueue, 2)
                End If
            Else
                Actions.SaveLog(ExClient.Client, m)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SetTotalLogCount(cnt As Int16)
        ' Read only by AddQueueAndCheck; ClearQueue sets it back to 0 after each batch.
        _totLogs = cnt
    End Sub

    Public Shared Sub ClearQueue()
        Try
            ' Resetting the expected count here means each new batch needs its own
            ' SetTotalLogCount call.
            _totLogs = 0
            If _elementQueue Is Nothing Then Exit Sub
            _elementQueue.Clear()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when the queue has not been initialized, because the function then ends without a
    ''' Return.
    ''' </summary>
    Public Shared Function QueueCount() As Int16
        Try
            If _elementQueue IsNot Nothing Then
                Return _elementQueue.Count
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Public entry point used as the interval-task callback; any exception is logged rather than
    ''' passed to the scheduler.
    ''' </summary>
    Public Shared Sub TreadProcessQueue()
        Try
            ProcessQueue()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Drains the whole queue, filters and stores the logs, clears the queue, and then hands off to
    ''' the chat-room display step unless it is sync time.
    ''' </summary>
    Private Shared Sub ProcessQueue()
        Try
            If _elementQueue Is Nothing Then Exit Sub

            Dim dtoUserLogs As New List(Of UserLog)

            If _elementQueue.Count > 0 Then
                While _elementQueue.Count > 0
                    Dim modelUserLog As SaveLogDetail = Actions.ParseMessageLog(_elementQueue.Dequeue())

                    If (Not modelUserLog Is Nothing) Then
                        Dim dtoUserLog = Actions.ParseLogToDTOLog(modelUserLog)
                        ' Edit, react and vote logs are always kept. A plain log is kept only if
                        ' no plain log with the same MessageID was accepted earlier in this pass,
                        ' and only if its ID is not in OFFLINE_FILE_LIST or it is a file log.
                        ' Example: two plain logs with ID "A" keep only the first, but an edit of
                        ' "A" is still kept.
                        If dtoUserLog.IsEdit OrElse dtoUserLog.IsReactMessage OrElse dtoUserLog.IsVoteMessage OrElse (dtoUserLogs.Count(Function(log) Not log.IsEdit AndAlso Not log.IsReactMessage AndAlso Not log.IsVoteMessage AndAlso log.MessageID = dtoUserLog.MessageID) = 0 AndAlso (Not OFFLINE_FILE_LIST.Contains(dtoUserLog.MessageID) OrElse dtoUserLog.IsFile)) Then
                            ' Accepted logs whose ID is listed as an offline file get their file
                            ' path before they are stored.
                            If OFFLINE_FILE_LIST.Contains(dtoUserLog.MessageID) Then
                                Actions.AssignOfflineFilePath(dtoUserLog)
                            End If

                            dtoUserLogs.Add(dtoUserLog)
                        End If
                    End If
                End While

                If dtoUserLogs.Count > 0 Then

                    ' Chronological order, with OrderId breaking ties, before trimming and
                    ' storage.
                    dtoUserLogs = (From log In dtoUserLogs Order By log.CreatedTime, log.OrderId).ToList()
                    dtoUserLogs = TrimUserLogs(dtoUserLogs)

                    ' TrimUserLogs returns Nothing on failure, so nothing is inserted in that
                    ' case.
                    If Not dtoUserLogs Is Nothing AndAlso dtoUserLogs.Count > 0 Then
                        ' Starts as Nothing and is only read after the insert, so it has an effect
                        ' only if InsertUserLogTable fills it through a ByRef parameter.
                        Dim lastSeenChats As List(Of String) = Nothing

                        ' When CHATLOG_SAVE is off, copies with an empty Message are stored. The
                        ' in-memory list keeps the text, so the windows can still show it.
                        If Not CHATLOG_SAVE Then
                            Dim userLogs = (From log In dtoUserLogs Select New UserLog() With {.CreatedTime = log.CreatedTime,
                                                                                               .UserID = log.UserID,
                                                                                               .Type = log.Type,
                                                                                               .FromName = log.FromName,
                                                                                               .ToName = log.ToName,
                                                                                               .MsgFormat = log.MsgFormat,
                                                                                               .MessageID = log.MessageID,
                                                                                               .Message = String.Empty,
                                                                                               .IsUnread = log.IsUnread,
                                                                                               .IsEdit = log.IsEdit,
                                                                                               .IsAnnouncement = log.IsAnnouncement,
                                                                                               .IsFile = log.IsFile,
                                                                                               .IsVoiceCall = log.IsVoiceCall,
                                                                                               .IsApiNotify = log.IsApiNotify,
                                                                                               .ApiColor = log.ApiColor,
                                                                                               .ApiTitle = log.ApiTitle,
                                                                                               .FileName = log.FileName,
                                                                                               .FileMode = log.FileMode,
                                                                                               .IsServerDelivered = log.IsServerDelivered,
                                                                                               .IsPluginFile = log.IsPluginFile,
                                                                                               .ReplyMessageID = log.ReplyMessageID,
                                                                                               .IsDelivered = log.IsDelivered,
                                                                                               .Files_Attached_Path = log.Files_Attached_Path,
                                                                                               .IsPeer = log.IsPeer,
                                                                                               .IsAcknowledgement = log.IsAcknowledgement,
                                                                                               .GroupChatKey = log.GroupChatKey,
                                                                                               .IsGroupChat = log.IsGroupChat,
                                                                                               .IsChatRoom = log.IsChatRoom,
                                                                                               .IsGroupchatSubject = log.IsGroupchatSubject,
                                                                                               .IsRightsideNotify = log.IsRightsideNotify,
                                                                                               .FileDescription = log.FileDescription,
                                                                                               .IsHtml = log.IsHtml,
                                                                                               .RemoteServerID = log.RemoteServerID,
                                                                                               .IsReactMessage = log.IsReactMessage,
                                                                                               .TableName = log.TableName,
                                                                                               .IsVoteMessage = log.IsVoteMessage}).ToList()

                            OMLOGDB.InsertUserLogTable(userLogs, True, lastSeenChats, ExClient.Client().Displayname)
                        Else
                            OMLOGDB.InsertUserLogTable(dtoUserLogs, True, lastSeenChats, ExClient.Client().Displayname)
                        End If

                        If Not lastSeenChats Is Nothing AndAlso lastSeenChats.Count > 0 Then
                            ' React and vote logs whose MessageID was returned in lastSeenChats
                            ' are removed. Plain, edit and file logs are never removed here.
                            dtoUserLogs = (From log In dtoUserLogs Where (Not log.IsReactMessage AndAlso Not log.IsVoteMessage) OrElse ((log.IsReactMessage OrElse log.IsVoteMessage) AndAlso Not lastSeenChats.Contains(log.MessageID))).ToList()
                        End If

                    End If


                    ' Set only when this pass accepted logs. If TrimUserLogs failed, this is
                    ' Nothing and OpenChatroom shows nothing.
                    _userLogs = dtoUserLogs

                End If
            End If

            ' Runs even when nothing was parsed, so the queue and the expected count are reset
            ' after every pass.
            ClearQueue()

            ' During sync the processed logs are discarded and no windows are opened.
            If Actions.IsSyncTime() Then
                _userLogs = Nothing
                Exit Sub
            End If


            ' Newer servers first fetch the acknowledged message IDs. Older ones open the windows
            ' straight away.
            If Is_Above_1_4_3_Server Then
                'OPEN CHATROOM user LOG CONTAINING ACKNOWLEDGED MESSAGEIDS
                ChatRoom.RequestAcknowledgedChatRoomMessageIDLog()
            Else
                OpenChatroom()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes logs whose MessageID the local database already holds, querying it once per table
    ''' and group-chat batch. React and vote logs always survive, and Nothing is returned on any
    ''' exception.
    ''' </summary>
    Private Shared Function TrimUserLogs(dtoUserLogs As List(Of UserLog)) As List(Of UserLog)
        Try

            Dim fileReactEdits As New List(Of String)
            Dim fileAndReactEdits As New List(Of UserLog)
            Dim acknowledgedMessageIDs As New List(Of String)

            ' A non-empty TableName is recomputed from CreatedTime, and the list is sorted so that
            ' logs sharing a table and group are next to each other.
            dtoUserLogs = dtoUserLogs.Select(Function(log)
                                                 If Not String.IsNullOrEmpty(log.TableName) Then
                                                     log.TableName = OMLOGDB.CTableName(OM.Common.Modcommon.ConvertDateString(log.CreatedTime))
                                                 End If
                                                 Return log
                                             End Function).OrderBy(Function(log) log.TableName).ThenBy(Function(log) log.GroupChatKey).ThenBy(Function(log) log.CreatedTime).ThenBy(Function(log) log.OrderId).ToList()

            ' Keys of the batch being collected. Nothing compares equal to an empty string in VB,
            ' and the first-iteration boundary finds empty lists, so nothing is queried then.
            Dim groupChatKey As String = Nothing
            Dim tableName1 As String = Nothing

            For Each userLog In dtoUserLogs
                Dim tbName = userLog.TableName

                ' An empty TableName is left on the log itself, but a table name is still derived
                ' here for grouping and lookup.
                If String.IsNullOrEmpty(tbName) Then
                    tbName = OMLOGDB.CTableName(OM.Common.Modcommon.ConvertDateString(userLog.CreatedTime))
                End If

                ' A change of group or table ends the batch. Its collected IDs are queried against
                ' the previous table and group before the current log is added.
                If groupChatKey <> userLog.GroupChatKey OrElse tableName1 <> tbName Then
                    ' fileReactEdits holds IDs of logs that are neither edits nor files, which
                    ' includes reacts and votes.
                    If fileReactEdits.Count > 0 Then
                        Dim mids = OMLOGDB.GetGroupChatMessageIDs(tableName1, groupChatKey, fileReactEdits.ToArray())
                        If Not mids Is Nothing AndAlso mids.Count > 0 Then
                            acknowledgedMessageIDs.AddRange(mids)
                        End If

                        fileReactEdits.Clear()
                    End If

                    If fileAndReactEdits.Count > 0 Then
                        ' Edit and file IDs are first removed from everything found so far, across
                        ' earlier batches too. They come back only if the edit-or-file query
                        ' returns them. Example: plain "A" is found, an edit of "A" is in the same
                        ' batch and the second query returns nothing, so the plain "A" is kept.
                        acknowledgedMessageIDs.RemoveAll(Function(mid) (From em In fileAndReactEdits Select em.MessageID).ToArray().Contains(mid))

                        Dim mids = OMLOGDB.GetGroupChatEditOrFileMessageIDs(tableName1, groupChatKey, fileAndReactEdits.ToArray())
                        If Not mids Is Nothing AndAlso mids.Count > 0 Then
                            acknowledgedMessageIDs.AddRange(mids)
                        End If

                        fileAndReactEdits.Clear()
                    End If
                End If

                If userLog.IsEdit OrElse userLog.IsFile Then
                    fileAndReactEdits.Add(userLog)
                Else
                    fileReactEdits.Add(userLog.MessageID)
                End If

                groupChatKey = userLog.GroupChatKey
                tableName1 = tbName
            Next

            ' The last batch never meets a boundary inside the loop, so it is flushed here with
            ' the same two steps.
            If fileReactEdits.Count > 0 Then
                Dim mids = OMLOGDB.GetGroupChatMessageIDs(tableName1, groupChatKey, fileReactEdits.ToArray())
                If Not mids Is Nothing AndAlso mids.Count > 0 Then
                    acknowledgedMessageIDs.AddRange(mids)
                End If

                fileReactEdits.Clear()
            End If

            If fileAndReactEdits.Count > 0 Then
                acknowledgedMessageIDs.RemoveAll(Function(mid) (From em In fileAndReactEdits Select em.MessageID).ToArray().Contains(mid))

                Dim mids = OMLOGDB.GetGroupChatEditOrFileMessageIDs(tableName1, groupChatKey, fileAndReactEdits.ToArray())
                If Not mids Is Nothing AndAlso mids.Count > 0 Then
                    acknowledgedMessageIDs.AddRange(mids)
                End If

                fileAndReactEdits.Clear()
            End If

            ' Example: if "B" is acknowledged, a plain log "B" is dropped, while a react log with
            ' ID "B" is kept.
            Dim userLogs = (From log In dtoUserLogs Where log.IsReactMessage OrElse log.IsVoteMessage OrElse Not acknowledgedMessageIDs.Contains(log.MessageID)).ToList()

            Return userLogs
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns False if Contains throws, because the function then ends without a Return.
    ''' </summary>
    Public Shared Function CheckChatroomExists(room As String) As Boolean
        Try
            Return _chatrooms.Contains(room)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Sub RemoveChatroom(room As String)
        Try
            _chatrooms.Remove(room)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearChatroom()
        Try
            _chatrooms.Clear()
            ' Clearing the logs with the rooms makes each processed batch open windows only once.
            _userLogs = Nothing

            LastSeenChatrooms.Clear()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddChatroom(room As String)
        Try
            ' Keeps each room key at most once.
            If Not CheckChatroomExists(room) Then
                _chatrooms.Add(room)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For each collected room, selects its logs from _userLogs and either appends them to the open
    ''' window or creates the window when new, unmuted or mentioning content exists. Every room is
    ''' cleared afterwards.
    ''' </summary>
    Public Shared Sub OpenChatroom()
        Try
            If Actions.IsSyncTime Then
                ClearChatroom()
                Exit Sub
            Else

                If _chatrooms.Count = 0 OrElse _userLogs Is Nothing OrElse _userLogs.Count = 0 Then
                    Exit Sub
                End If

                ' Iterates a copy, so changes to _chatrooms made while forms are created do not
                ' break the loop.
                For Each [Group] In _chatrooms.ToArray()
                    If String.IsNullOrEmpty([Group]) Then Continue For
                    Dim groupChatKey = [Group]

                    ' Logs are matched to the room by GroupChatKey and put back in time order.
                    Dim userLogs = (From m In _userLogs Where m.GroupChatKey = groupChatKey Order By m.CreatedTime, m.OrderId).ToList()

                    If userLogs Is Nothing OrElse userLogs.Count = 0 Then Continue For

                    Dim child As ChatMaster = Nothing
                    Dim args As ExtendsChatArgs = Nothing

                    If ICHAT_TABS.IsGroupChatFormExsits([Group]) Then
                        child = ICHAT_TABS.GetGroupChatForm([Group])
                    End If

                    ' An already open window gets every log. The deleted-message, last-seen and
                    ' notification checks below apply only when a window must be created.
                    If child Is Nothing Then

                        ChatLogHelper.RemoveDeletedMessages(userLogs)
                        ' A room matches by either its current or its new key. Logs dated at or
                        ' before its LastMessageDate are dropped.
                        Dim lastSeenChat = LastSeenChatrooms.FirstOrDefault(Function(c) c.ChatRoomKey = [Group] OrElse c.NewChatRoomKey = [Group])
                        If Not lastSeenChat Is Nothing Then
                            userLogs = (From log In userLogs Where CDate(log.CreatedTime) > lastSeenChat.LastMessageDate).ToList()
                        End If

                        If userLogs.Count = 0 Then
                            Continue For
                        End If

                        ' If the notification lookup returns False or the room is snoozed, no
                        ' window is created unless some message contains the user's display name.
                        If (Not OMDB.GetChatRoomNotificationByRoomKey([Group]) OrElse CollectionHelper.CheckSnoozeExists([Group])) AndAlso userLogs.Count(Function(m) Not m.Message Is Nothing AndAlso m.Message.Contains(ExClient.Client().Displayname)) = 0 Then Continue For

                        ChatRoom.CreateChatRoomForm([Group], Nothing, True)
                        child = ICHAT_TABS.GetGroupChatForm([Group])

                        If Not child Is Nothing Then
                            args = ICHAT_TABS.GetExtendsArg(child, [Group])

                            If Not args Is Nothing Then
                                ' Without local log storage the logs are written into the new
                                ' window. Otherwise only the bottom notice is shown.
                                If False = CHATLOG_SAVE Then
                                    child.AppendLogsToHtml(args, userLogs)
                                Else
                                    child.ShowNotifyBottom(args)
                                End If
                            End If
                        End If
                    Else
                        args = ICHAT_TABS.GetExtendsArg(child, [Group])
                        child.AppendLogsToHtml(args, userLogs)
                    End If

                    If Not userLogs Is Nothing AndAlso userLogs.Count > 0 Then
                        Dim lastLog = userLogs(userLogs.Count - 1)

                        ' A trailing react or vote from someone else also raises a reaction notice
                        ' in the window.
                        If Not child Is Nothing AndAlso (lastLog.IsReactMessage OrElse lastLog.IsVoteMessage) AndAlso (lastLog.FromName <> ExClient.Client.Displayname) Then
                            child.ShowReactNotify(args, lastLog.MessageID, lastLog.FromName, lastLog.Message, lastLog.TableName, Nothing, lastLog.IsVoteMessage)
                        End If
                    End If
                Next

                ' All rooms, logs and last-seen entries are cleared, so the next batch starts
                ' empty.
                ClearChatroom()
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
