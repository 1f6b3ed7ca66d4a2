' Writes chat messages, and changes to their status, into the local message log database through
' the OMLOGDB helpers. SaveLogFirst reads an incoming packet. Event elements (server delivery,
' delivery, acknowledgement, display, reaction and vote receipts) update rows that already exist,
' and a plain body is saved as a new row. The SaveLog overloads build a SaveLogDetail and pass it
' to SaveLogDetail, either inline or on the thread pool through ThreadSaveLog; SaveLogDetail
' normalises the detail and ParseLogToDTOLog maps it to the UserLog that is inserted. When a
' caller gives no table name, it is taken from OMLOGDB.CTableName on a date, so the date passed
' decides which table is read or written.
Option Strict Off
Option Explicit On

Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports OM.Network
Imports System.IO
Imports OM.Packet.protocol.x
Imports System.Threading
Imports OM.Packet.protocol.client
Imports OM.Common
Imports OM.OMDB.DTO
Imports System.Runtime.CompilerServices
Imports System.Web
Imports OM.DragDrop
Imports System.Xml.Linq
Imports OM.Packet.protocol.advanced
Imports OM.ChatCommands

Partial Friend NotInheritable Class Actions
#Region "Write Message logs to database"

    ''' <summary>
    ''' Sorts one incoming message packet into a status update or a new log row. fChat and fKey
    ''' locate the open chat tab whose arguments give the conversation kind, the peer and the sealed
    ''' flag; without fChat, instantArg stays Nothing and every branch that needs it is skipped.
    ''' xClient is not read here; the current client comes from ExClient. Every exception is logged
    ''' and swallowed, so a failure leaves the packet without the saveddb marker.
    ''' </summary>
    Private Shared Sub SaveLogFirst(ByVal xClient As OM.Client.XMPPClient, ByVal fChat As ChatMaster,
                                    ByVal fKey As String, ByVal msg As OM.Packet.protocol.client.Message)
        Try
            ' Nothing is logged when the sender is missing or chat logging is turned off globally
            ' through CHATLOG_SAVE.
            If msg.From Is Nothing OrElse Not CHATLOG_SAVE Then Exit Sub
            ' tOn is the time stamped on reactions and votes: the current local time unless the
            ' packet carries a "dt" attribute, which is parsed as UTC and converted to local time.
            Dim tOn As Date = Now
            If msg.HasAttribute("dt") Then tOn = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime()
            Dim instantArg As ExtendsChatArgs = Nothing
            If fChat IsNot Nothing Then instantArg = ICHAT_TABS.GetExtendsArg(fChat, fKey)
            Dim isSealed As Boolean = False
            If instantArg IsNot Nothing Then isSealed = instantArg.IsSeal
            ' A sealed conversation is never written to the log, whether the packet is an event or
            ' a message body.
            If isSealed Then Exit Sub
            ' Packets with an x Event element are receipts about earlier messages, so they update
            ' existing rows instead of inserting a new one.
            If msg.SelectSingleElement(GetType(OM.Packet.protocol.x.Event)) IsNot Nothing Then
                Dim eventInfo As OM.Packet.protocol.x.Event = CType(msg.SelectSingleElement(GetType(OM.Packet.protocol.x.Event)), OM.Packet.protocol.x.Event)
                ' The "mtable" attribute names the log table that holds the original message; when
                ' it is empty, the update helpers fall back to a table derived from a date.
                Dim tableName As String = msg.GetAttribute("mtable")
                Dim displayName As String
                ' displayName is the name recorded against reactions, votes and acknowledgements.
                ' In a group or room it is the sender's resource; in a one-to-one chat it is the
                ' local user's own display name when the local user sent the event, and otherwise
                ' the peer's name. When there is no tab argument it stays Nothing.
                If instantArg?.IsChatRoom OrElse instantArg?.IsGroupChat Then
                    displayName = msg.From.Resource
                Else
                    If instantArg?.ToUser IsNot Nothing Then
                        displayName = instantArg.ToUser.Name
                        If UserID(msg.From) = ExClient.Client.UserId Then
                            displayName = ExClient.Client().Displayname
                        Else
                            displayName = instantArg.ToUser.Name
                        End If
                    End If
                End If
                Dim msgId As String = eventInfo.Id
                ' One event can cover several messages as a comma-separated id list; for example,
                ' "a1,b2" splits into {"a1","b2"}. Some branches use the split array and others
                ' pass the raw string.
                Dim msgIds As String() = msgId.Split(",")
                ' toUserId stays 0 when the tab has no single peer, as in group chats. A 0 here
                ' stops the server-delivered update.
                Dim toUserId As Long = 0
                If instantArg?.ToUser IsNot Nothing Then
                    toUserId = instantArg.ToUser.UserID
                End If
                ' Offline events are ignored. Among the flags, only the first one set is handled,
                ' in this order: ServerDelivered, Delivered, Acknowledge, Acknowledged, Displayed,
                ' then Reacted or Voted.
                If eventInfo.Offline = False Then
                    If eventInfo.ServerDelivered = True Then
                        If toUserId > 0 Then UpdateServerDeliveredMessage(toUserId, msgId, tableName)
                    ElseIf eventInfo.Delivered = True Then
                        ' A delivery receipt that comes from the local user and is addressed to
                        ' someone else is skipped, so only receipts about messages delivered to
                        ' this user's side change the rows.
                        If msg.From IsNot Nothing AndAlso UserID(msg.From) = ExClient.Client().UserId AndAlso UserID(msg.To) <> ExClient.Client().UserId Then
                            Exit Sub
                        End If
                        ' Each id in the list is updated on its own, unlike the server-delivered
                        ' branch, which passes the whole comma-separated string.
                        For Each msgIdSplit As String In msgIds
                            UpdateDeliveredMessage(toUserId, msgIdSplit, tableName)
                        Next
                    ElseIf eventInfo.Acknowledge = True Then
                        ' Group chats and rooms are keyed by the tab key, and one-to-one chats by
                        ' the peer's user id. With no tab argument, neither update runs.
                        If instantArg?.IsGroupChat OrElse instantArg?.IsChatRoom Then
                            UpdateGroupChatAcknowledgementMessage(instantArg.Key, msgId, tableName, True, False, True, True, False)
                        ElseIf instantArg?.ToUser IsNot Nothing Then
                            UpdateAcknowledgementMessage(instantArg.ToUser.UserId, msgId, tableName, True, False, True, True)
                        End If
                    ElseIf eventInfo.Acknowledged = True Then
                        ' For groups, the sender's resource is added to the message's list of
                        ' acknowledging users. When that name equals the local display name, the
                        ' group rows are also updated with unread passed as False.
                        If instantArg?.IsChatRoom OrElse instantArg?.IsGroupChat Then
                            UpdateGroupAcknowledgedUsers(instantArg.Key, eventInfo.Id, msg.From.Resource, tableName)
                            If displayName = ExClient.Client.Displayname Then
                                UpdateGroupUnreadMessage(instantArg.Key, msgIds, tableName, False)
                            End If
                        ElseIf instantArg IsNot Nothing Then
                            ' For one-to-one chats, the user id comes from the tab key. The unread
                            ' update runs with both acknowledgement flags set before the
                            ' acknowledging user is recorded.
                            UpdateUnreadMessage(UserID(instantArg.Key), msgIds, tableName, True, True)
                            UpdateSingleChatAcknowledgedUser(UserID(instantArg.Key), eventInfo.Id, displayName, tableName)

                        End If
                    ElseIf eventInfo.Displayed = True Then
                        Dim sessionId As String = msg.GetAttribute("sessionid")
                        ' A displayed event carrying this client's own session id is skipped.
                        ' Events without a session id, or with another session's id, update the
                        ' rows through toUserId.
                        If Not String.IsNullOrEmpty(sessionId) AndAlso sessionId = ExClient.Client().SessionID Then Exit Sub
                        UpdateUnreadMessage(toUserId, msgIds, tableName, False, False)
                    ElseIf eventInfo.Reacted = True OrElse eventInfo.Voted = True Then
                        ' The "vm" or "rm" attribute holds the id of the message that was voted on
                        ' or reacted to. The event id, the display name and tOn are stored against
                        ' it.
                        If eventInfo.Voted = True Then
                            UpdateVoteMessageUsers(eventInfo.Id, msg.GetAttribute("vm"), displayName, 0, tableName, tOn, True)
                        Else
                            UpdateReactMessageUsers(eventInfo.Id, msg.GetAttribute("rm"), displayName, 0, tableName, tOn, True)

                        End If
                        ' After the log rows are updated, the recent-chats tab is refreshed with
                        ' the same ids. The unread hint passed to it is the inverse of the tab's
                        ' NewMessageExists flag.
                        Dim msgActualId = If(eventInfo.Voted, msg.GetAttribute("vm"), msg.GetAttribute("rm"))
                        If instantArg IsNot Nothing AndAlso eventInfo.Voted = True Then
                            SetVoteMessageInRecentTab(tableName, instantArg.Key, eventInfo.Id, displayName, msgActualId, Not instantArg.NewMessageExists, instantArg.IsGroupChat, instantArg.IsChatRoom)
                        ElseIf instantArg IsNot Nothing Then
                            SetReactMessageInRecentTab(tableName, instantArg.Key, eventInfo.Id, displayName, msgActualId, Not instantArg.NewMessageExists, instantArg.IsGroupChat, instantArg.IsChatRoom)
                        End If
                    End If
                End If
                ' The packet is marked as saved after any event is handled, even when it was
                ' offline or no flag matched.
                msg.SetAttribute("saveddb", "1")
            Else
                ' A message without a body has nothing to store.
                If msg.Body Is Nothing Then Exit Sub
                If msg.Type = OM.Packet.protocol.client.MessageType.Chat OrElse msg.Type = OM.Packet.protocol.client.MessageType.Groupchat Then
                    ' Chat or groupchat messages sent from the local user's own bare address are
                    ' not saved again, unless they carry a "task" attribute.
                    If msg.From.Bare.ToString() = ExClient.Client.UserKey AndAlso Not msg.HasAttribute("task") Then
                        Exit Sub
                    End If
                End If
                ' On notify packets, the "otr" bit can seal the message even when the tab itself
                ' is not sealed. Buzz packets are never logged.
                If msg.HasAttribute("notify") AndAlso msg.HasAttribute("otr") Then isSealed = Func.CBitToBoolean(msg.GetAttribute("otr"))
                If isSealed OrElse msg.HasAttribute("buzz") Then Exit Sub
                SaveLog(msg, False)
                msg.SetAttribute("saveddb", "1")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Entry point for saving a raw client message. It forwards the client and the message to
    ''' ThreadSaveLog, and any exception is logged and swallowed.
    ''' </summary>
    Public Shared Sub SaveLog(ByVal xClient As OM.Client.XMPPClient, ByVal msg As OM.Packet.protocol.client.Message)
        Try
            ThreadSaveLog(xClient, msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Queues SaveLogDetail on the .NET thread pool, so the insert runs later on a worker thread
    ''' and the caller never sees its result. SaveLogDetail catches its own exceptions; this Try
    ''' covers only the queueing.
    ''' </summary>
    Public Shared Sub ThreadSaveLog(ByVal logDetail As SaveLogDetail)
        Try
            ' Option Strict Off allows a Boolean-returning function to be bound to WaitCallback;
            ' its return value is discarded.
            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf SaveLogDetail), logDetail)
        Catch exception As Exception
            Func.LogData(exception)
        End Try
    End Sub
    ''' <summary>
    ''' Normalises a SaveLogDetail and inserts it as one UserLog row. It returns False only when
    ''' logging is disabled for a non-room message, or when a group message is already stored;
    ''' otherwise it returns True. The detail object is changed in place (Type, FileName, FileMode,
    ''' MsgFormat, Message, IsPeer, TableName), so callers that share it will see these changes.
    ''' </summary>
    Public Shared Function SaveLogDetail(ByVal logDetail As SaveLogDetail) As Boolean
        Try
            If Not CHATLOG_SAVE AndAlso Not logDetail.IsChatRoom Then Return False
            ' With logging off, chat room messages are still inserted, but with their text
            ' cleared.
            If Not CHATLOG_SAVE AndAlso logDetail.IsChatRoom Then logDetail.Message = String.Empty
            Dim tableName = logDetail.TableName
            ' The same table name is set on the detail by ParseLogToDTOLog, so the check below and
            ' the insert use the same table.
            If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(logDetail.CreatedTime)
            If logDetail.IsGroupChat Then
                ' In group chats, direction is worked out from the display name: "S" when the
                ' sender name equals the local display name, otherwise "R". Any Type the caller
                ' set is overwritten.
                If logDetail.FromName.Equals(ExClient.Client.Displayname) Then
                    logDetail.Type = "S"
                Else
                    logDetail.Type = "R"
                End If
                ' When a group message is already in the table and this is not an edit, no
                ' duplicate row is inserted. The existing row is updated through
                ' UpdateGroupFileLogMessage instead.
                If Not logDetail.IsEdit AndAlso OMLOGDB.CheckGroupChatMessageLogTable(tableName, logDetail.GroupChatKey, logDetail.messageId, logDetail.CreatedTime) Then
                    Call OMLOGDB.UpdateGroupFileLogMessage(tableName, logDetail.CreatedTime, logDetail.GroupChatKey, logDetail.MessageId, False)
                    Return False
                End If
            End If
            ' File rows get a default file name taken from the message text, and a default mode
            ' chosen by direction: "file received" for "R", and "file sent" for every other type.
            If logDetail.IsFile Then
                If String.IsNullOrEmpty(logDetail.FileName) Then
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
            ' Nothing, and this one exact format string, are both stored as an empty format, so
            ' the two share the same stored value.
            If logDetail.MsgFormat Is Nothing OrElse logDetail.MsgFormat.Equals("Segoe UI|10|#000000") Then
                logDetail.MsgFormat = String.Empty
            End If
            ' The peer flag always comes from the current client, whatever the caller set.
            logDetail.IsPeer = ExClient.Client().IsPeerClient
            OMLOGDB.InsertUserLogTable(tableName, ParseLogToDTOLog(logDetail))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Copies a SaveLogDetail into a UserLog field by field. The time is formatted with
    ''' ToStandardDateString. IsClientDelivered becomes IsDelivered, and AttachedFiles becomes
    ''' Files_Attached_Path.
    ''' </summary>
    Public Shared Function ParseLogToDTOLog(ByVal logDetail As SaveLogDetail) As UserLog
        ' This fills the detail's own TableName when it is empty, so the caller's object is also
        ' updated.
        If String.IsNullOrEmpty(logDetail.TableName) Then
            logDetail.TableName = OMLOGDB.CTableName(logDetail.CreatedTime)
        End If
        Return New UserLog() With {.CreatedTime = ToStandardDateString(logDetail.CreatedTime),
                           .UserID = logDetail.UserID,
                           .Type = logDetail.Type,
                           .FromName = logDetail.FromName,
                           .ToName = logDetail.ToName,
                           .MsgFormat = logDetail.MsgFormat,
                           .MessageID = logDetail.messageId,
                           .Message = logDetail.Message,
                           .IsUnread = logDetail.IsUnread,
                           .IsEdit = logDetail.IsEdit,
                           .IsAnnouncement = logDetail.IsAnnouncement,
                           .IsFile = logDetail.IsFile,
                           .IsVoiceCall = logDetail.IsVoiceCall,
                           .IsApiNotify = logDetail.IsApiNotify,
                           .ApiColor = logDetail.ApiColor,
                           .ApiTitle = logDetail.ApiTitle,
                           .FileName = logDetail.FileName,
                           .FileMode = logDetail.FileMode,
                           .IsServerDelivered = logDetail.IsServerDelivered,
                           .IsPluginFile = logDetail.IsPluginFile,
                           .ReplyMessageID = logDetail.ReplyMessageID,
                           .IsDelivered = logDetail.IsClientDelivered,
                           .Files_Attached_Path = logDetail.AttachedFiles,
                           .IsPeer = logDetail.IsPeer,
                           .IsAcknowledgement = logDetail.IsAcknowledgement,
                           .GroupChatKey = logDetail.GroupChatKey,
                           .IsGroupChat = logDetail.IsGroupChat,
                           .IsChatRoom = logDetail.IsChatRoom,
                           .IsGroupchatSubject = logDetail.IsGroupChatSubject,
                           .IsRightsideNotify = logDetail.IsRightSideNotify,
                           .FileDescription = logDetail.FileDescription,
                           .IsHtml = logDetail.IsHtml,
                           .RemoteServerID = logDetail.RemoteServerID,
                           .IsReactMessage = logDetail.IsReactMessage,
                           .TableName = logDetail.TableName,
                           .IsVoteMessage = logDetail.IsVoteMessage,
                           .OrderId = logDetail.OrderId}
    End Function

    ''' <summary>
    ''' Builds a UserLog for a file offered in a group chat through an IQ with an SI element. The
    ''' row is always received ("R"), not a chat room, and not peer. The group key is the sender's
    ''' bare address, and the sender name is its resource.
    ''' </summary>
    Public Shared Function ParseFileMessageIQ(ByVal iq As OM.Packet.protocol.client.IQ) As UserLog
        Try
            Dim dtoLog = New UserLog()
            dtoLog.Type = "R"
            dtoLog.CreatedTime = ToStandardDateString(Now)
            ' When the "dt" attribute is present, it is read as UTC and replaces the current-time
            ' default.
            If iq.HasAttribute("dt") Then dtoLog.CreatedTime = ToStandardDateString(StringHelper.UTCFormatDate(iq.GetAttribute("dt")).ToLocalTime())
            dtoLog.GroupChatKey = iq.From.Bare
            ' The "orghash" attribute takes priority over "hash". When neither is present,
            ' MessageID is left unset.
            If iq.HasAttribute("orghash") Then
                dtoLog.MessageID = iq.GetAttribute("orghash")
            ElseIf iq.HasAttribute("hash") Then
                dtoLog.MessageID = iq.GetAttribute("hash")
            End If
            dtoLog.FromName = iq.From.Resource

            ' The message text is the offered file's name. A missing SI element makes the access
            ' fail; that exception is logged and the function returns Nothing.
            Dim si As OM.Packet.protocol.advanced.SI = TryCast(iq.SelectSingleElement(GetType(SI)), SI)
            dtoLog.Message = si.File.Name
            dtoLog.IsGroupChat = True
            dtoLog.IsChatRoom = False
            dtoLog.IsFile = True
            dtoLog.IsPeer = False
            Return dtoLog
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Function


    ''' <summary>
    ''' Maps a stored offline message to a UserLog. The row is always written as sent ("S"), with
    ''' both delivery flags False. A chat room message uses ToName as its group key, and any other
    ''' message gets an empty key.
    ''' </summary>
    Public Shared Function ParseOfflineLogToDTOLog(ByVal logDetail As OfflineMessage) As UserLog
        Return New UserLog() With {.CreatedTime = ToStandardDateString(CToDateTime(logDetail.CreatedTime)),
                           .UserID = logDetail.UserID,
                           .Type = "S",
                           .FromName = logDetail.FromName,
                           .ToName = logDetail.ToName,
                           .MsgFormat = logDetail.Format,
                           .MessageID = logDetail.MessageID,
                           .Message = logDetail.Message,
                           .IsUnread = logDetail.IsUnread,
                           .IsEdit = logDetail.IsEdit,
                           .IsAnnouncement = logDetail.IsAnnouncement,
                           .IsFile = logDetail.IsFile,
                           .FileName = logDetail.FileName,
                           .FileMode = logDetail.FileMode,
                           .IsServerDelivered = False,
                           .ReplyMessageID = logDetail.ReplyMessageID,
                           .IsDelivered = False,
                           .Files_Attached_Path = logDetail.FilesAttached,
                           .IsPeer = ExClient.Client().IsPeerClient,
                           .IsAcknowledgement = logDetail.IsAcknowledgement,
                           .GroupChatKey = IIf(logDetail.IsChatRoom, logDetail.ToName, ""),
                           .IsChatRoom = logDetail.IsChatRoom,
                           .FileDescription = logDetail.FileDescription}
    End Function

    ''' <summary>
    ''' Packs the SaveLog arguments into a new SaveLogDetail. When no table name is given, it is
    ''' derived from createdTime. isThreadSave is not copied into the detail. On an exception the
    ''' function logs it and returns Nothing.
    ''' </summary>
    Public Shared Function GetLogDetail(ByVal createdTime As Date, ByVal userID As Long, ByVal type As String, ByVal toName As String,
                       ByVal fromName As String, ByVal messageId As String, ByVal message As String,
                       Optional ByVal isAnnouncement As Boolean = False, Optional ByVal isFile As Boolean = False,
                       Optional ByVal isUnread As Boolean = False, Optional ByVal isApiNotify As Boolean = False,
                       Optional ByVal apiColor As String = "", Optional ByVal apiTitle As String = "",
                       Optional ByVal fileName As String = "", Optional ByVal fileMode As String = "",
                       Optional ByVal isServerDelivered As Boolean = False, Optional ByVal isThreadSave As Boolean = True,
                       Optional ByVal isVoiceCall As Boolean = False, Optional ByVal isPluginFile As Boolean = False,
                       Optional ByVal msgFormat As String = "", Optional ByVal replyMessageID As String = "",
                       Optional ByVal isClientDelivered As Boolean = False, Optional ByVal attachedFiles As String = "",
                       Optional isAcknowledgement As Boolean = False, Optional ByVal isEdit As Boolean = False,
                       Optional groupChatKey As String = "", Optional isGroupChat As Boolean = False,
                       Optional isChatRoom As Boolean = False, Optional isGroupChatSubject As Boolean = False,
                       Optional isRightSideNotify As Boolean = False, Optional fileDescription As String = "",
                       Optional isHtml As Boolean = False, Optional remoteServerID As Long = 0,
                                  Optional isReactMessage As Boolean = False, Optional tableName As String = "",
                                  Optional isVoteMessage As Boolean = False) As SaveLogDetail
        Try
            If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(createdTime)
            Dim logDetail As New SaveLogDetail With {.CreatedTime = createdTime,
                              .UserID = userID,
                              .Type = type,
                              .ToName = toName,
                              .FromName = fromName,
                              .MsgFormat = msgFormat,
                              .messageId = messageId,
                              .Message = message,
                              .IsAnnouncement = isAnnouncement,
                              .IsFile = isFile,
                              .IsVoiceCall = isVoiceCall,
                              .IsUnread = isUnread,
                              .IsApiNotify = isApiNotify,
                              .ApiColor = apiColor,
                              .ApiTitle = apiTitle,
                              .FileName = fileName,
                              .FileMode = fileMode,
                              .IsServerDelivered = isServerDelivered,
                              .IsClientDelivered = isClientDelivered,
                              .IsPluginFile = isPluginFile,
                              .ReplyMessageID = replyMessageID,
                              .AttachedFiles = attachedFiles,
                              .IsAcknowledgement = isAcknowledgement,
                              .IsEdit = isEdit,
                              .GroupChatKey = groupChatKey,
                              .IsGroupChat = isGroupChat,
                              .IsChatRoom = isChatRoom,
                              .IsGroupChatSubject = isGroupChatSubject,
                              .IsRightSideNotify = isRightSideNotify,
                              .FileDescription = fileDescription,
                              .IsHtml = isHtml,
                              .RemoteServerID = remoteServerID,
                              .IsReactMessage = isReactMessage,
                              .TableName = tableName,
                              .IsVoteMessage = isVoteMessage}
            Return logDetail
        Catch exception As Exception
            Func.LogData(exception)
        End Try

    End Function

    ''' <summary>
    ''' Saves a one-to-one or general log entry. With CHATLOG_SAVE off it returns at once, including
    ''' for chat rooms. React, table name and vote are fixed to False, "" and False, so the table
    ''' always comes from createdTime.
    ''' </summary>
    Public Shared Sub SaveLog(ByVal createdTime As Date, ByVal userID As Long, ByVal type As String, ByVal toName As String,
                       ByVal fromName As String, ByVal messageId As String, ByVal message As String,
                       Optional ByVal isAnnouncement As Boolean = False, Optional ByVal isFile As Boolean = False,
                       Optional ByVal isunread As Boolean = False, Optional ByVal isApiNotify As Boolean = False,
                       Optional ByVal apiColor As String = "", Optional ByVal apiTitle As String = "",
                       Optional ByVal fileName As String = "", Optional ByVal fileMode As String = "",
                       Optional ByVal isServerDelivered As Boolean = False, Optional ByVal isThreadSave As Boolean = True,
                       Optional ByVal isVoiceCall As Boolean = False, Optional ByVal isPluginFile As Boolean = False,
                       Optional ByVal msgformat As String = "", Optional ByVal replyMessageID As String = "",
                       Optional ByVal isClientDelivered As Boolean = False, Optional ByVal attachedFiles As String = "",
                       Optional isAcknowledgement As Boolean = False, Optional ByVal isEdit As Boolean = False,
                       Optional groupChatKey As String = "", Optional isGroupChat As Boolean = False,
                       Optional isChatRoom As Boolean = False, Optional isGroupChatSubject As Boolean = False,
                       Optional isRightSideNotify As Boolean = False, Optional fileDescription As String = "",
                       Optional isHtmll As Boolean = False, Optional remoteServerID As Long = 0)
        Try
            If Not CHATLOG_SAVE Then Return
            Dim logDetail As SaveLogDetail = GetLogDetail(createdTime, userID, type, toName,
                                                          fromName, messageId, message,
                                                          isAnnouncement, isFile,
                                                          isunread, isApiNotify,
                                                          apiColor, apiTitle,
                                                          fileName, fileMode,
                                                          isServerDelivered, isThreadSave,
                                                          isVoiceCall, isPluginFile,
                                                          msgformat, replyMessageID,
                                                          isClientDelivered, attachedFiles,
                                                          isAcknowledgement, isEdit,
                                                          groupChatKey, isGroupChat,
                                                          isChatRoom, isGroupChatSubject,
                                                          isRightSideNotify, fileDescription,
                                                          isHtmll, remoteServerID,
                                                          False, "", False)
            ' isThreadSave chooses between a later thread-pool insert and an inline insert that
            ' finishes before this method returns.
            If isThreadSave Then
                ThreadSaveLog(logDetail)
            Else
                SaveLogDetail(logDetail)
            End If
        Catch exception As Exception
            Func.LogData(exception)
        End Try
    End Sub

    ''' <summary>
    ''' Saves a group chat or room message. IsGroupChat is always True, and Type and UserID are left
    ''' unset, so SaveLogDetail decides "S" or "R" from displayName. It returns False only when
    ''' logging is off; otherwise it returns True, even if the insert is skipped or fails later.
    ''' </summary>
    Public Shared Function SaveLog(createdTime As Date, displayName As String, gcKey As String,
                            message As String, messageid As String, isChatRoom As Boolean,
                            Optional ByVal msgformat As String = "",
                            Optional isFile As Boolean = False, Optional isApiNotify As Boolean = False,
                            Optional apiColor As String = "", Optional apiTitle As String = "",
                            Optional fileName As String = "", Optional fileMode As String = "",
                            Optional isGroupChatSubject As Boolean = False,
                            Optional isRightSideNotify As Boolean = False, Optional isThreadSave As Boolean = True,
                            Optional isVoiceCall As Boolean = False, Optional isPluginFile As Boolean = False,
                            Optional replyMessageID As String = "",
                            Optional ByVal isUnread As Boolean = False, Optional ByVal isServerDelivered As Boolean = False,
                            Optional ByVal isAcknowledgement As Boolean = False, Optional ByVal fileDescription As String = "") As Boolean
        Try
            If Not CHATLOG_SAVE Then Return False
            Dim logDetail As New SaveLogDetail() With {.CreatedTime = createdTime,
                              .FromName = displayName,
                              .IsGroupChat = True,
                              .GroupChatKey = gcKey,
                              .Message = message,
                              .messageId = messageid,
                              .MsgFormat = msgformat,
                              .IsChatRoom = isChatRoom,
                              .IsFile = isFile,
                              .IsApiNotify = isApiNotify,
                              .ApiColor = apiColor,
                              .ApiTitle = apiTitle,
                              .FileName = fileName,
                              .FileMode = fileMode,
                              .IsGroupChatSubject = isGroupChatSubject,
                              .IsRightSideNotify = isRightSideNotify,
                              .IsVoiceCall = isVoiceCall,
                              .IsPluginFile = isPluginFile,
                              .ReplyMessageID = replyMessageID,
                              .IsUnread = isUnread,
                              .IsServerDelivered = isServerDelivered,
                              .IsAcknowledgement = isAcknowledgement,
                              .FileDescription = fileDescription}
            ' When queued, the insert's own result, such as the duplicate check, never reaches
            ' this method's return value.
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
    ''' Updates a file row found by the table derived from createdTime, the message id and type.
    ''' userID is not used, and the trailing False is passed as is to UpdateFileLogMessage.
    ''' </summary>
    Public Shared Sub EditFileLog(ByVal createdTime As Date, ByVal userID As Long, ByVal type As String,
                                  ByVal messageId As String)
        Try
            Dim tableName As String = OMLOGDB.CTableName(createdTime)
            OMLOGDB.UpdateFileLogMessage(tableName, createdTime, messageId, type, False)
        Catch exception As Exception
            Func.LogData(exception)
        End Try
    End Sub
    ''' <summary>
    ''' Edits a one-to-one log row using the current time. When tableName is empty, the table
    ''' therefore comes from now and not from the message's own date.
    ''' </summary>
    Public Shared Sub EditLog(ByVal userID As Long, ByVal messageId As String, ByVal message As String,
                              Optional ByVal isUnread As Boolean = False, Optional ByVal isDelivered As Boolean = False, Optional ByVal isServerDelivered As Boolean = False,
                              Optional ByVal isAcknowledgement As Boolean = False, Optional ByVal isFile As Boolean = False, Optional ByVal tableName As String = "")
        Try
            EditLog(userID, messageId, message, Now, isUnread, isDelivered, isServerDelivered, isAcknowledgement, isFile, tableName)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites a row's text and status flags in the table for messageDate, unless a table name is
    ''' given. messageDate is also passed to the update itself.
    ''' </summary>
    Public Shared Sub EditLog(ByVal userID As Long, ByVal messageId As String, ByVal message As String, ByVal messageDate As Date,
                              Optional ByVal isUnread As Boolean = False, Optional ByVal isDelivered As Boolean = False, Optional ByVal isServerDelivered As Boolean = False,
                              Optional ByVal isAcknowledgement As Boolean = False, Optional ByVal isFile As Boolean = False, Optional ByVal tableName As String = "")
        Try
            If String.IsNullOrEmpty(tableName) Then
                tableName = OMLOGDB.CTableName(messageDate)
            End If
            OMLOGDB.UpdateLogMessage(tableName, userID, messageId, message, isUnread, isDelivered, isServerDelivered, messageDate, isAcknowledgement, isFile)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Its first parameter is passed on as the group chat key. The edit uses the current time, with
    ''' unread and acknowledgement False and an empty table name, so the table comes from now.
    ''' </summary>
    Public Shared Sub EditGroupChatLog(ByVal userID As String, ByVal messageId As String, ByVal message As String, Optional ByVal isFile As Boolean = False)
        Try
            EditGroupChatLog(userID, messageId, message, Now, False, False, isFile, "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Group version of EditLog. It rewrites the text and flags of the row found by group key and
    ''' message id, in the table for messageDate when none is given.
    ''' </summary>
    Public Shared Sub EditGroupChatLog(ByVal groupChatKey As String, ByVal messageId As String, ByVal message As String,
                                       ByVal messageDate As Date, Optional ByVal isUnread As Boolean = False,
                                       Optional ByVal isAcknowledgement As Boolean = False, Optional ByVal isFile As Boolean = False,
                                       Optional ByVal tableName As String = "")
        Try
            If String.IsNullOrEmpty(tableName) Then
                tableName = OMLOGDB.CTableName(messageDate)
            End If
            OMLOGDB.UpdateGroupchatMessage(tableName, groupChatKey, messageId, message, isUnread, messageDate, isAcknowledgement, isFile)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Looks for an existing one-to-one row with this id and text in the table for messageDate.
    ''' </summary>
    Private Shared Function CheckChatMessageAlreadyExists(ByVal messageID As String, ByVal msg As String, ByVal messageDate As Date) As Boolean
        Dim tableName As String = OMLOGDB.CTableName(messageDate)
        Return OMLOGDB.CheckChatMessageAlreadyExists(tableName, messageID, msg)
    End Function


    ''' <summary>
    ''' Builds the lookup key for a group message from its packet before searching the table for its
    ''' date.
    ''' </summary>
    Private Shared Function CheckGroupchatMessageAlreadyExists(ByVal msg As OM.Packet.protocol.client.Message) As Boolean
        Dim gKey As String = msg.From.Bare
        Dim messageID As String
        ' For a correction packet, the id in the replace element (the message being corrected) is
        ' looked up instead of the packet's own id.
        If msg.SelectSingleElement("replace") IsNot Nothing Then
            messageID = msg.SelectSingleElement("replace").GetAttribute("id")
        Else
            messageID = msg.Id
        End If

        ' The date comes from the "dt" attribute as UTC converted to local time; it picks the
        ' table and is also passed to the search.
        Dim messageDate As Date = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime()
        Dim bodyMsg As String = msg.Body
        ' File messages ("fi" attribute) are compared by the file name taken from the body, not by
        ' the full body.
        If msg.HasAttribute("fi") Then bodyMsg = RegexHelper.FileName(bodyMsg)
        Return CheckGroupchatMessageAlreadyExists(gKey, messageID, bodyMsg, messageDate)
    End Function

    ''' <summary>
    ''' Runs the group duplicate check in the table derived from messageDate.
    ''' </summary>
    Private Shared Function CheckGroupchatMessageAlreadyExists(ByVal gKey As String, ByVal messageID As String, ByVal msg As String, ByVal messageDate As Date) As Boolean
        Dim tableName As String = OMLOGDB.CTableName(messageDate)
        Return OMLOGDB.CheckGroupchatMessageAlreadyExists(tableName, gKey, messageID, msg, messageDate)
    End Function

    ''' <summary>
    ''' Delete a Log
    ''' </summary>
    Public Shared Sub DeleteLog(ByVal userID As Long, ByVal messageId As String,
                                Optional ByVal isUnread As Boolean = False, Optional ByVal tableName As String = "",
                                Optional ByVal saveToDb As Boolean = True)
        ' Deleting a row keeps it but clears its text through EditLog. In that overload, an empty
        ' tableName means the table for the current time.
        Try
            If saveToDb Then
                EditLog(userID, messageId, "", isUnread, False, False, False, False, tableName)
            Else
                ' With saveToDb False, the text is kept, and the only change is an unread update
                ' when isUnread is True.
                If isUnread Then UpdateUnreadMessage(userID, messageId, tableName, isUnread)
            End If
            ' Both paths then remove the local copy of a received file and any starred entry for
            ' this message id.
            DeleteFileOfMessage(userID, "", messageId)
            OMLOGDB.DeleteStarredMessage(messageId)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Finds the row in the table for the current time, by user id for one-to-one or by group key
    ''' for groups. Only received files ("R") with a stored path have their local file deleted, so
    ''' files this user sent are left on disk.
    ''' </summary>
    Private Shared Sub DeleteFileOfMessage(ByVal userID As Long, ByVal groupChatKey As String, ByVal messageId As String)
        Try
            ' This lookup uses only the table for now, so a row stored in a table for another date
            ' is not found here, and its file stays.
            Dim logDeatil As UserLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(Now),
                                                             userID, messageId, groupChatKey, False, False, False, ExClient.Client.UserId)
            If logDeatil?.IsFile AndAlso logDeatil.Type = "R" AndAlso Not String.IsNullOrEmpty(logDeatil.FilePath) Then
                Func.DeleteFile(logDeatil.FilePath)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Delete a Group chat Log
    ''' </summary>
    Public Shared Sub DeleteGroupChatLog(ByVal groupChatKey As String, ByVal messageId As String, Optional ByVal isUnread As Boolean = False,
                                         Optional ByVal tableName As String = "", Optional ByVal saveToDb As Boolean = True)
        ' Group version of DeleteLog. It clears the text with the current time as the date, or
        ' only updates unread when saveToDb is False; then it deletes the received file and the
        ' starred entry.
        Try
            If saveToDb Then
                EditGroupChatLog(groupChatKey, messageId, "", Now, isUnread, False, False, tableName)
            Else
                If isUnread Then UpdateGroupUnreadMessage(groupChatKey, New String() {messageId}, tableName, isUnread)
            End If
            ' A user id of 0 with a group key makes the lookup match the group row instead of a
            ' one-to-one row.
            DeleteFileOfMessage(0, groupChatKey, messageId)
            OMLOGDB.DeleteStarredMessage(messageId)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the rows for the given ids with the two acknowledgement flags, using the table for
    ''' the current time when none is given. The fourth argument to UpdateUnreadMessages is always
    ''' False here.
    ''' </summary>
    Public Shared Sub UpdateUnreadMessage(ByVal toUserID As Long, ByVal messageIDs As String(),
                                          Optional ByVal tableName As String = "",
                                          Optional ByVal isAcknowledgement As Boolean = False,
                                          Optional ByVal isAcknowledged As Boolean = False)
        Try
            If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Now)
            OMLOGDB.UpdateUnreadMessages(tableName, toUserID, messageIDs, False, isAcknowledgement, isAcknowledged)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


#End Region

End Class
