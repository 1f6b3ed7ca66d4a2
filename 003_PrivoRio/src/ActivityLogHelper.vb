' Synchronises read receipts, acknowledgements and related activity with the server, then applies
' them to the local log database and the open chat windows. RequestActivityLog either schedules
' offline-message sending or builds a headline request whose "mid" holds the last known activity
' position. ProcessActivityLogs reads the reply body as comma-separated entries, each starting
' with a type prefix, and sorts them into lists. It hands these lists to the helpers below, saves
' the last sync ID and schedules follow-up tasks. The shared _deletedStarMessages list is filled
' by ProcessActivityLogs and later consumed and cleared by DeleteStarredMessages; every method
' logs exceptions through Func.LogData instead of rethrowing.
Imports System.Threading
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client

Imports OM.OMDB
Imports OM.OMDB.DTO

Public Class ActivityLogHelper

    ''' <summary>
    ''' Has the same signature as SendOfflineMsgFromDB, so that method can pass itself to
    ''' frmMain.Invoke.
    ''' </summary>
    Public Delegate Sub InvokeSendOfflineMsgFromDB()
    ''' <summary>
    ''' Holds the "SR" entries from the most recent matched reply, each still in its joined "id|..."
    ''' form; DeleteStarredMessages reads it and then sets it to Nothing.
    ''' </summary>
    Private Shared _deletedStarMessages As New List(Of String)

    ''' <summary>
    ''' Runs as an interval task, possibly off the UI thread; in that case it re-enters itself
    ''' synchronously on frmMain's thread, so the send and the recent-tab reload always run on the
    ''' UI thread.
    ''' </summary>
    Public Shared Sub SendOfflineMsgFromDB()
        Try
            If (frmMain.InvokeRequired) Then
                Dim d As New InvokeSendOfflineMsgFromDB(AddressOf SendOfflineMsgFromDB)
                frmMain.Invoke(d)
            Else
                frmMain.SendOfflineMsgFromDB(ExClient.Client.UserId)
                Call Actions.LoadRecentTab()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestActivityLog(dtoActivityLog As ActivityLog)
        Try
            ' Nothing means no activity log to report: the update date is saved and chat windows
            ' are opened with an empty ID list before the offline-message tasks are considered.
            If dtoActivityLog Is Nothing Then
                Actions.SaveMessageUpdatedDate()
                ChatLogHelper.OpenChatWindows(New String() {}, Nothing)
                ' During sync time both interval tasks are skipped.
                If Actions.IsSyncTime() Then Exit Sub
                Call ToDoIntervalTask.Add("SENDOFFLINEMSGFROMDB", New IntervalTaskDelegate(AddressOf SendOfflineMsgFromDB), 1)
                Call ToDoIntervalTask.Add("CLEAROFFLINEMESSAGEID", New IntervalTaskDelegate(AddressOf Actions.ClearOfflineMessageID), 5)
            Else
                ' Builds "Type|MessageID|UserID|GroupChatKey|UTCdate", leaving a field empty when
                ' UserID is not positive or the key is empty; for example Type "A", MessageID
                ' "m1", UserID 0 and no key give "A|m1|||<date>".
                Dim msgIDS = String.Format("{0}|{1}|{2}|{3}|{4}", dtoActivityLog.Type, dtoActivityLog.MessageID, IIf(dtoActivityLog.UserID > 0, dtoActivityLog.UserID, ""), IIf(Not String.IsNullOrEmpty(dtoActivityLog.GroupChatKey), dtoActivityLog.GroupChatKey, ""), StringHelper.UTCFormatDate(dtoActivityLog.UpdatedDate))
                Dim lastActivityLog = UserSettings.GetActivityLogAttributes().ActivityLog
                Dim readMessageUpdatedDate = Modcommon.OMDB.GetSettingsValue("ReadMessageUpdatedDate", "", True)

                ' The stored log is a raw entry saved by ProcessActivityLogs; its third field is
                ' read as a date, and if it is later than this log's date the stored type, ID and
                ' date are sent instead, e.g. "MR|42|<d>" becomes "MR|42|||<d>".
                If Not String.IsNullOrEmpty(lastActivityLog) Then
                    Dim values = lastActivityLog.Split("|"c)
                    If values.Length > 2 AndAlso OM.Common.Modcommon.ToDateTime(values(2)) > dtoActivityLog.UpdatedDate Then
                        msgIDS = String.Format("{0}|{1}|||{2}", values(0), values(1), values(2))
                    End If
                End If

                Dim m = New Message
                m.Type = MessageType.headline
                m.From = ExClient.Client.MyJid
                m.SetAttribute("mt", 5)
                m.SetAttribute("cmd", 89)
                m.SetAttribute("mid", msgIDS)
                ' "dt" is only added when the ReadMessageUpdatedDate setting exists; it is
                ' converted to local time before being formatted as UTC.
                If Not String.IsNullOrEmpty(readMessageUpdatedDate) Then
                    m.SetAttribute("dt", StringHelper.UTCFormatDate(OM.Common.Modcommon.ToDateTime(readMessageUpdatedDate).ToLocalTime()))
                End If

                ' Without chat-log saving nothing is sent to the server; the reply handling is run
                ' locally through ThreadProcessActivityLogs instead.
                If Modcommon.CHATLOG_SAVE = False Then
                    ToDoIntervalTask.Add("ProcessActivityLogs", New IntervalTaskDelegate(AddressOf ThreadProcessActivityLogs), 1)
                Else
                    ExClient.Client.Send(m)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes an empty Message, so the chatroom, matched and lastsyncid branches are all skipped;
    ''' only plugin sync, saving an empty sync ID, opening chat windows and the scheduled tasks
    ''' still run.
    ''' </summary>
    Public Shared Sub ThreadProcessActivityLogs()
        Try
            ProcessActivityLogs(New Message)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ProcessActivityLogs(m As Message)
        Try
            ' Chat-room replies are handled entirely elsewhere and skip all the steps below.
            If m.HasAttribute("chatroom") Then
                ChatRoom.UpdateReadMessages(m)
                Exit Sub
            End If

            Dim matched As Boolean = False
            Dim activytLog As String = String.Empty, lastSyncID As String = String.Empty
            ' Only the literal "1" counts as matched; body entries are parsed only for matched
            ' replies.
            If m.HasAttribute("matched") AndAlso m.GetAttribute("matched") = "1" Then matched = True
            ' sendMessageIDs stays Nothing unless a matched body is processed, and is passed as
            ' Nothing to UpdateReceiveReadMessageIds.
            Dim sendMessageIDs As List(Of String) = Nothing, receiveMessageIDs As List(Of String), sendReadMessageIDs As List(Of String)
            receiveMessageIDs = New List(Of String)
            sendReadMessageIDs = New List(Of String)

            Dim values As String()
            Dim ackMessageIDs As List(Of String)
            Dim lastUpdatePluginLog As String = Nothing
            Dim removedGroupChats As List(Of String)
            Dim startMessageIDs As List(Of String)
            Dim secretChatMessageIDs As List(Of String)
            Dim updatePluginIDs As List(Of String)
            Dim mailReadIDs As List(Of String)
            Dim isPluginUpdated As Boolean = False

            If matched AndAlso Not String.IsNullOrEmpty(m.Body) Then
                Dim messageIDs = m.Body.Split(","c)
                ackMessageIDs = New List(Of String)
                secretChatMessageIDs = New List(Of String)
                startMessageIDs = New List(Of String)
                updatePluginIDs = New List(Of String)
                mailReadIDs = New List(Of String)
                removedGroupChats = New List(Of String)

                Dim ackMessageID As String
                For Each msgID In messageIDs
                    ' The prefix is split off and the remaining fields are rejoined, so "A|m1|d|7"
                    ' yields type "A" and ackMessageID "m1|d|7".
                    values = msgID.Split("|"c)
                    ackMessageID = String.Join("|", values, 1, values.Count - 1)
                    ' S, R, A, GA and SR entries set lastSyncID to their second field, so the last
                    ' such entry in body order wins; UP, UC, MR and GR store the whole entry as
                    ' activytLog instead; unknown prefixes are ignored.
                    Select Case values(0)
                        Case "S"
                            sendReadMessageIDs.Add(ackMessageID)
                            lastSyncID = values(1)
                        Case "R"
                            receiveMessageIDs.Add(ackMessageID)
                            lastSyncID = values(1)
                        Case "A"
                            ackMessageIDs.Add(ackMessageID)
                            lastSyncID = values(1)
                        Case "GA"
                            secretChatMessageIDs.Add(ackMessageID)
                            lastSyncID = values(1)
                        Case "SR"
                            startMessageIDs.Add(ackMessageID)
                            lastSyncID = values(1)
                        Case "UP"
                            updatePluginIDs.Add(ackMessageID)
                            activytLog = msgID
                        Case "UC"
                            ' Only the last UC entry is kept; it drives the version check near the
                            ' end.
                            lastUpdatePluginLog = ackMessageID
                            activytLog = msgID
                        Case "MR"
                            mailReadIDs.Add(ackMessageID)
                            activytLog = msgID
                        Case "GR"
                            removedGroupChats.Add(ackMessageID)
                            activytLog = msgID
                    End Select
                Next
                ' Replaces the shared list even when this reply had no SR entries.
                _deletedStarMessages = startMessageIDs

                ' Group and single-chat acknowledgements are written before AckActions reloads
                ' them, and the send-read IDs are collected here for the chat-window update later.
                Call UpdateGroupChatAckMessages(secretChatMessageIDs)
                ' Only assigned when non-empty, so an earlier value survives replies without GR
                ' entries.
                If removedGroupChats.Count > 0 Then NewGroupChatHelper.RemovedGroupChats = removedGroupChats
                Call ProcessAcknowledgementMessage(ackMessageIDs)
                sendMessageIDs = UpdateSendReadMessageIds(sendReadMessageIDs)
                AckActions.LoadAcknowledgementMessages()
                ' Any UP entry triggers a full plugin-details request, and the flag suppresses the
                ' date-based request below.
                If updatePluginIDs.Count > 0 Then
                    Call ServerPluginServices.RequestPluginDetails("", "")
                    isPluginUpdated = True
                End If
                If mailReadIDs.Count > 0 Then
                    ' Mail reads are built on a pool thread; ProcessMailReadMessages then hands
                    ' them back to the UI thread.
                    ThreadPool.QueueUserWorkItem(Sub(state) ProcessMailReadMessages(CType(state, List(Of String))), mailReadIDs)
                End If
            End If
            If isPluginUpdated = False Then
                ' Without a UP entry, plugin details are requested from the stored PluginSyncDate,
                ' if one exists.
                Dim pluginSyncTime = Modcommon.OMDB.GetSettingsValue("PluginSyncDate", "", False)
                If Not String.IsNullOrEmpty(pluginSyncTime) Then
                    ServerPluginServices.RequestPluginDetails("", pluginSyncTime)
                End If
            End If

            ' Falls back to the second field of the lastsyncid attribute when no ID-carrying entry
            ' was seen; "X|m9" gives "m9".
            If matched AndAlso String.IsNullOrEmpty(lastSyncID) AndAlso m.HasAttribute("lastsyncid") Then
                values = m.GetAttribute("lastsyncid").Split("|"c)
                If values.Length > 1 Then lastSyncID = values(1)
            End If
            ' Saved even when empty, as happens on the unmatched path.
            Actions.SaveLastSyncActivityMessageID(lastSyncID)

            Call UpdateReceiveReadMessageIds(receiveMessageIDs, sendMessageIDs)

            ' Scheduled before the sync-time check, so the recent tab reloads in both cases.
            ToDoIntervalTask.Add("RECENTTAB", New IntervalTaskDelegate(AddressOf Actions.LoadRecentTab), 5)

            If Actions.IsSyncTime() Then Exit Sub
            If Modcommon.CHATLOG_SAVE Then StarredMessagesHelper.RequestStarredMessages()
            Actions.SaveMessageUpdatedDate()
            frmMain.SendOfflineMsgFromDB(ExClient.Client.UserId)
            Call ToDoIntervalTask.Add("CLEAROFFLINEMESSAGEID", New IntervalTaskDelegate(AddressOf Actions.ClearOfflineMessageID), 5)
            ' The first field of the UC entry's remainder becomes the body of a synthesized
            ' message handed to the version check.
            If String.IsNullOrEmpty(lastUpdatePluginLog) = False Then
                values = lastUpdatePluginLog.Split("|"c)
                Dim sm = New Message With {.Type = MessageType.headline}
                sm.SetAttribute("mt", 5)
                sm.SetAttribute("cmd", 41)
                sm.Body = values(0)
                Call AutoUpdateClient.CheckLatestVersion(sm)
            End If
            ' Persists the last UP, UC, MR or GR entry; RequestActivityLog later reads it back as
            ' lastActivityLog.
            If Not String.IsNullOrEmpty(activytLog) Then
                UserSettings.SetActivityLogAttributes(New ActivityLogAttributes With {.ActivityLog = activytLog})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Entry fields: 0 is the message ID, 2 the user part of the sender JID, 3 the plugin ID and
    ''' the optional 4 is "tname"; an entry needs at least four fields, and blank entries are
    ''' skipped.
    ''' </summary>
    Private Shared Sub ProcessMailReadMessages(messages As List(Of String))
        Try
            Dim failedQueue = New List(Of String)
            If messages.Count > 0 Then
                Dim serverDomain = Modcommon.ServerKey(ExClient.Client.UserKey)
                Dim readMessages = New List(Of Message)
                For Each msg In messages
                    If Not String.IsNullOrEmpty(msg.Trim()) Then
                        Dim values = msg.Split("|"c)
                        Dim vLen As Short = CShort(values.Length)

                        Dim m = New Message() With {.Type = MessageType.headline}
                        m.From = Modcommon.CreateJID(values(2), serverDomain)
                        m.SetAttribute("msgid", values(0))
                        m.SetAttribute("pluginid", values(3))
                        If vLen > 4 Then m.SetAttribute("tname", values(4))
                        m.SetAttribute("cmd", 48)
                        readMessages.Add(m)
                    End If
                Next

                ' BeginInvoke returns at once; the built messages are later processed on the UI
                ' thread in list order, as if they had been received.
                frmMain.BeginInvoke(
                    New MethodInvoker(
                        Sub()
                            For Each m In readMessages
                                Actions.ProcessMessage(ExClient.Client(), m)
                            Next
                        End Sub))
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The database gets the full entries with "R", while chat windows get only each entry's first
    ''' field; an empty list skips the database but still calls OpenChatWindows with an empty array.
    ''' </summary>
    Private Shared Sub UpdateReceiveReadMessageIds(messageIDs As List(Of String), sendMessageIDs As List(Of String))
        Try
            Dim rMessageIds As String()
            Dim values As String()
            Dim receiveMessageIDs = New List(Of String)

            If messageIDs.Count > 0 Then
                For Each msgID In messageIDs
                    If Not String.IsNullOrEmpty(msgID.Trim()) Then
                        values = msgID.Split("|"c)
                        receiveMessageIDs.Add(values(0))
                    End If
                Next
                rMessageIds = messageIDs.ToArray()
                Modcommon.OMLOGDB.UpdateUnreadMessages(rMessageIds, "R")
            Else
                rMessageIds = New String() {}
            End If

            ChatLogHelper.OpenChatWindows(receiveMessageIDs.ToArray(), sendMessageIDs)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the full entries with "S" and returns their first fields; the list comes back empty
    ''' when no chat forms are open, and Nothing when the input is empty or an exception occurs.
    ''' </summary>
    Private Shared Function UpdateSendReadMessageIds(messageIDs As List(Of String)) As List(Of String)
        Try
            If messageIDs.Count > 0 Then
                Dim values As String()
                Dim sendMessageIDs = New List(Of String)
                If OM.File.Util.ChatForms.Count > 0 Then
                    For Each msgID In messageIDs
                        If Not String.IsNullOrEmpty(msgID.Trim()) Then
                            values = msgID.Split("|"c)
                            sendMessageIDs.Add(values(0))
                        End If
                    Next
                    Modcommon.ICHAT_TABS.UpdateUnreadMessageToAllChats(sendMessageIDs)
                End If
                Modcommon.OMLOGDB.UpdateUnreadMessages(messageIDs.ToArray(), "S")
                Return sendMessageIDs
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Entry fields: 0 is the message ID, 1 the read date, 2 the user ID used to look up a display
    ''' name, and the optional 4 is a table name; at least three fields are required.
    ''' </summary>
    Public Shared Sub ProcessAcknowledgementMessage(aMessageIDs As List(Of String))
        Try
            If aMessageIDs.Count = 0 Then Exit Sub

            Dim values As String()
            Dim dtoMessages = New List(Of LastSingleChatAckLog)
            Dim displayName As String, usrID As Long
            Dim user As LUser
            Dim tableName As String
            For Each m In aMessageIDs
                If Not String.IsNullOrEmpty(m) Then
                    values = m.Split("|"c)
                    displayName = String.Empty : usrID = 0 : tableName = String.Empty
                    If Not String.IsNullOrEmpty(values(2)) Then
                        ' A failed parse leaves usrID at 0, which is still looked up here.
                        Long.TryParse(values(2), usrID)
                        user = UserCollection.GetUser(CInt(usrID))
                        If user IsNot Nothing Then
                            displayName = user.Name
                        End If
                    End If

                    If values.Length > 4 Then tableName = DownloadLogsHelper.ReadReplaceData(values(4))

                    Dim dtoMessage = New LastSingleChatAckLog With {.MessageID = values(0), .ReadDate = OM.Common.Modcommon.ToDateTime(values(1)),
                                                               .DisplayName = displayName, .UserID = usrID, .TableName = tableName}
                    dtoMessages.Add(dtoMessage)
                End If
            Next

            If dtoMessages.Count > 0 Then
                ' Sorting by message and then read date hands each message's reads to the database
                ' oldest first.
                dtoMessages = (From row In dtoMessages Order By row.MessageID, row.ReadDate
                              ).ToList()
                Modcommon.OMLOGDB.UpdateSingleChatAcknowledgedUsers(dtoMessages)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The last element's ReadDate, not the largest, sets the cutoff: if it is day 10, the cutoff
    ''' is day 3, and only strictly later rows are kept, sorted ascending.
    ''' </summary>
    Public Shared Sub ProcessSentReceiveMessageActivityLog(type As String, sentMessageActivityLogs As List(Of SentMessageActivityLog))
        Try

            Dim ActivityLogStartTime As Date
            If sentMessageActivityLogs Is Nothing OrElse sentMessageActivityLogs.Count = 0 Then Exit Sub
            Dim readDate = sentMessageActivityLogs(sentMessageActivityLogs.Count - 1).ReadDate
            ActivityLogStartTime = DateAdd(DateInterval.Day, -7, readDate)
            sentMessageActivityLogs = (From row In sentMessageActivityLogs Where row.ReadDate > ActivityLogStartTime Order By row.ReadDate).ToList
            '' Update all the messages
            Modcommon.OMLOGDB.UpdateSentReceivedMessagesActivityLog(type, ActivityLogStartTime, sentMessageActivityLogs)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Entry fields: 0 is the message ID, 1 the read date, 2 the user ID, 3 the group key and 4 the
    ''' table name; a display name is resolved only for positive user IDs.
    ''' </summary>
    Public Shared Sub UpdateGroupChatAckMessages(aMessageIDs As List(Of String))
        Try
            If aMessageIDs.Count = 0 Then Exit Sub

            Dim values As String()
            Dim dtoMessages = New List(Of LastChatRoomLog)
            Dim displayName As String, usrID As Long, groupKey As String, readDate As Date, tableName As String
            Dim user As LUser
            For Each m In aMessageIDs
                If Not String.IsNullOrEmpty(m) Then
                    values = m.Split("|"c)
                    displayName = String.Empty : usrID = 0 : groupKey = String.Empty : tableName = String.Empty
                    If Not String.IsNullOrEmpty(values(2)) Then
                        Long.TryParse(values(2), usrID)
                        If usrID > 0 Then
                            user = UserCollection.GetUser(CInt(usrID))
                            If user IsNot Nothing Then
                                displayName = user.Name
                            End If
                        End If
                    End If
                    If values.Length > 3 Then groupKey = values(3)
                    readDate = OM.Common.Modcommon.ToDateTime(values(1))
                    If values.Length > 4 Then tableName = DownloadLogsHelper.ReadReplaceData(values(4))

                    ' Without an explicit table, the table is derived from the read date.
                    If String.IsNullOrEmpty(tableName) Then tableName = Modcommon.OMLOGDB.CTableName(readDate)

                    Dim dtoMessage = New LastChatRoomLog With {.MessageID = values(0), .ReadDate = readDate, .DisplayName = displayName, .GroupChatKey = groupKey, .TableName = tableName}
                    dtoMessages.Add(dtoMessage)
                End If
            Next

            If dtoMessages.Count = 0 Then Exit Sub

            dtoMessages = (From row In dtoMessages Order By row.MessageID, row.ReadDate
                              ).ToList()
            ' Also passes the current user's display name to the update.
            Modcommon.OMLOGDB.UpdateGroupChatAcknowledgedUsers(ExClient.Client.Displayname, dtoMessages)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reduces each stored SR entry to its message ID before deleting it; when the list is Nothing,
    ''' the delete is skipped but starred messages are still re-initialised.
    ''' </summary>
    Public Shared Sub DeleteStarredMessages()
        Try
            If _deletedStarMessages IsNot Nothing Then
                Dim starMessageIDs = New List(Of String)
                Dim messageIDs As String()
                For Each msg In _deletedStarMessages
                    If Not String.IsNullOrEmpty(msg.Trim()) Then
                        messageIDs = msg.Split("|"c)
                        starMessageIDs.Add(messageIDs(0))
                    End If
                Next
                Modcommon.OMLOGDB.DeleteStarredMessage(starMessageIDs.ToArray())
            End If
            StarredMessagesHelper.Init()
            ' Clearing the list means a second call without a new reply only re-initialises
            ' starred messages.
            _deletedStarMessages = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
