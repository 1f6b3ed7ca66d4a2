' Persists chat history to the local log database and keeps stored rows in step with later
' receipts, edits and deletions. SaveLogFirst is the entry point for an incoming XMPP message.
' Receipt events (delivered, acknowledged, displayed, reacted, voted) update rows that already
' exist, while ordinary bodies are handed on to be saved. New rows are built as SaveLogDetail
' objects, either through GetLogDetail or directly for group chats. SaveLogDetail then normalises
' the object, ParseLogToDTOLog turns it into a UserLog, and the row is inserted, either inline or
' on a thread-pool thread. Edit, delete and unread helpers find their table from a date, so a row
' is only found when the same date is used as when it was written.
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports NAudio.Wave
Imports OM.Common
Imports OM.Common.Func
Imports OM.OMDB.DTO
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Partial Friend NotInheritable Class Actions
    ''' <summary>
    ''' Marks the message with a "saveddb" attribute once it has been handled, so other code can
    ''' tell it was persisted. It returns early, and leaves no mark, when logging is off, the sender
    ''' is missing, the chat is sealed, or the message is filtered out. Any exception is logged and
    ''' swallowed, so the caller's message handling goes on regardless.
    ''' </summary>
    Friend Shared Sub SaveLogFirst(xClient As OM.Client.XMPPClient, fChat As ChatMaster, fKey As String, msg As OM.Packet.protocol.client.Message)
        Try
            If msg.From Is Nothing OrElse Modcommon.CHATLOG_SAVE = False Then Exit Sub
            Dim createdDate As Date = Now
            ' The "dt" attribute carries the server's UTC timestamp, so stored times stay the same
            ' across devices; without it the local clock is used.
            If msg.HasAttribute("dt") Then
                createdDate = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime()
            End If
            Dim fArg As ExtendsChatArgs = Nothing
            If fChat IsNot Nothing Then
                fArg = Modcommon.ICHAT_TABS.GetExtendsArg(fChat, fKey)
            End If
            Dim isSeal As Boolean = False
            If fArg IsNot Nothing Then
                isSeal = fArg.IsSeal
            End If
            ' Sealed chats are never written to or updated in the log.
            If isSeal = True Then Exit Sub
            If msg.SelectSingleElement(GetType(OM.Packet.protocol.x.Event)) IsNot Nothing Then
                Dim eve As OM.Packet.protocol.x.Event = DirectCast(msg.SelectSingleElement(GetType(OM.Packet.protocol.x.Event)), OM.Packet.protocol.x.Event)
                Dim tableName As String = msg.GetAttribute("mtable")
                Dim toName As String
                ' Sets toName to the name of the party the receipt belongs to. In rooms and groups
                ' this is the sender's resource (nickname). In one-to-one chats it is our own
                ' display name when we sent it, otherwise the partner's name. When no chat args
                ' exist it stays Nothing.
                If fArg?.IsChatRoom OrElse fArg?.IsGroupChat Then
                    toName = msg.From.Resource
                ElseIf fArg?.ToUser IsNot Nothing Then
                    toName = fArg.ToUser.Name
                    If Modcommon.UserID(msg.From) = ExClient.Client.UserId Then
                        toName = ExClient.Client.Displayname
                    Else
                        toName = fArg.ToUser.Name
                    End If
                End If
                Dim ids = eve.Id
                ' eve.Id may hold several message ids separated by commas, e.g. "a1,b2" gives
                ' {"a1","b2"}. Some updates take the raw string and others take the split array.
                Dim splitids() As String = ids.Split(","c)
                Dim _userID As Long
                ' _userID stays 0 when there is no one-to-one partner, as in rooms or with no chat
                ' args.
                If fArg?.ToUser IsNot Nothing Then _userID = fArg.ToUser.UserId

                ' Offline events change no rows, but the message still gets the "saveddb" mark
                ' below.
                If eve.Offline = False Then
                    If eve.ServerDelivered Then
                        ' The server-delivered update needs a known partner id, so it is skipped
                        ' in group contexts where _userID is 0.
                        If _userID > 0 Then UpdateServerDeliveredMessage(_userID, ids, tableName)
                    ElseIf eve.Delivered Then
                        ' Ignores delivery receipts that come from our own account and go to
                        ' someone else, i.e. echoes of receipts we sent to others.
                        If msg.From IsNot Nothing AndAlso Modcommon.UserID(msg.From) = ExClient.Client.UserId AndAlso Modcommon.UserID(msg.To) <> ExClient.Client.UserId Then Exit Sub
                        For Each itm In splitids
                            UpdateDeliveredMessage(_userID, itm, tableName)
                        Next
                    ElseIf eve.Acknowledge Then
                        ' Acknowledge requests set the acknowledgement flags on the stored rows;
                        ' groups update by key, one-to-one chats by partner id.
                        If fArg?.IsGroupChat OrElse fArg?.IsChatRoom Then
                            UpdateGroupChatAcknowledgementMessage(fArg.Key, ids, tableName, True, False, True, True, False)
                        ElseIf fArg?.ToUser IsNot Nothing Then
                            UpdateAcknowledgementMessage(fArg.ToUser.UserId, ids, tableName, True, False, True, True)
                        End If
                    ElseIf eve.Acknowledged Then
                        If fArg?.IsChatRoom OrElse fArg?.IsGroupChat Then
                            ' Records which member acknowledged. If the acknowledger's nickname is
                            ' our own display name, another of our devices read the message, so it
                            ' is also marked as read here.
                            UpdateGroupAcknowledgedUsers(fArg.Key, eve.Id, msg.From.Resource, tableName)
                            If toName = ExClient.Client.Displayname Then
                                ''may be in other devices
                                UpdateGroupUnreadMessage(fArg.Key, splitids, tableName, False)
                            End If
                        ElseIf fArg IsNot Nothing Then
                            UpdateUnreadMessage(Modcommon.UserID(fArg.Key), splitids, tableName, True, True)
                            UpdateSingleChatAcknowledgedUser(Modcommon.UserID(fArg.Key), eve.Id, toName, tableName)
                        End If
                    ElseIf eve.Displayed Then
                        ' A displayed receipt that carries this client's own session id came from
                        ' this session and is dropped; receipts from other sessions mark the ids
                        ' as read.
                        Dim receiptSessionId As String = msg.GetAttribute("sessionid")
                        If String.IsNullOrEmpty(receiptSessionId) = False AndAlso receiptSessionId = ExClient.Client.SessionID Then
                            Exit Sub
                        End If
                        UpdateUnreadMessage(_userID, splitids, tableName, False)
                    ElseIf eve.Reacted OrElse eve.Voted Then
                        ' Votes read the "vm" attribute and reactions read "rm". After the stored
                        ' message is updated, the recent tab gets the same value. The last-but-two
                        ' flag there is true only when the chat has no newer message.
                        If eve.Voted Then
                            UpdateVoteMessageUsers(eve.Id, msg.GetAttribute("vm"), toName, 0, tableName, createdDate, True)
                        Else
                            UpdateReactMessageUsers(eve.Id, msg.GetAttribute("rm"), toName, 0, tableName, createdDate, True)
                        End If
                        If fArg IsNot Nothing AndAlso eve.Voted Then
                            Dim v = msg.GetAttribute("vm")
                            SetVoteMessageInRecentTab(tableName, fArg.Key, eve.Id, toName, v, Not fArg.NewMessageExists, fArg.IsGroupChat, fArg.IsChatRoom)
                        ElseIf fArg IsNot Nothing Then
                            Dim r = msg.GetAttribute("rm")
                            SetReactMessageInRecentTab(tableName, fArg.Key, eve.Id, toName, r, Not fArg.NewMessageExists, fArg.IsGroupChat, fArg.IsChatRoom)
                        End If
                    End If
                End If
                msg.SetAttribute("saveddb", "1")
            Else
                ' From here on, only messages with a body are saved; receipts handled above never
                ' reach here.
                If msg.Body Is Nothing Then Exit Sub
                If msg.Type = MessageType.chat OrElse msg.Type = MessageType.groupchat Then
                    ' Chat and groupchat messages sent from our own bare JID are skipped, since
                    ' they are logged when sent. The exception is messages with a "task"
                    ' attribute.
                    If msg.From.Bare.ToString() = ExClient.Client.UserKey AndAlso msg.HasAttribute("task") = False Then Exit Sub
                End If
                Dim otr As Boolean = False
                ' The "otr" flag is only honoured when "notify" is also present. Off-the-record
                ' and buzz messages are never stored.
                If msg.HasAttribute("notify") AndAlso msg.HasAttribute("otr") Then 'from json
                    otr = Func.CBitToBoolean(msg.GetAttribute("otr"))
                End If
                If otr = True OrElse msg.HasAttribute("buzz") Then Exit Sub
                SaveLog(msg, False)
                msg.SetAttribute("saveddb", "1")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wrapper that passes the packet on and logs any exception instead of letting it reach the
    ''' caller.
    ''' </summary>
    Public Shared Sub SaveLog(xClient As OM.Client.XMPPClient, msg As OM.Packet.protocol.client.Message)
        Try
            ThreadSaveLog(xClient, msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues the insert on the .NET thread pool and returns at once, so callers can't assume the
    ''' row exists yet. Failures inside the work item are logged by SaveLogDetail's own handler.
    ''' </summary>
    Public Shared Sub ThreadSaveLog(logDetail As SaveLogDetail)
        Try
            ThreadPool.QueueUserWorkItem(AddressOf SaveLogDetail, logDetail)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Normalises a SaveLogDetail and inserts it as one UserLog row. It is called inline or from
    ''' the thread pool.
    ''' </summary>
    Public Shared Function SaveLogDetail(logDetail As SaveLogDetail) As Boolean
        Try
            ' With logging switched off, chat-room entries are still stored but with their text
            ' blanked; every other kind is dropped.
            If Modcommon.CHATLOG_SAVE = False Then
                If (logDetail.IsChatRoom = True) Then
                    logDetail.Message = String.Empty
                Else : Exit Function
                End If
            End If
            Dim tableName As String = logDetail.TableName
            If String.IsNullOrEmpty(tableName) Then
                ' If no table was given, it is derived from the creation time, so the same date
                ' always picks the same table.
                tableName = Modcommon.OMLOGDB.CTableName(logDetail.CreatedTime)
            End If
            If logDetail.IsGroupChat = True Then
                ' In group chats the direction is inferred: "S" when FromName equals our display
                ' name, otherwise "R". FromName must not be Nothing, or the Equals call throws and
                ' the save is only logged.
                If logDetail.FromName.Equals(ExClient.Client.Displayname) Then
                    logDetail.Type = "S"
                Else
                    logDetail.Type = "R"
                End If
                ' For a non-edit group message that is already stored, only the existing row's
                ' file-log state is updated and no second row is inserted. This keeps redelivered
                ' group messages from duplicating.
                If logDetail.IsEdit = False AndAlso Modcommon.OMLOGDB.CheckGroupChatMessageLogTable(tableName, logDetail.GroupChatKey, logDetail.messageId, logDetail.CreatedTime) = True Then
                    Modcommon.OMLOGDB.UpdateGroupFileLogMessage(tableName, logDetail.CreatedTime, logDetail.GroupChatKey, logDetail.messageId, False)
                    Exit Function
                End If
            End If
            If logDetail.IsFile Then
                If String.IsNullOrEmpty(logDetail.FileName) Then
                    ' A missing file name is taken from the message text. The mode text follows
                    ' the direction: "file received" for "R", "file sent" for anything else.
                    logDetail.FileName = RegexHelper.FileName(logDetail.Message)
                End If
                If String.IsNullOrEmpty(logDetail.FileMode) Then
                    If logDetail.Type = "R" Then
                        logDetail.FileMode = "file received"
                    Else
                        logDetail.FileMode = "file sent"
                    End If
                End If
            End If
            ' The default font spec "Segoe UI|10|#000000" is stored as an empty format, the same
            ' as Nothing.
            If logDetail.MsgFormat Is Nothing OrElse logDetail.MsgFormat.Equals("Segoe UI|10|#000000") Then
                logDetail.MsgFormat = String.Empty
            End If

            ' IsPeer always comes from the current client and overrides any caller value.
            logDetail.IsPeer = ExClient.Client.IsPeerClient
            Modcommon.OMLOGDB.InsertUserLogTable(tableName, ParseLogToDTOLog(logDetail))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Maps a SaveLogDetail onto the UserLog DTO field by field. If TableName is empty, it is
    ''' filled in on the input object itself, so the DTO and the detail agree. Note the renamed
    ''' fields: IsClientDelivered becomes IsDelivered, and AttachedFiles becomes
    ''' Files_Attached_Path.
    ''' </summary>
    Public Shared Function ParseLogToDTOLog(logDetail As SaveLogDetail) As UserLog
        If String.IsNullOrEmpty(logDetail.TableName) Then
            logDetail.TableName = Modcommon.OMLOGDB.CTableName(logDetail.CreatedTime)
        End If
        Return New UserLog() With {.CreatedTime = Modcommon.ToStandardDateString(logDetail.CreatedTime),
            .UserID = logDetail.UserID, .Type = logDetail.Type, .FromName = logDetail.FromName,
            .ToName = logDetail.ToName, .MsgFormat = logDetail.MsgFormat,
            .MessageID = logDetail.messageId, .Message = logDetail.Message,
            .IsUnread = logDetail.IsUnread,
                .IsEdit = logDetail.IsEdit, .IsAnnouncement = logDetail.IsAnnouncement, .IsFile = logDetail.IsFile,
                .IsVoiceCall = logDetail.IsVoiceCall,
                .IsApiNotify = logDetail.IsApiNotify, .ApiColor = logDetail.ApiColor, .ApiTitle = logDetail.ApiTitle,
                .FileName = logDetail.FileName, .FileMode = logDetail.FileMode, .IsServerDelivered = logDetail.IsServerDelivered,
                .IsPluginFile = logDetail.IsPluginFile, .ReplyMessageID = logDetail.ReplyMessageID, .IsDelivered = logDetail.IsClientDelivered,
                .Files_Attached_Path = logDetail.AttachedFiles, .IsPeer = logDetail.IsPeer, .IsAcknowledgement = logDetail.IsAcknowledgement,
                .GroupChatKey = logDetail.GroupChatKey, .IsGroupChat = logDetail.IsGroupChat, .IsChatRoom = logDetail.IsChatRoom,
                .IsGroupchatSubject = logDetail.IsGroupChatSubject, .IsRightsideNotify = logDetail.IsRightSideNotify,
                .FileDescription = logDetail.FileDescription, .IsHtml = logDetail.IsHtml, .RemoteServerID = logDetail.RemoteServerID,
            .IsReactMessage = logDetail.IsReactMessage, .TableName = logDetail.TableName, .IsVoteMessage = logDetail.IsVoteMessage, .OrderId = logDetail.OrderId}
    End Function

    ''' <summary>
    ''' Builds a received ("R") group-chat file row from a file-transfer IQ. The group key is the
    ''' sender's bare JID and the sender name is its resource. The message text is the SI file's
    ''' name. If "orghash" is present it wins over "hash" as the message id. If anything fails, such
    ''' as an IQ with no SI element, the error is logged and Nothing is returned.
    ''' </summary>
    Public Shared Function ParseFileMessageIQ(iq As OM.Packet.protocol.client.IQ) As UserLog
        Try
            Dim userLog As New UserLog()
            userLog.Type = "R"
            userLog.CreatedTime = Modcommon.ToStandardDateString(Now)
            If iq.HasAttribute("dt") Then
                userLog.CreatedTime = Modcommon.ToStandardDateString(StringHelper.UTCFormatDate(iq.GetAttribute("dt")).ToLocalTime())
            End If
            userLog.GroupChatKey = iq.From.Bare
            If iq.HasAttribute("orghash") Then
                userLog.MessageID = iq.GetAttribute("orghash")
            ElseIf iq.HasAttribute("hash") Then
                userLog.MessageID = iq.GetAttribute("hash")
            End If
            userLog.FromName = iq.From.Resource
            Dim si = TryCast(iq.SelectSingleElement(GetType(OM.Packet.protocol.advanced.SI)), OM.Packet.protocol.advanced.SI)
            userLog.Message = si.File.Name
            userLog.IsGroupChat = True
            userLog.IsChatRoom = False
            userLog.IsFile = True
            userLog.IsPeer = False
            Return userLog
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Converts a stored offline message into an outgoing ("S") UserLog with both delivery flags
    ''' cleared. IsChatRoom must hold a value, since .Value on an empty nullable throws. IIf
    ''' evaluates both branches, and ToName becomes the group key only for chat rooms, e.g. ToName
    ''' "room1" with IsChatRoom True gives GroupChatKey "room1", otherwise "".
    ''' </summary>
    Public Shared Function ParseOfflineLogToDTOLog(logDetail As OfflineMessage) As UserLog
        Return New UserLog() With {.CreatedTime = Modcommon.ToStandardDateString(OM.Common.Modcommon.CToDateTime(logDetail.CreatedTime)), .UserID = logDetail.UserID, .Type = "S", .FromName = logDetail.FromName, .ToName = logDetail.ToName, .MsgFormat = logDetail.Format, .MessageID = logDetail.MessageID, .Message = logDetail.Message, .IsUnread = logDetail.IsUnread,
            .IsEdit = logDetail.IsEdit, .IsAnnouncement = logDetail.IsAnnouncement, .IsFile = logDetail.IsFile, .FileName = logDetail.FileName, .FileMode = logDetail.FileMode, .IsServerDelivered = False,
            .ReplyMessageID = logDetail.ReplyMessageID, .IsDelivered = False, .Files_Attached_Path = logDetail.FilesAttached, .IsPeer = ExClient.Client.IsPeerClient, .IsAcknowledgement = logDetail.IsAcknowledgement, .GroupChatKey = CStr(IIf(logDetail.IsChatRoom.Value, logDetail.ToName, "")), .IsChatRoom = logDetail.IsChatRoom, .FileDescription = logDetail.FileDescription}
    End Function

    ''' <summary>
    ''' Packs the loose arguments into a SaveLogDetail and fills in the table name from createdTime
    ''' when none is given. On an exception it returns Nothing, which the save paths then pass on as
    ''' is.
    ''' </summary>
    Public Shared Function GetLogDetail(createdTime As Date, userID As Long, type As String, toName As String, fromName As String, messageId As String, message As String, Optional isAnnouncement As Boolean = False, Optional isFile As Boolean = False, Optional isUnread As Boolean = False, Optional isApiNotify As Boolean = False, Optional apiColor As String = "", Optional apiTitle As String = "", Optional fileName As String = "", Optional fileMode As String = "", Optional isServerDelivered As Boolean = False, Optional isThreadSave As Boolean = True, Optional isVoiceCall As Boolean = False, Optional isPluginFile As Boolean = False, Optional msgFormat As String = "", Optional replyMessageID As String = "", Optional isClientDelivered As Boolean = False, Optional attachedFiles As String = "", Optional isAcknowledgement As Boolean = False, Optional isEdit As Boolean = False, Optional groupChatKey As String = "", Optional isGroupChat As Boolean = False, Optional isChatRoom As Boolean = False, Optional isGroupChatSubject As Boolean = False, Optional isRightSideNotify As Boolean = False, Optional fileDescription As String = "", Optional isHtml As Boolean = False, Optional remoteServerID As Long = 0, Optional isReactMessage As Boolean = False, Optional tableName As String = "", Optional isVoteMessage As Boolean = False) As SaveLogDetail
        Dim logDetail As SaveLogDetail = Nothing
        Try
            If String.IsNullOrEmpty(tableName) Then
                tableName = Modcommon.OMLOGDB.CTableName(createdTime)
            End If
            logDetail = New SaveLogDetail With {.CreatedTime = createdTime, .UserID = userID, .Type = type, .ToName = toName, .FromName = fromName, .MsgFormat = msgFormat, .messageId = messageId, .Message = message, .IsAnnouncement = isAnnouncement, .IsFile = isFile, .IsVoiceCall = isVoiceCall, .IsUnread = isUnread, .IsApiNotify = isApiNotify, .ApiColor = apiColor, .ApiTitle = apiTitle, .FileName = fileName, .FileMode = fileMode, .IsServerDelivered = isServerDelivered, .IsClientDelivered = isClientDelivered, .IsPluginFile = isPluginFile, .ReplyMessageID = replyMessageID, .AttachedFiles = attachedFiles, .IsAcknowledgement = isAcknowledgement, .IsEdit = isEdit, .GroupChatKey = groupChatKey, .IsGroupChat = isGroupChat, .IsChatRoom = isChatRoom, .IsGroupChatSubject = isGroupChatSubject, .IsRightSideNotify = isRightSideNotify, .FileDescription = fileDescription, .IsHtml = isHtml, .RemoteServerID = remoteServerID, .IsReactMessage = isReactMessage, .TableName = tableName, .IsVoteMessage = isVoteMessage}
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return logDetail
    End Function

    ''' <summary>
    ''' One-to-one save path. It does nothing when logging is off. Reaction, vote and table-name
    ''' values take GetLogDetail's defaults. isThreadSave picks between queuing on the thread pool
    ''' and saving synchronously.
    ''' </summary>
    Public Shared Sub SaveLog(createdTime As Date, userID As Long, type As String, toName As String, fromName As String, messageId As String, message As String, Optional isAnnouncement As Boolean = False, Optional isFile As Boolean = False, Optional isunread As Boolean = False, Optional isApiNotify As Boolean = False, Optional apiColor As String = "", Optional apiTitle As String = "", Optional fileName As String = "", Optional fileMode As String = "", Optional isServerDelivered As Boolean = False, Optional isThreadSave As Boolean = True, Optional isVoiceCall As Boolean = False, Optional isPluginFile As Boolean = False, Optional msgformat As String = "", Optional replyMessageID As String = "", Optional isClientDelivered As Boolean = False, Optional attachedFiles As String = "", Optional isAcknowledgement As Boolean = False, Optional isEdit As Boolean = False, Optional groupChatKey As String = "", Optional isGroupChat As Boolean = False, Optional isChatRoom As Boolean = False, Optional isGroupChatSubject As Boolean = False, Optional isRightSideNotify As Boolean = False, Optional fileDescription As String = "", Optional isHtmll As Boolean = False, Optional remoteServerID As Long = 0)
        Try
            If Modcommon.CHATLOG_SAVE = False Then Exit Sub
            Dim logDetail As SaveLogDetail = GetLogDetail(createdTime, userID, type, toName, fromName, messageId, message, isAnnouncement, isFile, isunread, isApiNotify, apiColor, apiTitle, fileName, fileMode, isServerDelivered, isThreadSave, isVoiceCall, isPluginFile, msgformat, replyMessageID, isClientDelivered, attachedFiles, isAcknowledgement, isEdit, groupChatKey, isGroupChat, isChatRoom, isGroupChatSubject, isRightSideNotify, fileDescription, isHtmll, remoteServerID)
            If isThreadSave Then
                ThreadSaveLog(logDetail)
            Else
                SaveLogDetail(logDetail)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Group-chat save path. It returns False only when logging is off and True otherwise. Type and
    ''' table are left empty here, so SaveLogDetail derives "S"/"R" from displayName and picks the
    ''' table from createdTime.
    ''' </summary>
    Public Shared Function SaveLog(createdTime As Date, displayName As String, gcKey As String, message As String, messageid As String, isChatRoom As Boolean, Optional msgformat As String = "", Optional isFile As Boolean = False, Optional isApiNotify As Boolean = False, Optional apiColor As String = "", Optional apiTitle As String = "", Optional fileName As String = "", Optional fileMode As String = "", Optional isGroupChatSubject As Boolean = False, Optional isRightSideNotify As Boolean = False, Optional isThreadSave As Boolean = True, Optional isVoiceCall As Boolean = False, Optional isPluginFile As Boolean = False, Optional replyMessageID As String = "", Optional isUnread As Boolean = False, Optional isServerDelivered As Boolean = False, Optional isAcknowledgement As Boolean = False, Optional fileDescription As String = "") As Boolean
        Try
            If Modcommon.CHATLOG_SAVE = False Then Return False
            Dim logDetail As New SaveLogDetail With {.CreatedTime = createdTime, .FromName = displayName, .IsGroupChat = True, .GroupChatKey = gcKey, .Message = message, .messageId = messageid, .MsgFormat = msgformat, .IsChatRoom = isChatRoom, .IsFile = isFile, .IsApiNotify = isApiNotify, .ApiColor = apiColor, .ApiTitle = apiTitle, .FileName = fileName, .FileMode = fileMode, .IsGroupChatSubject = isGroupChatSubject, .IsRightSideNotify = isRightSideNotify, .IsVoiceCall = isVoiceCall, .IsPluginFile = isPluginFile, .ReplyMessageID = replyMessageID, .IsUnread = isUnread, .IsServerDelivered = isServerDelivered, .IsAcknowledgement = isAcknowledgement, .FileDescription = fileDescription}

            If isThreadSave Then
                ThreadSaveLog(logDetail)
            Else
                SaveLogDetail(logDetail)
            End If
        Catch ex As Exception
            Func.LogData("SaveLog2", ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Updates the stored file row for messageId with the given type, in the table derived from
    ''' createdTime.
    ''' </summary>
    Public Shared Sub EditFileLog(createdTime As Date, userID As Long, type As String, messageId As String)
        Try
            Dim tableName As String = Modcommon.OMLOGDB.CTableName(createdTime)
            Modcommon.OMLOGDB.UpdateFileLogMessage(tableName, createdTime, messageId, type, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Convenience overload that uses the current time as the message date. When tableName is
    ''' empty, only rows in the current time's table can be found.
    ''' </summary>
    Public Shared Sub EditLog(userID As Long, messageId As String, message As String, Optional isUnread As Boolean = False, Optional isDelivered As Boolean = False, Optional isServerDelivered As Boolean = False, Optional isAcknowledgement As Boolean = False,
 Optional isFile As Boolean = False, Optional tableName As String = "")
        Try
            EditLog(userID, messageId, message, Now, isUnread, isDelivered, isServerDelivered, isAcknowledgement, isFile, tableName)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub EditLog(userID As Long, messageId As String, message As String, messageDate As Date, Optional isUnread As Boolean = False, Optional isDelivered As Boolean = False, Optional isServerDelivered As Boolean = False, Optional isAcknowledgement As Boolean = False, Optional isFile As Boolean = False, Optional tableName As String = "")
        Try
            If String.IsNullOrEmpty(tableName) Then
                tableName = Modcommon.OMLOGDB.CTableName(messageDate)
            End If
            ' CInt narrows the Long id; a value above Int32.MaxValue throws OverflowException,
            ' which is caught and logged, and no update is made.
            Modcommon.OMLOGDB.UpdateLogMessage(tableName, CInt(userID), messageId, message, isUnread, isDelivered, isServerDelivered, messageDate, isAcknowledgement, isFile)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The first argument is used as the group-chat key. Edits made here use the current time and
    ''' leave the unread and acknowledgement flags cleared.
    ''' </summary>
    Public Shared Sub EditGroupChatLog(userID As String, messageId As String, message As String, Optional isFile As Boolean = False)
        Try
            EditGroupChatLog(userID, messageId, message, Now, False, False, isFile)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub EditGroupChatLog(groupChatKey As String, messageId As String, message As String, messageDate As Date, Optional isUnread As Boolean = False, Optional isAcknowledgement As Boolean = False, Optional isFile As Boolean = False, Optional tableName As String = "")
        Try
            If String.IsNullOrEmpty(tableName) Then
                tableName = Modcommon.OMLOGDB.CTableName(messageDate)
            End If
            Modcommon.OMLOGDB.UpdateGroupchatMessage(tableName, groupChatKey, messageId, message, isUnread, messageDate, isAcknowledgement, isFile)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Duplicate check for one-to-one rows within the table for messageDate.
    ''' </summary>
    Private Shared Function CheckChatMessageAlreadyExists(messageID As String, msg As String, messageDate As Date) As Boolean
        Dim tableName As String = Modcommon.OMLOGDB.CTableName(messageDate)
        Return Modcommon.OMLOGDB.CheckChatMessageAlreadyExists(tableName, messageID, msg)
    End Function

    ''' <summary>
    ''' Duplicate check for an incoming group message. For a correction, the id comes from the
    ''' "replace" element so the original row is matched. File messages compare by extracted file
    ''' name rather than raw body. The date is taken from the "dt" attribute.
    ''' </summary>
    Private Shared Function CheckGroupchatMessageAlreadyExists(msg As OM.Packet.protocol.client.Message) As Boolean
        Dim gKey As String = msg.From.Bare
        Dim msgid As String
        If msg.SelectSingleElement("replace") IsNot Nothing Then
            msgid = msg.SelectSingleElement("replace").GetAttribute("id")
        Else : msgid = msg.Id
        End If
        Dim messageDate As Date = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime()
        Dim message As String = msg.Body
        If msg.HasAttribute("fi") Then
            message = RegexHelper.FileName(message)
        End If
        Return CheckGroupchatMessageAlreadyExists(gKey, msgid, message, messageDate)
    End Function

    Private Shared Function CheckGroupchatMessageAlreadyExists(gKey As String, messageID As String, msg As String, messageDate As Date) As Boolean
        Dim tableName As String = Modcommon.OMLOGDB.CTableName(messageDate)
        Return Modcommon.OMLOGDB.CheckGroupchatMessageAlreadyExists(tableName, gKey, messageID, msg, messageDate)
    End Function

    ''' <summary>
    ''' Deletes by blanking the message text rather than removing the row. With saveToDb False, only
    ''' the unread flag is cleared, and only when requested. In every case the received file on disk
    ''' and any starred entry are removed.
    ''' </summary>
    Public Shared Sub DeleteLog(userID As Long, messageId As String, Optional isUnread As Boolean = False, Optional tableName As String = "", Optional saveToDb As Boolean = True)
        Try
            If saveToDb = True Then
                EditLog(userID, messageId, "", isUnread, False, False, False, False, tableName)
            ElseIf isUnread = True Then
                UpdateUnreadMessage(userID, messageId, tableName, isUnread)
            End If
            DeleteFileOfMessage(userID, "", messageId)
            Modcommon.OMLOGDB.DeleteStarredMessage(messageId)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks the message up in the table for the current time. It deletes the local file only for
    ''' received ("R") file messages with a stored path; sent files are left on disk.
    ''' </summary>
    Private Shared Sub DeleteFileOfMessage(userID As Long, groupChatKey As String, messageId As String)
        Try
            Dim smsg = Modcommon.OMLOGDB.GetLogMessage(Modcommon.OMLOGDB.CTableName(Now), userID, messageId, groupChatKey, False, False, False, ExClient.Client.UserId)
            Dim isFile = If(smsg IsNot Nothing, smsg.IsFile, False)
            If isFile AndAlso smsg.Type = "R" AndAlso Not String.IsNullOrEmpty(smsg.FilePath) Then
                Func.DeleteFile(smsg.FilePath)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Group counterpart of DeleteLog. It blanks the text in the group row and passes 0 as the user
    ''' id when removing the attached file.
    ''' </summary>
    Public Shared Sub DeleteGroupChatLog(groupChatKey As String, messageId As String, Optional isUnread As Boolean = False, Optional tableName As String = "", Optional saveToDb As Boolean = True)
        Try
            If saveToDb = True Then
                EditGroupChatLog(groupChatKey, messageId, "", Now, isUnread, tableName:=tableName)
            ElseIf isUnread = True Then
                UpdateGroupUnreadMessage(groupChatKey, New String() {messageId}, tableName, isUnread)
            End If
            DeleteFileOfMessage(0, groupChatKey, messageId)
            Modcommon.OMLOGDB.DeleteStarredMessage(messageId)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the given ids as read: the unread state passed down is always False, and the
    ''' acknowledgement flags are passed through. Without a table name, only the current time's
    ''' table is updated.
    ''' </summary>
    Public Shared Sub UpdateUnreadMessage(toUserID As Long, messageIDs As String(), Optional tableName As String = "", Optional isAcknowledgement As Boolean = False, Optional isAcknowledged As Boolean = False)
        Try
            If String.IsNullOrEmpty(tableName) Then
                tableName = Modcommon.OMLOGDB.CTableName(Now)
            End If
            Modcommon.OMLOGDB.UpdateUnreadMessages(tableName, CInt(toUserID), messageIDs, False, isAcknowledgement, isAcknowledged)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
