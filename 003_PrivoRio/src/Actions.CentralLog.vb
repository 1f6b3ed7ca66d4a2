Imports System.DirectoryServices
Imports System.Threading
Imports OM.Client
Imports OM.Common
Imports OM.Packet
Imports OM.OMDB
Imports OM.OMDB.DTO

Partial Friend NotInheritable Class Actions

    ''' <summary>
    ''' The body holds comma-separated records, each split on "|": field 0 is the message ID, field
    ''' 1 the read date, field 2 the reader's user ID, and an optional field 4 a table name. For
    ''' example "m1|&lt;date&gt;|42" gives an entry for user 42 with that user's name and an empty
    ''' table name. A record with fewer than three fields throws when it is indexed, so the outer
    ''' handler logs it and nothing from the batch is stored.
    ''' </summary>
    Public Shared Sub ProcessAcknowledgementMessage(m As protocol.client.Message)
        Try
            Dim aUnreadMsgs As List(Of LastSingleChatAckLog) = New List(Of LastSingleChatAckLog)
            Dim displayname, sUnreadLog As String
            Dim LUser As LUser
            Dim userID As Long
            Dim sTableName As String
            For Each sUnreadLog In m.Body.Split(","c)
                If Not String.IsNullOrEmpty(sUnreadLog) Then
                    Dim arrData As String() = sUnreadLog.Split("|"c)
                    displayname = String.Empty
                    userID = 0
                    sTableName = String.Empty
                    If Not String.IsNullOrEmpty(arrData(2)) Then
                        ' If parsing fails, userID stays 0 and the display name stays empty. CInt
                        ' narrows the Long, so an ID beyond Integer range throws and ends the
                        ' whole batch.
                        Long.TryParse(arrData(2), userID)
                        LUser = UserCollection.GetUser(CInt(userID))
                        If LUser IsNot Nothing Then
                            displayname = LUser.Name
                        End If
                    End If
                    If arrData.Length > 4 Then
                        ' The table name is only set when at least five fields are present, and it
                        ' is passed through ReadReplaceData first. Records without it keep an
                        ' empty table name.
                        sTableName = DownloadLogsHelper.ReadReplaceData(arrData(4))
                    End If
                    aUnreadMsgs.Add(New LastSingleChatAckLog With {.MessageID = arrData(0), .ReadDate = arrData(1).ToDateTime, .DisplayName = displayname, .UserID = userID, .TableName = sTableName})
                End If
            Next
            If aUnreadMsgs.Count > 0 Then
                ' Entries are sorted by message ID and then by read date, so the database update
                ' receives each message's reads together and in time order.
                aUnreadMsgs = aUnreadMsgs.OrderBy(Function(ackLog) ackLog.MessageID).ThenBy(Function(ackLog) ackLog.ReadDate).ToList
                OMLOGDB.UpdateSingleChatAcknowledgedUsers(aUnreadMsgs)
                AckActions.LoadAcknowledgementMessages()
            End If

            ' The recent-tab refresh is scheduled even when the body held no usable records.
            ToDoIntervalTask.Add("RECENTTAB", AddressOf Actions.LoadRecentTab, 5)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reports are dispatched in a fixed order: a "chatroom" attribute goes to ChatRoom, then
    ''' rmtype "GA" goes to group chat. Only the rest are handled here as single chat, where rmtype
    ''' is "S" (the default when empty), "R" for read, or "A" for acknowledgement.
    ''' </summary>
    Private Shared Sub UpdateReadMessages(ByVal m As protocol.client.Message)
        Try
            If m.HasAttribute("chatroom") Then
                ChatRoom.UpdateReadMessages(m)
                Return
            End If
            Dim smatchUnread As String = m.GetAttribute("rmtype")
            If smatchUnread = "GA" Then
                ChatRoom.UpdateGroupChatReadMessages(m)
                Return
            End If
            ' The shared list is created on first use so the Add and ToArray calls below never see
            ' Nothing.
            If UNREAD_MESSAGE_IDS Is Nothing Then
                UNREAD_MESSAGE_IDS = New List(Of String)
            End If
            Dim matchUnread As Boolean = False
            If m.HasAttribute("matched") AndAlso m.GetAttribute("matched") = "1" Then
                matchUnread = True
            End If
            ' The body is processed only when matched="1" and it is not empty. Otherwise only the
            ' "R" window step and the saved date below run.
            If matchUnread AndAlso Not String.IsNullOrEmpty(m.Body) Then
                If String.IsNullOrEmpty(smatchUnread) Then
                    smatchUnread = "S"
                End If
                Dim logDetails As String() = m.Body.Split(","c)
                Dim unreadLog As List(Of String) = logDetails.ToList
                Dim bReadMsg As Boolean = (smatchUnread = "R")
                ' Acknowledgements go to their own handler before any IDs are collected. That
                ' return also skips SaveMessageUpdatedDate.
                If smatchUnread = "A" Then
                    UpdateAcknowledgementMessages(m)
                    Return
                End If
                For Each log As String In logDetails
                    If Not String.IsNullOrEmpty(log.Trim) Then
                        Dim parts As String() = log.Split(New [Char]() {"|"c})
                        ' For read reports, a record whose ID is already in
                        ' AckUnreadMessageCollection is dropped from the database update and its
                        ' ID is not collected. Every other non-blank record adds its ID to
                        ' UNREAD_MESSAGE_IDS. Remove takes out the first record string equal to
                        ' log.
                        If bReadMsg AndAlso AckUnreadMessageCollection.CheckMessageExists(parts(0)) Then
                            unreadLog.Remove(log)
                        Else
                            UNREAD_MESSAGE_IDS.Add(parts(0))
                        End If
                    End If
                Next
                ' Open chat tabs are refreshed only for "S" reports, and only when at least one
                ' chat form exists.
                If smatchUnread = "S" AndAlso OM.File.Util.ChatForms.Count > 0 Then
                    ICHAT_TABS.UpdateUnreadMessageToAllChats(UNREAD_MESSAGE_IDS)
                End If
                ' For example, with body "a|x,b|y" where "a" is already known, unreadLog holds one
                ' record against two, so only "b|y" reaches the database.
                If bReadMsg AndAlso unreadLog.Count <> logDetails.Count Then
                    logDetails = unreadLog.ToArray
                End If
                OMLOGDB.UpdateUnreadMessages(logDetails, smatchUnread)
                ToDoIntervalTask.Add("RECENTTAB", AddressOf Actions.LoadRecentTab, 5)
            End If
            ' This uses everything UNREAD_MESSAGE_IDS holds, including IDs added by earlier calls,
            ' until ClearUnreadMessageIDs empties it.
            If smatchUnread = "R" Then
                ChatLogHelper.OpenChatWindows(UNREAD_MESSAGE_IDS.ToArray, Nothing)
            End If
            ' This is reached on every path except the early returns for chatroom, "GA" and "A"
            ' reports.
            SaveMessageUpdatedDate()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When the recent tab is selected the list is rebuilt with an empty filter; otherwise only its
    ''' count is updated. Errors here are swallowed without being logged.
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
    ''' It has no declared return type, so it returns Object. It gives True when the stored
    ''' UpdateClient flag is "1", and it clears and saves the flag before requesting the latest
    ''' version, so the flag is used once. Otherwise it runs the pending "AUTOUPDATE" task and gives
    ''' False. After an exception it returns Nothing.
    ''' </summary>
    Private Shared Function CheckAutoUpdateExists()
        Try
            Dim oUpdateClientOptions As UpdateClientOptions = UserSettings.GetUpdateClientOptions()
            If oUpdateClientOptions.UpdateClient.Equals("1") Then
                oUpdateClientOptions.UpdateClient = String.Empty
                UserSettings.SetUpdateClientOptions(oUpdateClientOptions)
                AutoUpdateClient.RequestLatestVersion()
                Return True
            Else
                ToDoTask.DoTask("AUTOUPDATE")
                Return False
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Unread IDs from earlier reports are cleared first, so the IDs the next read report collects
    ''' start from an empty list.
    ''' </summary>
    Public Shared Sub RequestCentralLog(ByVal xClient As XMPPClient)
        Try
            ClearUnreadMessageIDs()
            RequestCentralLogOnly()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The request is an offline_message carrying mt=get_cetnralmessage. msgCountOnly adds mcnt=1.
    ''' isSyncLog resets END_CHAT_LOG and adds synclog=1.
    ''' </summary>
    Public Shared Sub RequestCentralLogOnly(Optional ByVal msgCountOnly As Boolean = False, Optional ByVal isSyncLog As Boolean = False)
        Try
            ' The ChatLogHelper queue is initialised before the last message IDs are read and
            ' before the request is sent.
            ChatLogHelper.InitQueue()
            Dim message As New protocol.client.Message
            Dim requestLogs As RequestLogDetails()
            Dim syncMessage As String = String.Empty
            syncMessage = OMDB.GetSettingsValue("LastSyncMessageID ", "", True)
            requestLogs = ChatLogHelper.GetLastMessageID()
            message.Type = protocol.client.MessageType.offline_message
            message.From = ExClient.Client.MyJid
            message.SetAttribute("mt", CInt(protocol.client.MessageType.get_cetnralmessage))
            If msgCountOnly Then
                message.SetAttribute("mcnt", 1)
            End If
            If isSyncLog Then
                END_CHAT_LOG = False
                message.SetAttribute("synclog", 1)
            End If
            ' With local saving on, the stored sync ID is used as "mid" only when ChatLogHelper
            ' returned last message IDs. With none, the sync ID is cleared and "mday"=1 is sent.
            ' Without a sync ID, the first entry gives "mid" and "tdt", and all entries are joined
            ' into "amid". For example, entries x and y give mid=x and amid="x,y". With saving
            ' off, only "offline"=1 is added.
            If CHATLOG_SAVE Then
                If requestLogs Is Nothing OrElse requestLogs.Count = 0 Then
                    syncMessage = String.Empty
                    ClearLastSyncMessageID()
                End If
                If Not String.IsNullOrEmpty(syncMessage) Then
                    message.SetAttribute("mid", syncMessage)
                Else
                    If requestLogs IsNot Nothing AndAlso requestLogs.Count > 0 Then
                        message.SetAttribute("mid", requestLogs(0).MessageID)
                        message.SetAttribute("amid", String.Join(",", requestLogs.Select(Function(log) log.MessageID).ToArray))
                        message.SetAttribute("tdt", StringHelper.UTCFormatDate(requestLogs(0).CreatedDate))
                    Else
                        message.SetAttribute("mday", 1)
                    End If
                End If
                message.SetAttribute("os", "win")
            Else
                message.SetAttribute("offline", 1)
            End If
            ' After sending, the pending "Message2" task runs and ChatLogHelper's last message ID
            ' is cleared, so the next request reads fresh IDs.
            ExClient.Client.Send(message)
            ToDoTask.DoTask("Message2")
            ChatLogHelper.ClearLastMessageID()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Empties the shared offline file list if it exists; a missing list is left as Nothing.
    ''' </summary>
    Public Shared Sub ClearOfflineMessageID()
        Try
            If OFFLINE_FILE_LIST IsNot Nothing Then
                OFFLINE_FILE_LIST.Clear()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' SaveLog runs later on a thread-pool thread with msg as its state, so it uses its default of
    ''' checking edits against the database. The xClient argument is not passed on.
    ''' </summary>
    Private Shared Sub ThreadSaveLog(ByVal xClient As XMPPClient, ByVal msg As protocol.client.Message)
        Try
            ThreadPool.QueueUserWorkItem(AddressOf SaveLog, msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds a protocol message from a stored log. Type "S" means the local user sent it, so the
    ''' addresses are swapped compared with a received log. A user not found in UserCollection makes
    ''' u.JKey throw, and the method then returns Nothing, as it does for a Nothing log.
    ''' </summary>
    Public Shared Function ParseLogToMessage(uLog As UserLog) As protocol.client.Message
        Try
            If uLog Is Nothing Then
                Return Nothing
            End If
            Dim msg As New protocol.client.Message
            Dim u As LUser = UserCollection.GetUser(CInt(uLog.UserID))
            msg.Id = uLog.MessageID
            If uLog.Type = "S" Then
                msg.From = ExClient.Client.MyJid
                msg.To = u.JKey
            Else
                msg.From = u.JKey
                msg.To = ExClient.Client.MyJid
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
    ''' Returns Nothing when From is missing, for a Displayed event, for message types other than
    ''' chat, offline, normal and groupchat, and after any exception. Otherwise it returns a
    ''' SaveLogDetail with its type, names, unread state and table name settled.
    ''' </summary>
    Public Shared Function ParseMessageLog(msg As protocol.client.Message) As SaveLogDetail
        Try
            If msg.From Is Nothing Then
                Return Nothing
            End If
            Dim userID As Integer
            Dim sType, fromname, tousername, messageID, imstatus As String
            Dim replyMessageID As String = String.Empty
            Dim unreadStatus As Boolean = False
            Dim isImportant As Boolean = True
            Dim isUserOnline As Boolean = False
            Dim isAcknowledgement As Boolean = False
            Dim isReplaceMessageID As Boolean = False
            Dim isHtml As Boolean = False
            Dim fileDescription As String = String.Empty
            ' isImportant already starts as True, so "sunread" only changes the unread state here.
            ' A received direct-chat message resets that state from "unread" further down.
            If msg.HasAttribute("sunread") Then
                unreadStatus = True
                isImportant = True
            End If
            If msg.HasAttribute("ack") Then
                isAcknowledgement = True
            End If
            If msg.HasAttribute("ishtml") Then
                isHtml = msg.GetAttribute("ishtml").Equals("1")
            End If
            If msg.HasAttribute("rid") Then
                replyMessageID = msg.GetAttribute("rid")
            End If
            If msg.HasAttribute("fdescription") Then
                fileDescription = msg.GetAttribute("fdescription")
            End If
            Dim sCreatedTime As Date
            ' "dt" is read as UTC and converted to local time. A time later than now is clamped to
            ' now, so a timestamp ahead of the local clock is never stored in the future.
            If msg.HasAttribute("dt") Then
                sCreatedTime = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime
                If sCreatedTime > Now Then
                    sCreatedTime = Now
                End If
            Else
                sCreatedTime = Now
            End If
            messageID = msg.Id
            Dim sMessage As String = msg.Body
            Dim hasFileInfo As Boolean = False
            Dim sFileName As String
            ' A file name is taken from the body only when fi="1" and the body is not empty. A
            ' replace element with file="1" marks a file without a name, and the name is filled in
            ' from the message after GetLogDetail.
            If msg.HasAttribute("fi") Then
                hasFileInfo = msg.GetAttribute("fi").Equals("1")
                If hasFileInfo Then
                    If Not String.IsNullOrEmpty(sMessage) Then
                        sFileName = RegexHelper.FileName(sMessage)
                    End If
                End If
            End If
            If msg.SelectSingleElement("replace") IsNot Nothing AndAlso msg.HasAttribute("file") AndAlso msg.GetAttribute("file").Equals("1") Then
                hasFileInfo = True
            End If
            Dim hasCallInfo As Boolean = msg.HasAttribute("call")
            Dim hasPeerFileInfo As Boolean = msg.HasAttribute("pfi")
            Dim remoteServerID As Long = 0
            Dim tableName As String = String.Empty
            Dim swithchTo As Boolean
            Dim swithchTable As Boolean
            Dim logDetail As SaveLogDetail
            If msg.HasAttribute("rsid") Then
                Long.TryParse(msg.GetAttribute("rsid"), remoteServerID)
            End If
            ' A Reacted event takes its text from "rm" and sets swithchTo. A Voted event takes
            ' "vm" and sets swithchTable, and both take "mtable" as the table when it is present.
            ' Any event that is not Displayed replaces messageID with the event's Id.
            If msg.SelectSingleElement(GetType(protocol.x.Event)) IsNot Nothing Then
                Dim userEvent As protocol.x.Event = DirectCast(msg.SelectSingleElement(GetType(protocol.x.Event)), protocol.x.Event)
                If userEvent.Reacted Then
                    sMessage = msg.GetAttribute("rm")
                    swithchTo = True
                    If msg.HasAttribute("mtable") Then
                        tableName = msg.GetAttribute("mtable")
                    End If
                ElseIf userEvent.Voted Then
                    sMessage = msg.GetAttribute("vm")
                    swithchTable = True
                    If msg.HasAttribute("mtable") Then
                        tableName = msg.GetAttribute("mtable")
                    End If
                ElseIf userEvent.Displayed Then
                    Return Nothing
                End If
                messageID = userEvent.Id
            End If
            Select Case msg.Type
                ' Direction comes from comparing the sender's user ID with the client's own ID.
                ' The "messageid" attribute and then a replace element's id each override the
                ' message ID in that order.
                Case protocol.client.MessageType.chat, protocol.client.MessageType.offline_message, protocol.client.MessageType.normal
                    Dim fromID As Integer = Modcommon.UserID(msg.From.ToString)
                    Dim toID As Integer = Modcommon.UserID(msg.To.ToString)
                    If msg.HasAttribute("messageid") Then
                        messageID = msg.GetAttribute("messageid")
                    End If
                    If fromID = ExClient.Client.UserId Then
                        sType = "S"
                        userID = toID
                        fromname = ExClient.Client.Displayname
                        Dim user As LUser = UserCollection.GetUser(toID)
                        If user IsNot Nothing Then
                            ' The recipient counts as online for any status other than Offline or
                            ' Invisible. An unknown user leaves it offline.
                            Select Case user.UserStatus
                                Case OM.User.UserStatus.Offline, OM.User.UserStatus.Invisible
                                Case Else
                                    isUserOnline = True
                            End Select
                        End If
                    Else
                        sType = "R"
                        userID = fromID
                        tousername = ExClient.Client.Displayname
                        unreadStatus = msg.HasAttribute("unread")
                    End If
                    If msg.SelectSingleElement("replace") IsNot Nothing Then
                        messageID = msg.SelectSingleElement("replace").GetAttribute("id")
                        isReplaceMessageID = True
                    End If
                    If userID > 0 Then
                        Dim udetail As LUser = UserCollection.GetUser(userID)
                        If udetail IsNot Nothing Then
                            If fromID = ExClient.Client.UserId Then
                                tousername = udetail.Name
                            Else
                                fromname = udetail.Name
                            End If
                        End If
                    ElseIf (sType.Equals("S") AndAlso msg.HasAttribute("dest")) Then
                        Dim destSplit() As String = msg.GetAttribute("dest").Split(";"c)
                        Dim destValue As New System.Text.StringBuilder
                        For Each dest As String In destSplit
                            Dim m As LUser = UserCollection.GetUser(CType(dest, Integer))
                            If m IsNot Nothing Then
                                destValue.AppendFormat("{0};", m.Name)
                            End If
                        Next
                        If destValue.Length > 0 Then
                            destValue.Remove(destValue.Length - 1, 1)
                        End If
                        tousername = destValue.ToString
                    End If
                    Dim isNotify As Boolean = msg.HasAttribute("notify")
                    Dim notifyColor As String = String.Empty
                    Dim notifyText As String
                    If (isNotify) Then
                        notifyColor = msg.GetAttribute("color")
                        notifyText = msg.GetAttribute(ApiConstants.APITITLE)
                    End If
                    ' Arguments are positional: the offline flag is true only for offline_message,
                    ' and the group-chat, chat-room, subject and right-notify flags are false for
                    ' direct chat.
                    logDetail = GetLogDetail(sCreatedTime, userID, sType, tousername, fromname, messageID, sMessage, msg.Type.Equals(protocol.client.MessageType.offline_message), hasFileInfo, unreadStatus, isNotify, notifyColor, notifyText,
                                            sFileName, "", isImportant, False, hasCallInfo, hasPeerFileInfo, imstatus, replyMessageID, isUserOnline, "", isAcknowledgement, isReplaceMessageID, "", False, False, False, False, "", isHtml, 0, swithchTo, tableName, swithchTable)
                Case protocol.client.MessageType.groupchat
                    ' In a chat room the sender's name is the From resource and no user ID is set.
                    Dim gkey As String = msg.From.Bare
                    Dim havechatroom As Boolean = msg.HasAttribute("chatroom")
                    If havechatroom Then
                        gkey = msg.From.Bare
                        fromname = msg.From.Resource
                    Else
                        ' A From with no numeric user id (the room itself) gives the key, its
                        ' resource being the sender's display name. Otherwise the key comes from
                        ' "gckey" when present, or the resource itself is read as the user ID.
                        If msg.From IsNot Nothing AndAlso msg.From.Resource IsNot Nothing AndAlso Not IsNumeric(Modcommon.UserID(msg.From)) Then
                            gkey = msg.From.Bare
                            fromname = msg.From.Resource
                        ElseIf msg.HasAttribute("gckey") Then
                            gkey = msg.GetAttribute("gckey")
                            userID = Modcommon.UserID(msg.From)
                        Else
                            ' A numeric resource is read as the sender's user ID. A resource that
                            ' CInt cannot convert throws and ends the parse.
                            userID = CInt(msg.From.Resource)
                        End If
                        If userID > 0 Then
                            If userID.Equals(ExClient.Client.UserId) Then
                                fromname = ExClient.Client.Displayname
                            Else
                                Dim user As LUser = UserCollection.GetUser(userID)
                                If user IsNot Nothing Then
                                    fromname = user.Name
                                End If
                            End If
                        End If
                    End If
                    ' For group chats, the ID of an edited message comes from GetMessageID rather
                    ' than from the replace element directly.
                    If msg.SelectSingleElement("replace") IsNot Nothing Then
                        messageID = GetMessageID(msg)
                        isReplaceMessageID = True
                    End If
                    Dim notify As Boolean = msg.HasAttribute("notify")
                    Dim notifyColor As String = String.Empty
                    ' "rightnotify" turns off the normal notify flag, and both are passed on.
                    Dim rightNotify As Boolean = msg.HasAttribute("rightnotify")
                    If rightNotify Then
                        notify = False
                    End If
                    unreadStatus = msg.HasAttribute("unread")
                    Dim IsSubject As Boolean = False
                    ' A subject message stores the subject as its text, and a "pluginid" attribute
                    ' becomes the file name "<pluginid>.png".
                    If msg.Subject IsNot Nothing Then
                        IsSubject = True
                        sMessage = msg.Subject
                        Dim subjectPlugin As String = msg.GetAttribute("pluginid")
                        If Not String.IsNullOrEmpty(subjectPlugin) Then
                            sFileName = String.Format("{0}.png", subjectPlugin)
                        End If
                    End If
                    Dim notifyText As String
                    If (notify) Then
                        notifyColor = msg.GetAttribute("color")
                        notifyText = msg.GetAttribute(ApiConstants.APITITLE)
                    End If
                    ' The group key, chat-room flag, subject flag and right-notify flag are passed
                    ' here. The type stays unset until it is decided from the sender's name below.
                    logDetail = GetLogDetail(sCreatedTime, userID, sType, String.Empty, fromname, messageID, sMessage, False, hasFileInfo, False, notify, notifyColor, notifyText, sFileName, "", isImportant, False, hasCallInfo, hasPeerFileInfo, imstatus, replyMessageID, False, "", isAcknowledgement, isReplaceMessageID, gkey, True, havechatroom, IsSubject, rightNotify, "", isHtml, 0, swithchTo, tableName, swithchTable)
                    '################ for unread message show in new chatmessage window ########################################################
                    UnreadMessageCollection.Add(gkey, messageID, StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime, False)
                ' Exit Function here returns Nothing, so SaveLog stores nothing for other message
                ' types.
                Case Else
                    Exit Function
            End Select
            ' An "order_id" that does not parse leaves OrderId at 0, as TryParse writes 0 on
            ' failure.
            If logDetail IsNot Nothing AndAlso msg.HasAttribute("order_id") Then
                Integer.TryParse(msg.GetAttribute("order_id"), logDetail.OrderId)
            End If
            ' Group direction is decided by comparing the sender's name with the client's display
            ' name. A missing name counts as received. Unread starts true only while the client is
            ' not authenticated, and a received message with "unread" is unread in any case.
            If logDetail.IsGroupChat Then
                logDetail.IsUnread = Not ExClient.Client.Authenticated
                If logDetail.FromName Is Nothing Then logDetail.FromName = String.Empty
                If logDetail.FromName.Equals(ExClient.Client.Displayname) Then
                    logDetail.Type = "S"
                Else
                    logDetail.Type = "R"
                    If msg.HasAttribute("unread") Then
                        logDetail.IsUnread = True
                    End If
                End If
            End If
            ' Files missing a name get one from the message text, and a missing FileMode is set
            ' from the direction.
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
                If Not String.IsNullOrEmpty(fileDescription) Then
                    logDetail.FileDescription = fileDescription
                End If
            End If
            ' The format "Segoe UI|10|#000000" is stored as empty, the same as a missing format.
            If logDetail.MsgFormat Is Nothing OrElse logDetail.MsgFormat.Equals("Segoe UI|10|#000000") Then
                logDetail.MsgFormat = String.Empty
            End If
            logDetail.IsPeer = False
            If msg.HasAttribute("peer") Then logDetail.IsPeer = True
            If remoteServerID > 0 Then logDetail.RemoteServerID = remoteServerID
            ' Reactions and votes can bring their own table via "mtable". Every other log gets the
            ' table that OMLOGDB derives from its created time.
            If String.IsNullOrEmpty(logDetail.TableName) Then
                logDetail.TableName = OMLOGDB.CTableName(logDetail.CreatedTime)
            End If
            Return logDetail
        Catch ex As Exception
            ' Errors are logged under the tag "SaveLog2".
            Func.LogData("SaveLog2", ex)
        End Try
    End Function

    ''' <summary>
    ''' Nothing is stored when chat-log saving is off. Group messages outside chat rooms record
    ''' their sender as a group user before any edit handling. Edits are applied in place and
    ''' return; an edit with an empty body deletes the log. Only non-edits reach SaveLogDetail.
    ''' </summary>
    Public Shared Sub SaveLog(ByVal msg As protocol.client.Message, Optional ByVal chkEditMessageInDb As Boolean = True)
        Try
            If Not CHATLOG_SAVE Then
                Return
            End If
            Dim logDetail As SaveLogDetail = ParseMessageLog(msg)
            If logDetail Is Nothing Then Return
            If Not logDetail.IsGroupChat Then
                If logDetail.IsEdit Then
                    Dim tName As String = logDetail.TableName
                    If chkEditMessageInDb AndAlso Not OMLOGDB.CheckLogExists(tName, CInt(logDetail.UserID), logDetail.messageId, logDetail.CreatedTime) AndAlso Not msg.HasAttribute("todotask") Then
                        ToDoTask.Add(ExClient.Client, "EDITEDMESSAGE", msg)
                        ToDoIntervalTask.Add("EDITEDMESSAGE", AddressOf ReSaveEditLog, 3)
                    Else
                        If String.IsNullOrEmpty(msg.Body) Then
                            DeleteLog(logDetail.UserID, logDetail.messageId, logDetail.IsUnread, "", True)
                        Else
                            EditLog(logDetail.UserID, logDetail.messageId, logDetail.Message, logDetail.CreatedTime,
                                       logDetail.IsUnread, logDetail.IsClientDelivered, True, logDetail.IsAcknowledgement, logDetail.IsFile, "")
                        End If
                    End If
                    Return
                End If
            Else
                If Not logDetail.IsChatRoom Then
                    OMLOGDB.AddGroupChatUser(New GroupChatUser With {.GroupChatKey = logDetail.GroupChatKey, .DisplayName = logDetail.FromName, .CreatedDate = Now})
                End If
                If logDetail.IsEdit Then 'group chat
                    Dim tName As String = logDetail.TableName
                    ' The same rule applies to group edits, but the lookup is by group key in the
                    ' group-chat table rather than by user ID.
                    If chkEditMessageInDb AndAlso Not OMLOGDB.CheckGroupChatMessageLogTable(tName, logDetail.GroupChatKey, logDetail.messageId, logDetail.CreatedTime) AndAlso Not msg.HasAttribute("todotask") Then
                        ToDoTask.Add(ExClient.Client, "EDITEDMESSAGE", msg)
                        ToDoIntervalTask.Add("EDITEDMESSAGE", AddressOf ReSaveEditLog, 3)
                    Else
                        If String.IsNullOrEmpty(msg.Body) Then
                            DeleteGroupChatLog(logDetail.GroupChatKey, logDetail.messageId, False, "", True)
                        Else
                            EditGroupChatLog(logDetail.GroupChatKey, logDetail.messageId, logDetail.Message, logDetail.CreatedTime, False, False, logDetail.IsFile, "")
                        End If
                    End If
                    Return
                End If
            End If
            SaveLogDetail(logDetail)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs every queued "EDITEDMESSAGE" task. It is scheduled with an interval of 3 each time an
    ''' edit is deferred.
    ''' </summary>
    Private Shared Sub ReSaveEditLog()
        Try
            ToDoTask.DoTask("EDITEDMESSAGE")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
