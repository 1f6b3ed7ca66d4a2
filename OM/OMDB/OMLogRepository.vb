Imports OM.Common
Imports OM.OMDB.DTO

Namespace OMDB

    ''' <summary>
    ''' The client's chat log (OMLog.db3): one message table per month (CTableName), plus group
    ''' chats and their users, starred messages, offline messages and offline read IDs.
    ''' A one-to-one message has the other user's ID in UserID; a group chat or chat room message
    ''' has its key in GroupChatKey (IsGroupChat / IsChatRoom). Type is "S" sent or "R" received.
    ''' </summary>
    Public Class OMLogRepository

        Private ReadOnly _db As DbAccess
        Private Const TablePrefix As String = "M"
        Private Shared ReadOnly NoDate As New Date(1900, 1, 1)

        Public Sub New(dbPath As String)
            _db = DbAccess.OpenSQLite(dbPath)
            _db.EnsureTable("GroupChat", GetType(GroupChat), key:="GroupChatKey")
            _db.EnsureTable("GroupChatUser", GetType(GroupChatUser))
            _db.EnsureTable("StarredMessages", GetType(StarredMessages), key:="MessageID")
            _db.EnsureTable("OfflineMessage", GetType(OfflineMessage))
            _db.EnsureTable("OfflineReadMessageIds", GetType(OfflineReadMessageIds))
            SyncMessageLog.FilePath = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(dbPath)), "SyncMessageLog.txt")
        End Sub

#Region "Month tables"

        Private Shared Function IsMonthTable(name As String) As Boolean
            Return name.StartsWith(TablePrefix, StringComparison.OrdinalIgnoreCase) AndAlso name.Length = TablePrefix.Length + 6 AndAlso IsNumeric(name.Substring(TablePrefix.Length))
        End Function

        ''' <summary>The name of the month's message table: M and yyyyMM, e.g. M202612.</summary>
        Public Function CTableName(d As Date) As String
            Return TablePrefix & d.ToString("yyyyMM", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function GetTableName() As String
            Return CTableName(Now)
        End Function

        Public Function ConvertDate(d As Date) As String
            Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function

        ' Read from the file each time: a plug-in's own repository on the same file may add a month.
        Private Function Exists(table As String) As Boolean
            Return Not String.IsNullOrEmpty(table) AndAlso IsMonthTable(table) AndAlso _db.TableExists(table)
        End Function

        Private Sub EnsureMonthTable(table As String)
            If Not IsMonthTable(table) Then Throw New ArgumentException("Not a month table: " & table)
            SyncLock _db
                _db.EnsureTable(table, GetType(UserLog), skip:="TableName")
            End SyncLock
        End Sub

        Private Function MonthTables() As List(Of String)
            Return _db.TableNames().Where(AddressOf IsMonthTable).OrderByDescending(Function(t) t).ToList()
        End Function

        Public Function GetAllMonthTablesDescendingOrder() As List(Of TableLog)
            Return MonthTables().Select(Function(t) New TableLog With {.MonthTableName = t}).ToList()
        End Function

        Public Function GetLastTwoMonthTables() As List(Of TableLog)
            Return GetAllMonthTablesDescendingOrder().Take(2).ToList()
        End Function

        Public Function GetFirstMonthTableName() As String
            Return MonthTables().LastOrDefault()
        End Function

        Public Function GetFirstMessageCreatedDate(table As String) As String
            If Not Exists(table) Then Return Nothing
            Return CStr(_db.Scalar("SELECT MIN(CreatedTime) FROM " & table))
        End Function

        ''' <summary>Drops month tables that hold no message.</summary>
        Public Sub ClearTable()
            For Each t In MonthTables()
                If Convert.ToInt64(_db.Scalar("SELECT COUNT(*) FROM " & t)) = 0 Then
                    _db.Execute("DROP TABLE " & t)
                End If
            Next
        End Sub

        ''' <summary>Messages of one table (Nothing if it does not exist), with TableName set.</summary>
        Private Function TableLogs(table As String, where As String, ParamArray values() As Object) As List(Of UserLog)
            If String.IsNullOrEmpty(table) OrElse Not Exists(table) Then Return New List(Of UserLog)
            Dim list = _db.Query(Of UserLog)("SELECT * FROM " & table & " WHERE " & where & " ORDER BY CreatedTime", values)
            For Each l In list
                l.TableName = table
            Next
            Return list
        End Function

        ''' <summary>Messages of every month table, newest table first.</summary>
        Private Function AllLogs(where As String, ParamArray values() As Object) As List(Of UserLog)
            Dim list As New List(Of UserLog)
            For Each t In MonthTables()
                list.AddRange(TableLogs(t, where, values))
            Next
            Return list
        End Function

        Private Shared Function ToDate(s As String) As Date
            Dim d As Date
            If Date.TryParse(s, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
            If Date.TryParse(s, d) Then Return d
            Return NoDate
        End Function

        ''' <summary>The stored form of a date (sorts as text).</summary>
        Private Shared Function DateText(d As Date) As String
            Return Common.DateFunc.ConvertFullDate(d)
        End Function

#End Region

#Region "Writing messages"

        ''' <summary>Gives every unset field of the message its empty value.</summary>
        Public Sub ReplaceUserLogNullValues(log As UserLog)
            ReplaceNullValues(log)
        End Sub

        Public Sub ReplaceUserLogNullValues(log As UserViewLog)
            ReplaceNullValues(log)
        End Sub

        Private Shared Sub ReplaceNullValues(log As Object)
            For Each p In log.GetType().GetProperties()
                If Not p.CanWrite OrElse p.GetValue(log, Nothing) IsNot Nothing Then Continue For
                Dim u = Nullable.GetUnderlyingType(p.PropertyType)
                If p.PropertyType Is GetType(String) Then
                    p.SetValue(log, String.Empty, Nothing)
                ElseIf u IsNot Nothing Then
                    p.SetValue(log, Activator.CreateInstance(u), Nothing)
                End If
            Next
        End Sub

        Private Function NormalDate(log As UserLog) As String
            Return If(String.IsNullOrEmpty(log.CreatedTime), DateText(Now), DateText(ToDate(log.CreatedTime)))
        End Function

        ''' <summary>Inserts the message into the table, or replaces the one with the same ID.</summary>
        Public Sub InsertUserLogTable(table As String, log As UserLog)
            Try
                If String.IsNullOrEmpty(table) Then table = CTableName(ToDate(log.CreatedTime))
                EnsureMonthTable(table)
                ReplaceUserLogNullValues(log)
                log.CreatedTime = NormalDate(log)
                log.TableName = table
                _db.Execute("DELETE FROM " & table & " WHERE MessageID=@p0", log.MessageID)
                _db.Insert(table, log)
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub

        Public Sub InsertUserLogTable(logs As List(Of UserLog))
            For Each l In logs
                InsertUserLogTable(l.TableName, l)
            Next
        End Sub

        ''' <summary>
        ''' Stores messages from the server. A reaction or vote (MessageID = the message it is on,
        ''' Message = its content, FromName = who) goes into that message's ReactedUsers/VotedUsers,
        ''' an edit replaces the stored text; their IDs are returned in updatedMessageIDs. Other
        ''' messages already stored are kept when checkExists. Messages from myDisplayName are not unread.
        ''' </summary>
        Public Sub InsertUserLogTable(logs As List(Of UserLog), checkExists As Boolean, ByRef updatedMessageIDs As List(Of String), myDisplayName As String)
            updatedMessageIDs = New List(Of String)
            For Each l In logs
                Try
                    Dim table = If(String.IsNullOrEmpty(l.TableName), CTableName(ToDate(l.CreatedTime)), l.TableName)
                    If Not String.IsNullOrEmpty(myDisplayName) AndAlso myDisplayName.Equals(l.FromName) Then l.IsUnread = False
                    Dim stored = TableLogs(table, "MessageID=@p0", l.MessageID).Count > 0
                    If l.IsReactMessage.GetValueOrDefault() OrElse l.IsVoteMessage.GetValueOrDefault() Then
                        If Not stored Then Continue For
                        If l.IsVoteMessage.GetValueOrDefault() Then
                            UpdateVoteMessageUsers(table, l.MessageID, l.FromName, l.Message, ToDate(l.CreatedTime), True)
                        Else
                            UpdateReactMessageUsers(table, l.MessageID, l.FromName, l.Message, ToDate(l.CreatedTime), True)
                        End If
                        updatedMessageIDs.Add(l.MessageID)
                    ElseIf stored AndAlso l.IsEdit.GetValueOrDefault() Then
                        SetFields(table, "Message=@p1, MsgFormat=@p2, FileName=@p3, FileDescription=@p4, IsEdit=1", "MessageID=@p0", l.MessageID, l.Message, l.MsgFormat, l.FileName, l.FileDescription)
                        updatedMessageIDs.Add(l.MessageID)
                    ElseIf Not (stored AndAlso checkExists) Then
                        InsertUserLogTable(table, l)
                    End If
                Catch ex As Exception
                    Func.LogData(ex)
                End Try
            Next
        End Sub

        Private Function SetFields(table As String, sets As String, where As String, ParamArray values() As Object) As Integer
            If Not Exists(table) Then Return 0
            Return _db.Execute("UPDATE " & table & " SET " & sets & " WHERE " & where, values)
        End Function

        Private Function SetFieldsAll(sets As String, where As String, ParamArray values() As Object) As Integer
            Dim n = 0
            For Each t In MonthTables()
                n += SetFields(t, sets, where, values)
            Next
            Return n
        End Function

        Public Sub UpdateLogMessage(table As String, userID As Long, messageID As String, message As String, isUnread As Boolean, isDelivered As Boolean, isServerDelivered As Boolean, messageDate As Date, isAcknowledgement As Boolean, isFile As Boolean)
            SetFields(table, "Message=@p2, IsUnread=@p3, IsDelivered=@p4, IsServerDelivered=@p5, IsAcknowledgement=@p6, IsFile=@p7, IsEdit=1",
                      "MessageID=@p0 AND (@p1=0 OR UserID=@p1)", messageID, userID, message, isUnread, isDelivered, isServerDelivered, isAcknowledgement, isFile)
        End Sub

        Public Sub UpdateGroupchatMessage(table As String, groupChatKey As String, messageID As String, message As String, isUnread As Boolean, messageDate As Date, isAcknowledgement As Boolean, isFile As Boolean)
            SetFields(table, "Message=@p2, IsUnread=@p3, IsAcknowledgement=@p4, IsFile=@p5, IsEdit=1",
                      "MessageID=@p0 AND GroupChatKey=@p1", messageID, groupChatKey, message, isUnread, isAcknowledgement, isFile)
        End Sub

        ''' <summary>Marks a file message as sent ("S") or received ("R") at the time given.</summary>
        Public Sub UpdateFileLogMessage(table As String, createdTime As Date, messageID As String, type As String, isUnread As Boolean)
            SetFields(table, "Type=@p1, CreatedTime=@p2, IsUnread=@p3", "MessageID=@p0", messageID, type, DateText(createdTime), isUnread)
        End Sub

        ''' <summary>Sets the state of a file message: "file sent", "file received"...</summary>
        Public Sub UpdateFileMode(messageID As String, fileMode As String)
            SetFieldsAll("FileMode=@p1", "MessageID=@p0", messageID, fileMode)
        End Sub

        Public Sub UpdateGroupFileLogMessage(table As String, createdTime As Date, groupChatKey As String, messageID As String, isUnread As Boolean)
            SetFields(table, "CreatedTime=@p2, IsUnread=@p3", "MessageID=@p0 AND GroupChatKey=@p1", messageID, groupChatKey, DateText(createdTime), isUnread)
        End Sub

        Public Sub UpdateOfflineMessage(userID As Long, messageID As String, message As String, isUnread As Boolean, fileName As String)
            SetFieldsAll("Message=@p2, IsUnread=@p3, FileName=CASE WHEN @p4='' THEN FileName ELSE @p4 END", "MessageID=@p0 AND (@p1=0 OR UserID=@p1)", messageID, userID, message, isUnread, fileName)
        End Sub

        Public Sub UpdateUnreadMessage(table As String, userID As Long, messageID As String, isUnread As Boolean)
            SetFields(table, "IsUnread=@p2", "MessageID=@p0 AND (@p1=0 OR UserID=@p1)", messageID, userID, isUnread)
        End Sub

        ''' <summary>Every message with the user (or in the chat room with this key).</summary>
        Public Sub UpdateUnreadMessage(key As Object, isUnread As Boolean)
            If IsNumeric(key) Then
                SetFieldsAll("IsUnread=@p1", "UserID=@p0 AND IsGroupChat=0 AND IsChatRoom=0", CLng(key), isUnread)
            Else
                SetFieldsAll("IsUnread=@p1", "GroupChatKey=@p0", CStr(key), isUnread)
            End If
        End Sub

        Public Sub UpdateUnreadMessages(table As String, userID As Long, messageIDs As IEnumerable(Of String), Optional isUnread As Boolean = False, Optional isAcknowledgement As Boolean = False, Optional isAcknowledged As Boolean = False)
            For Each id In messageIDs
                If isAcknowledgement Then
                    SetFields(table, "IsUnread=@p2, IsAcknowledged=@p3", "MessageID=@p0 AND (@p1=0 OR UserID=@p1)", id, userID, isUnread, isAcknowledged)
                Else
                    SetFields(table, "IsUnread=@p2", "MessageID=@p0 AND (@p1=0 OR UserID=@p1)", id, userID, isUnread)
                End If
            Next
        End Sub

        Public Sub UpdateUnreadMessages(logs As IEnumerable(Of UserLog))
            For Each l In logs
                SetFieldsAll("IsUnread=@p1", "MessageID=@p0", l.MessageID, l.IsUnread.GetValueOrDefault())
            Next
        End Sub

        ''' <summary>Marks the messages of this type ("S" sent, "R" received) as read.</summary>
        Public Sub UpdateUnreadMessages(messageIDs As IEnumerable(Of String), type As String)
            For Each id In messageIDs
                SetFieldsAll("IsUnread=0", "MessageID=@p0 AND Type=@p1", id, type)
            Next
        End Sub

        Public Sub UpdateGroupChatUnreadMessages(table As String, key As String, messageIDs As IEnumerable(Of String), isUnread As Boolean)
            For Each id In messageIDs
                SetFields(table, "IsUnread=@p2", "MessageID=@p0 AND GroupChatKey=@p1", id, key, isUnread)
            Next
        End Sub

        Public Sub UpdateUnreadinRecentLog(key As String, isGroupChat As Boolean, isChatRoom As Boolean)
            If isGroupChat OrElse isChatRoom Then
                UpdateUnreadMessage(key, False)
            Else
                UpdateUnreadMessage(CLng(key), False)
            End If
        End Sub

        Public Sub UpdateAcknowledgementMessage(table As String, toUserID As Long, messageID As String, isUnread As Boolean, isAcknowledged As Boolean)
            SetFields(table, "IsUnread=@p2, IsAcknowledged=@p3", "MessageID=@p0 AND (@p1=0 OR UserID=@p1)", messageID, toUserID, isUnread, isAcknowledged)
        End Sub

        Public Sub UpdateGroupChatAcknowledgementMessage(table As String, groupChatKey As String, messageID As String, isUnread As Boolean)
            SetFields(table, "IsUnread=@p2", "MessageID=@p0 AND GroupChatKey=@p1", messageID, groupChatKey, isUnread)
        End Sub

        Public Sub UpdateDeliveredMessage(table As String, toUserID As Long, messageID As String, isDelivered As Boolean)
            SetFields(table, "IsDelivered=@p2", "MessageID=@p0 AND (@p1=0 OR UserID=@p1)", messageID, toUserID, isDelivered)
        End Sub

        Public Sub UpdateServerDeliveredMessage(table As String, toUserID As Long, messageID As String, isDelivered As Boolean)
            SetFields(table, "IsServerDelivered=@p2", "MessageID=@p0 AND (@p1=0 OR UserID=@p1)", messageID, toUserID, isDelivered)
        End Sub

        Public Sub UpdateViewedAcknowledgeMessage(userID As Long, messageID As String)
            SetFieldsAll("IsAcknowledged=1", "MessageID=@p0 AND UserID=@p1", messageID, userID)
        End Sub

        Public Sub UpdateGroupChatViewedAcknowledgeMessage(groupChatKey As String, messageID As String)
            SetFieldsAll("IsAcknowledged=1", "MessageID=@p0 AND GroupChatKey=@p1", messageID, groupChatKey)
        End Sub

        ''' <summary>Adds a name to the comma list of those who acknowledged the message.</summary>
        Private Sub AddAcknowledgedUser(table As String, where As String, displayName As String, ParamArray values() As Object)
            For Each l In TableLogs(table, where, values)
                Dim names = If(l.AcknowledgedUsers, "").Split(","c).Where(Function(n) n <> "").ToList()
                If Not names.Contains(displayName) Then names.Add(displayName)
                SetFields(table, "AcknowledgedUsers=@p1, IsAcknowledged=1", "MessageID=@p0", l.MessageID, String.Join(",", names))
            Next
        End Sub

        Public Sub UpdateSingleChatAcknowledgedUser(table As String, userID As Long, messageID As String, displayName As String)
            AddAcknowledgedUser(table, "MessageID=@p0", displayName, messageID)
        End Sub

        Public Sub UpdateSingleChatAcknowledgedUsers(logs As IEnumerable(Of LastSingleChatAckLog))
            For Each l In logs
                AddAcknowledgedUser(If(l.TableName, CTableName(l.ReadDate)), "MessageID=@p0", l.DisplayName, l.MessageID)
            Next
        End Sub

        Public Sub UpdateGroupChatAcknowledgedUsers(table As String, key As String, messageID As String, displayName As String)
            AddAcknowledgedUser(table, "MessageID=@p0 AND GroupChatKey=@p1", displayName, messageID, key)
        End Sub

        Public Sub UpdateGroupChatAcknowledgedUsers(displayName As String, logs As IEnumerable(Of LastChatRoomLog))
            For Each l In logs
                AddAcknowledgedUser(If(l.TableName, CTableName(l.ReadDate)), "MessageID=@p0", If(l.DisplayName, displayName), l.MessageID)
            Next
        End Sub

        Public Sub UpdateChatRoomAcknowledgedUsers(displayName As String, logs As IEnumerable(Of LastChatRoomLog))
            UpdateGroupChatAcknowledgedUsers(displayName, logs)
        End Sub

        ''' <summary>Marks the sent ("S") or received ("R") messages read by the dates the server reported.</summary>
        Public Sub UpdateSentReceivedMessagesActivityLog(type As String, startTime As Date, logs As IEnumerable(Of SentMessageActivityLog))
            For Each l In logs
                SetFieldsAll("IsUnread=0", "MessageID=@p0 AND Type=@p1", l.MessageID, type)
            Next
        End Sub

        ''' <summary>
        ''' Replaces the user's entry "name||content||yyyy-MM-dd HH:mm:ss" at the front of the
        ''' ";" list (an empty content only removes it); returns the new list.
        ''' </summary>
        Private Function SetUserEntry(table As String, field As String, messageID As String, displayName As String, content As String, entryDate As Date, saveToDb As Boolean) As String
            Dim l = TableLogs(table, "MessageID=@p0", messageID).FirstOrDefault()
            If l Is Nothing Then Return Nothing
            Dim current = CStr(GetType(UserLog).GetProperty(field).GetValue(l, Nothing))
            Dim entries = If(current, "").Split(";"c).Where(Function(e) e <> "" AndAlso Not e.StartsWith(displayName & "||")).ToList()
            If Not String.IsNullOrEmpty(content) Then
                Dim d = If(entryDate.Year > 1900, entryDate, Now)
                entries.Insert(0, displayName & "||" & content & "||" & d.ToString("yyyy\-MM\-dd HH\:mm\:ss", Globalization.CultureInfo.InvariantCulture))
            End If
            Dim result = String.Join(";", entries)
            If saveToDb Then SetFields(table, field & "=@p1", "MessageID=@p0", messageID, result)
            Return result
        End Function

        Public Function UpdateReactMessageUsers(table As String, messageID As String, displayName As String, reactMessage As String, reactDate As Date, saveToDb As Boolean) As String
            Return SetUserEntry(table, "ReactedUsers", messageID, displayName, reactMessage, reactDate, saveToDb)
        End Function

        Public Function UpdateVoteMessageUsers(table As String, messageID As String, displayName As String, voteMessage As String, voteDate As Date, saveToDb As Boolean) As String
            Return SetUserEntry(table, "VotedUsers", messageID, displayName, voteMessage, voteDate, saveToDb)
        End Function

        ''' <summary>Deletes the AI chat's messages from before the given date.</summary>
        ''' <summary>Deletes every message older than beforeDate, then the month tables left empty (the view log's Clear History).</summary>
        Public Sub DeleteLogsBefore(beforeDate As Date)
            For Each t In MonthTables()
                _db.Execute("DELETE FROM " & t & " WHERE CreatedTime<@p0", DateText(beforeDate))
            Next
            ClearTable()
        End Sub

        Public Sub DeleteOboLogs(key As String, beforeDate As Date)
            For Each t In MonthTables()
                _db.Execute("DELETE FROM " & t & " WHERE GroupChatKey=@p0 AND CreatedTime<@p1", key, DateText(beforeDate))
            Next
        End Sub

#End Region

#Region "Reading messages"

        ''' <summary>
        ''' A message by ID in the table, narrowed by user (userID &gt; 0) or group chat key; isMail
        ''' keeps mails only. With searchAllTables the other months are searched too.
        ''' </summary>
        Public Function GetLogMessage(table As String, Optional userID As Long = 0, Optional messageID As String = "", Optional groupChatKey As String = "",
                                      Optional isChat As Boolean = False, Optional isMail As Boolean = False, Optional searchAllTables As Boolean = False, Optional myUserID As Long = 0) As UserLog
            Dim where = "MessageID=@p0 AND (@p1=0 OR UserID=@p1) AND (@p2='' OR GroupChatKey=@p2)" & If(isMail, " AND IsMail=1", "")
            Dim l = TableLogs(table, where, messageID, userID, If(groupChatKey, "")).FirstOrDefault()
            If l Is Nothing AndAlso searchAllTables Then l = AllLogs(where, messageID, userID, If(groupChatKey, "")).FirstOrDefault()
            Return l
        End Function

        Public Function CheckLogExists(table As String, userID As Long, messageID As String, createdTime As Date, Optional message As String = Nothing) As Boolean
            If message Is Nothing Then Return TableLogs(table, "MessageID=@p0", messageID).Count > 0
            Return TableLogs(table, "MessageID=@p0 AND Message=@p1", messageID, message).Count > 0
        End Function

        Public Function CheckChatMessageAlreadyExists(table As String, messageID As String, message As String) As Boolean
            Return TableLogs(table, "MessageID=@p0 AND Message=@p1", messageID, message).Count > 0
        End Function

        Public Function CheckGroupchatMessageAlreadyExists(table As String, groupChatKey As String, messageID As String, message As String, messageDate As Date) As Boolean
            Return TableLogs(table, "MessageID=@p0 AND GroupChatKey=@p1 AND Message=@p2", messageID, groupChatKey, message).Count > 0
        End Function

        Public Function CheckGroupChatMessageLogTable(table As String, groupChatKey As String, messageID As String, createdTime As Date) As Boolean
            Return TableLogs(table, "MessageID=@p0 AND GroupChatKey=@p1", messageID, groupChatKey).Count > 0
        End Function

        ''' <summary>True when the chat (user ID, or room key) has a message after the date.</summary>
        Public Function CheckMessageExistsAfterMessageDate(messageDate As Date, userID As Object, roomKey As String) As Boolean
            Return ChatLogs(userID, roomKey, "CreatedTime>@p1", DateText(messageDate)).Count > 0
        End Function

        ''' <summary>Messages of one chat: a room/group key (text with '@' or given as roomKey) or a user ID.</summary>
        Private Function ChatLogs(userID As Object, roomKey As String, extraWhere As String, ParamArray extra() As Object) As List(Of UserLog)
            Dim values As New List(Of Object)
            Dim where As String
            If Not String.IsNullOrEmpty(roomKey) OrElse Not IsNumeric(userID) Then
                where = "GroupChatKey=@p0"
                values.Add(If(String.IsNullOrEmpty(roomKey), CStr(userID), roomKey))
            Else
                where = "UserID=@p0 AND IsGroupChat=0 AND IsChatRoom=0"
                values.Add(CLng(userID))
            End If
            values.AddRange(extra)
            Return AllLogs(where & If(extraWhere = "", "", " AND " & extraWhere), values.ToArray())
        End Function

        ''' <summary>
        ''' Up to count messages of a chat before fromDate (and lastMessageID), oldest first, none
        ''' older than minDate. With isHistory, only messages newer than the history's latest.
        ''' reachedEnd tells that no older message is left.
        ''' </summary>
        Public Function GetEarlierChatLog(key As Object, fromDate As Date, lastMessageID As String, count As Integer,
                                          Optional isHistory As Boolean = False, Optional historyLatestDate As Date = Nothing, Optional historyLatestMessageID As String = "",
                                          Optional ByRef reachedEnd As Boolean = False, Optional minDate As Date = Nothing) As List(Of UserLog)
            Dim from = If(fromDate.Year <= 1900, Date.MaxValue, fromDate)
            Dim logs = ChatLogs(key, Nothing, "CreatedTime<=@p1 AND CreatedTime>=@p2", DateText(from), DateText(If(minDate.Year <= 1900, NoDate, minDate)))
            If isHistory AndAlso historyLatestDate.Year > 1900 Then logs = logs.Where(Function(l) ToDate(l.CreatedTime) > historyLatestDate).ToList()
            logs = logs.Where(Function(l) l.MessageID <> lastMessageID).OrderBy(Function(l) l.CreatedTime).ToList()
            reachedEnd = logs.Count <= count
            Return logs.Skip(Math.Max(0, logs.Count - count)).ToList()
        End Function

        Public Function GetLogofUser(table As String, userID As Long) As List(Of UserLog)
            Return TableLogs(table, "UserID=@p0 AND IsGroupChat=0 AND IsChatRoom=0", userID)
        End Function

        Public Function GetLogofUserBetweenDates(table As String, startDate As Date, endDate As Date, userID As Long) As List(Of UserLog)
            Return TableLogs(table, "UserID=@p0 AND IsGroupChat=0 AND IsChatRoom=0 AND CreatedTime>=@p1 AND CreatedTime<=@p2", userID, DateText(startDate), DateText(endDate))
        End Function

        Public Function GetGroupChatLog(table As String, key As String) As List(Of UserLog)
            Return TableLogs(table, "GroupChatKey=@p0", key)
        End Function

        Public Function GetGroupChatLogbetweenDates(table As String, startDate As Date, endDate As Date, key As String) As List(Of UserLog)
            Return TableLogs(table, "GroupChatKey=@p0 AND CreatedTime>=@p1 AND CreatedTime<=@p2", key, DateText(startDate), DateText(endDate))
        End Function

        Public Function GetGalleryGroupChatLog(table As String, key As String, galleryView As Object) As List(Of UserLog)
            Return TableLogs(table, "GroupChatKey=@p0 AND IsFile=1", key)
        End Function

        Public Function GetGalleryGroupChatLogbetweenDates(table As String, startDate As Date, endDate As Date, key As String, galleryView As Object) As List(Of UserLog)
            Return TableLogs(table, "GroupChatKey=@p0 AND IsFile=1 AND CreatedTime>=@p1 AND CreatedTime<=@p2", key, DateText(startDate), DateText(endDate))
        End Function

        Public Function GetGalleryLogofUserBetweenDates(table As String, startDate As Date, endDate As Date, userID As Long, galleryView As Object) As List(Of UserLog)
            Return TableLogs(table, "UserID=@p0 AND IsGroupChat=0 AND IsChatRoom=0 AND IsFile=1 AND CreatedTime>=@p1 AND CreatedTime<=@p2", userID, DateText(startDate), DateText(endDate))
        End Function

        Public Function GetGroupChatLogforRecentTab(key As String) As List(Of UserLog)
            Return AllLogs("GroupChatKey=@p0", key).OrderBy(Function(l) l.CreatedTime).ToList()
        End Function

        Private Shared Function ToRecentLog(l As UserLog) As RecentLog
            If l Is Nothing Then Return Nothing
            Return New RecentLog With {.MessageID = l.MessageID, .CreatedTime = l.CreatedTime, .FromName = l.FromName, .Type = l.Type, .Message = l.Message,
                .ReplyMessageID = l.ReplyMessageID, .FileName = l.FileName, .IsFile = l.IsFile, .IsUnread = l.IsUnread, .IsEdit = l.IsEdit, .IsDelivered = l.IsDelivered,
                .IsServerDelivered = l.IsServerDelivered, .IsReactedMessage = l.IsReactMessage, .IsVotedMessage = l.IsVoteMessage}
        End Function

        ''' <summary>The newest message of a chat room, group chat or AI chat.</summary>
        Public Function GetRecentLog(key As String) As RecentLog
            Return ToRecentLog(AllLogs("GroupChatKey=@p0", key).OrderByDescending(Function(l) l.CreatedTime).FirstOrDefault())
        End Function

        Public Function GetRecentSingleChat(userID As Long) As RecentLog
            Return ToRecentLog(AllLogs("UserID=@p0 AND IsGroupChat=0 AND IsChatRoom=0", userID).OrderByDescending(Function(l) l.CreatedTime).FirstOrDefault())
        End Function

        ''' <summary>The message that a reply refers to, in any month.</summary>
        Public Function GetReplyMessage(myUserID As Long, messageID As String) As UserLog
            Return AllLogs("MessageID=@p0", messageID).FirstOrDefault()
        End Function

        Public Function GetFromName(messageID As String, messageDate As Date) As String
            Dim l = If(TableLogs(CTableName(messageDate), "MessageID=@p0", messageID).FirstOrDefault(), AllLogs("MessageID=@p0", messageID).FirstOrDefault())
            Return If(l Is Nothing, Nothing, l.FromName)
        End Function

        Public Function IsFileMessage(table As String, messageID As String, userID As Long, groupChatKey As String, myUserID As Long) As Boolean
            Return TableLogs(table, "MessageID=@p0 AND IsFile=1", messageID).Count > 0
        End Function

        ''' <summary>When the message was read (its last change of state); NoDate if unknown.</summary>
        Public Function GetSeenDate(messageID As String, messageTime As Date) As Date
            Dim l = GetLogMessage(CTableName(messageTime), 0, messageID, "", False, False, True)
            Return If(l Is Nothing OrElse l.IsUnread.GetValueOrDefault(), NoDate, ToDate(l.CreatedTime))
        End Function

        ''' <summary>Search over one month: text, user or room, and the kinds of message asked for (isEdit: edited ones).</summary>
        Private Function Search(table As String, startDate As Date, endDate As Date, searchText As String, chatWhere As String, chatValue As Object,
                                isFile As Boolean, isAnnouncement As Boolean, isGroupChat As Boolean, searchType As String, isStarredMsg As Boolean,
                                isLink As Boolean, isImage As Boolean, isWordExcelPdf As Boolean, isAudioVideo As Boolean, isPoll As Boolean, isEdit As Boolean) As List(Of UserLog)
            Dim where = "CreatedTime>=@p0 AND CreatedTime<=@p1 AND (@p2='' OR Message LIKE @p3 OR FileName LIKE @p3)" & If(chatWhere = "", "", " AND " & chatWhere)
            Dim list = TableLogs(table, where, DateText(If(startDate.Year <= 1900, NoDate, startDate)), DateText(If(endDate.Year <= 1900, Date.MaxValue, endDate)), If(searchText, ""), "%" & searchText & "%", chatValue)
            If isFile Then list = list.Where(Function(l) l.IsFile.GetValueOrDefault()).ToList()
            If isAnnouncement Then list = list.Where(Function(l) l.IsAnnouncement.GetValueOrDefault()).ToList()
            If isGroupChat Then list = list.Where(Function(l) l.IsGroupChat.GetValueOrDefault()).ToList()
            If Not String.IsNullOrEmpty(searchType) Then list = list.Where(Function(l) l.Type = searchType).ToList()
            If isStarredMsg Then
                Dim starred = _db.Column(Of String)("SELECT MessageID FROM StarredMessages")
                list = list.Where(Function(l) starred.Contains(l.MessageID)).ToList()
            End If
            If isLink Then list = list.Where(Function(l) If(l.Message, "").Contains("http")).ToList()
            If isPoll Then list = list.Where(Function(l) l.IsVoteMessage.GetValueOrDefault()).ToList()
            If isEdit Then list = list.Where(Function(l) l.IsEdit.GetValueOrDefault()).ToList()
            Dim exts As New List(Of String)
            If isImage Then exts.AddRange({".jpg", ".jpeg", ".png", ".gif", ".bmp"})
            If isWordExcelPdf Then exts.AddRange({".doc", ".docx", ".xls", ".xlsx", ".pdf"})
            If isAudioVideo Then exts.AddRange({".mp3", ".wav", ".mp4", ".avi", ".mov", ".wmv"})
            If exts.Count > 0 Then list = list.Where(Function(l) l.IsFile.GetValueOrDefault() AndAlso exts.Contains(IO.Path.GetExtension(If(l.FileName, "")).ToLower())).ToList()
            Return list
        End Function

        Public Function GetLogAnnforDate(tableName As String, startDate As Date, endDate As Date, searchText As String, userID As Long, displayName As String,
                                         Optional isFile As Boolean = False, Optional isAnnouncement As Boolean = False, Optional isGroupChat As Boolean = False, Optional searchType As String = "",
                                         Optional isStarredMsg As Boolean = False, Optional isLink As Boolean = False, Optional isImage As Boolean = False, Optional isWordExcelPdf As Boolean = False,
                                         Optional isAudioVideo As Boolean = False, Optional isPoll As Boolean = False, Optional isEdit As Boolean = False) As List(Of UserViewLog)
            Return Search(tableName, startDate, endDate, searchText, "(@p4=0 OR UserID=@p4) AND IsChatRoom=0", userID, isFile, isAnnouncement, isGroupChat, searchType, isStarredMsg,
                          isLink, isImage, isWordExcelPdf, isAudioVideo, isPoll, isEdit).Select(Function(l) CType(l, UserViewLog)).ToList()
        End Function

        Public Function GetLogRoomforDate(tableName As String, startDate As Date, endDate As Date, searchText As String, roomKey As String,
                                          Optional isFile As Boolean = False, Optional isAnnouncement As Boolean = False, Optional isGroupChat As Boolean = False, Optional searchType As String = "",
                                          Optional isStarredMsg As Boolean = False, Optional isLink As Boolean = False, Optional isImage As Boolean = False, Optional isWordExcelPdf As Boolean = False,
                                          Optional isAudioVideo As Boolean = False, Optional isPoll As Boolean = False, Optional isEdit As Boolean = False) As List(Of UserViewLog)
            Return Search(tableName, startDate, endDate, searchText, "(@p4='' OR GroupChatKey=@p4) AND IsChatRoom=1", If(roomKey, ""), isFile, isAnnouncement, isGroupChat, searchType, isStarredMsg,
                          isLink, isImage, isWordExcelPdf, isAudioVideo, isPoll, isEdit).Select(Function(l) CType(l, UserViewLog)).ToList()
        End Function

        Public Function GetLogSearchMsgforDate(tableName As String, startDate As Date, endDate As Date, searchText As String, userID As Long, Optional displayName As String = "",
                                               Optional isFile As Boolean = False, Optional isAnnouncement As Boolean = False, Optional isGroupChat As Boolean = False, Optional searchType As String = "",
                                               Optional isStarredMsg As Boolean = False, Optional isLink As Boolean = False, Optional isImage As Boolean = False, Optional isWordExcelPdf As Boolean = False,
                                               Optional isAudioVideo As Boolean = False, Optional isPoll As Boolean = False, Optional isEdit As Boolean = False) As List(Of UserLog)
            Return Search(tableName, startDate.Date, endDate.Date.AddDays(1).AddTicks(-1), searchText, "UserID=@p4 AND IsGroupChat=0 AND IsChatRoom=0", userID, isFile, isAnnouncement, isGroupChat, searchType, isStarredMsg,
                          isLink, isImage, isWordExcelPdf, isAudioVideo, isPoll, isEdit)
        End Function

        Public Function GetLogRoomSearchMsgforDate(tableName As String, startDate As Date, endDate As Date, searchText As String, roomKey As String,
                                                   Optional isFile As Boolean = False, Optional isAnnouncement As Boolean = False, Optional isGroupChat As Boolean = False, Optional searchType As String = "",
                                                   Optional isStarredMsg As Boolean = False, Optional isLink As Boolean = False, Optional isImage As Boolean = False) As List(Of UserLog)
            Return Search(tableName, startDate.Date, endDate.Date.AddDays(1).AddTicks(-1), searchText, "GroupChatKey=@p4", roomKey, isFile, isAnnouncement, isGroupChat, searchType, isStarredMsg,
                          isLink, isImage, False, False, False, False)
        End Function

        Public Function GetUsersRank() As List(Of Long)
            Return AllLogs("IsGroupChat=0 AND IsChatRoom=0 AND UserID>0").GroupBy(Function(l) l.UserID.GetValueOrDefault()).OrderByDescending(Function(g) g.Count()).Select(Function(g) g.Key).ToList()
        End Function

        Public Function GetUnreadMailCount() As Integer
            Return AllLogs("IsMail=1 AND IsUnread=1 AND Type='R'").Count
        End Function

        Public Sub GetLastMailDate(ByRef sendLastDate As String, ByRef receiveLastDate As String)
            Dim mails = AllLogs("IsMail=1")
            sendLastDate = mails.Where(Function(m) m.Type = "S").Select(Function(m) m.CreatedTime).DefaultIfEmpty("").Max()
            receiveLastDate = mails.Where(Function(m) m.Type = "R").Select(Function(m) m.CreatedTime).DefaultIfEmpty("").Max()
        End Sub

#End Region

#Region "Read state and sync"

        ''' <summary>Per user, the newest read message of this type ("S" or "R") in one-to-one chats.</summary>
        Public Function GetLastReadMessageID(type As String) As String()
            Return AllLogs("Type=@p0 AND IsUnread=0 AND IsGroupChat=0 AND IsChatRoom=0", type).GroupBy(Function(l) l.UserID).
                Select(Function(g) g.OrderBy(Function(l) l.CreatedTime).Last().MessageID).ToArray()
        End Function

        ''' <summary>Per user (or only this user), the newest acknowledged message asking for acknowledgement.</summary>
        Public Function GetAcknowledgementLastReadMessageID(userID As Long) As String()
            Return AllLogs("IsAcknowledgement=1 AND IsAcknowledged=1 AND IsGroupChat=0 AND IsChatRoom=0 AND (@p0=0 OR UserID=@p0)", userID).GroupBy(Function(l) l.UserID).
                Select(Function(g) g.OrderBy(Function(l) l.CreatedTime).Last().MessageID).ToArray()
        End Function

        ''' <summary>Received messages asking for an acknowledgement that the user has not given yet.</summary>
        Public Function GetUnacknowledgedMessages() As List(Of UserLog)
            Return AllLogs("IsAcknowledgement=1 AND IFNULL(IsAcknowledged,0)=0 AND Type='R'")
        End Function

        Public Function GetAcknowledgementGroupChatLastReadMessageID() As LastChatRoomLog
            Dim l = AllLogs("IsAcknowledgement=1 AND IsAcknowledged=1 AND IsGroupChat=1").OrderByDescending(Function(x) x.CreatedTime).FirstOrDefault()
            Return If(l Is Nothing, Nothing, ToRoomLog(l))
        End Function

        Private Shared Function ToRoomLog(l As UserLog) As LastChatRoomLog
            Return New LastChatRoomLog With {.MessageID = l.MessageID, .GroupChatKey = l.GroupChatKey, .DisplayName = l.FromName, .UserID = l.UserID.GetValueOrDefault(),
                                             .TableName = l.TableName, .Type = l.Type, .ReadDate = ToDate(l.CreatedTime)}
        End Function

        Public Function GetAcknowledgementChatRoomLastMessageIDs(roomKeys As IEnumerable(Of String)) As List(Of LastChatRoomLog)
            Return AllLogs("IsAcknowledgement=1 AND IsAcknowledged=1 AND IsChatRoom=1").Where(Function(l) roomKeys.Contains(l.GroupChatKey)).
                GroupBy(Function(l) l.GroupChatKey).Select(Function(g) ToRoomLog(g.OrderBy(Function(l) l.CreatedTime).Last())).ToList()
        End Function

        ''' <summary>The message with this ID as an activity record, or the newest message when the ID is empty.</summary>
        Public Function GetLastActivityMessageID(messageID As String) As ActivityLog
            Dim l = If(String.IsNullOrEmpty(messageID), AllLogs("1=1").OrderByDescending(Function(x) x.CreatedTime).FirstOrDefault(),
                       AllLogs("MessageID=@p0", messageID).FirstOrDefault())
            If l Is Nothing Then Return Nothing
            Return New ActivityLog With {.MessageID = l.MessageID, .UserID = l.UserID.GetValueOrDefault(), .DisplayName = l.FromName, .GroupChatKey = l.GroupChatKey, .Type = l.Type, .UpdatedDate = ToDate(l.CreatedTime)}
        End Function

        ''' <summary>The newest message that is not one of the given (offline) IDs.</summary>
        Public Function GetLastMessageID(Optional excludeIDs As String() = Nothing) As RequestLogDetails()
            Dim l = AllLogs("1=1").Where(Function(x) excludeIDs Is Nothing OrElse Not excludeIDs.Contains(x.MessageID)).OrderByDescending(Function(x) x.CreatedTime).FirstOrDefault()
            If l Is Nothing Then Return New RequestLogDetails() {}
            Return {New RequestLogDetails With {.MessageID = l.MessageID, .CreatedDate = ToDate(l.CreatedTime)}}
        End Function

        ''' <summary>
        ''' Per room, the newest message that is not one of the offline-received IDs (MessageID,
        ''' TillDate its date), with the offline IDs the room holds in MessageIDs ("a,b").
        ''' </summary>
        Public Function GetChatRoomLastMessageIDs(roomKeys As IEnumerable(Of String), offlineIDs As String(), rooms As IEnumerable(Of ChatRoom)) As List(Of LastChatRoomLog)
            Dim result As New List(Of LastChatRoomLog)
            For Each g In AllLogs("IsChatRoom=1").Where(Function(l) roomKeys.Contains(l.GroupChatKey)).GroupBy(Function(l) l.GroupChatKey)
                Dim last = g.Where(Function(l) offlineIDs Is Nothing OrElse Not offlineIDs.Contains(l.MessageID)).OrderBy(Function(l) l.CreatedTime).LastOrDefault()
                If last Is Nothing Then Continue For
                Dim rl = ToRoomLog(last)
                rl.TillDate = rl.ReadDate
                If offlineIDs IsNot Nothing Then rl.MessageIDs = String.Join(",", g.Where(Function(l) offlineIDs.Contains(l.MessageID)).Select(Function(l) l.MessageID))
                result.Add(rl)
            Next
            Return result
        End Function

        Public Function GetChatRoomLastMessageDates(roomKeys As IEnumerable(Of String)) As List(Of LastChatRoomLog)
            Return GetChatRoomLastMessageIDs(roomKeys, Nothing, Nothing)
        End Function

        Public Function GetMessageCountAfterMessageID(messageID As String) As Integer
            Dim all = AllLogs("IsChatRoom=0").OrderBy(Function(l) l.CreatedTime).ToList()
            Dim i = all.FindIndex(Function(l) l.MessageID = messageID)
            Return If(i < 0, all.Count, all.Count - i - 1)
        End Function

        ''' <summary>Per room, the newest message and how many came after the synced ID ("key|messageID;...").</summary>
        Public Function GetChatRoomMessageCountAfterMessageID(lastSyncMessageIDs As String, rooms As IEnumerable(Of ChatRoom)) As List(Of LastChatRoomLog)
            Dim synced As New Dictionary(Of String, String)
            For Each item In If(lastSyncMessageIDs, "").Split(";"c)
                Dim p = item.Split("|"c)
                If p.Length > 1 Then synced(p(0)) = p(1)
            Next
            Dim result As New List(Of LastChatRoomLog)
            For Each r In rooms
                Dim logs = AllLogs("GroupChatKey=@p0", r.ChatRoomKey).OrderBy(Function(l) l.CreatedTime).ToList()
                If logs.Count = 0 Then Continue For
                Dim i = If(synced.ContainsKey(r.ChatRoomKey), logs.FindIndex(Function(l) l.MessageID = synced(r.ChatRoomKey)), -1)
                Dim rl = ToRoomLog(logs.Last())
                rl.MessageCount = If(i < 0, logs.Count, logs.Count - i - 1)
                result.Add(rl)
            Next
            Return result
        End Function

#End Region

#Region "Group chats"

        ''' <summary>The group chat by key; made (not exited, notifying) when asked and missing.</summary>
        Public Function GetGroupChat(key As String, Optional addIfNotExists As Boolean = False) As GroupChat
            Dim g = _db.QueryFirst(Of GroupChat)("SELECT * FROM GroupChat WHERE GroupChatKey=@p0", key)
            If g Is Nothing AndAlso addIfNotExists Then
                g = New GroupChat With {.GroupChatKey = key, .IsExit = False, .IsNotification = True, .IsRSSingleChat = False, .RemoteServerID = 0, .CreatedDate = Now}
                _db.Insert("GroupChat", g)
            End If
            Return g
        End Function

        Public Sub UpdateGroupChatExit(key As String, Optional isExit As Boolean = True)
            GetGroupChat(key, True)
            _db.Execute("UPDATE GroupChat SET IsExit=@p1 WHERE GroupChatKey=@p0", key, isExit)
        End Sub

        Public Sub UpdateGroupChatExit(keys As IEnumerable(Of String), Optional isExit As Boolean = True)
            For Each k In keys
                UpdateGroupChatExit(k, isExit)
            Next
        End Sub

        ''' <summary>True when the group chat was left; an empty key tells whether any was.</summary>
        Public Function IsExitGroupChat(key As String) As Boolean
            Return Convert.ToInt64(_db.Scalar("SELECT COUNT(*) FROM GroupChat WHERE (@p0='' OR GroupChatKey=@p0) AND IsExit=1", If(key, ""))) > 0
        End Function

        Public Sub UpdateGroupChatNotification(key As String, notify As Boolean)
            GetGroupChat(key, True)
            _db.Execute("UPDATE GroupChat SET IsNotification=@p1 WHERE GroupChatKey=@p0", key, notify)
        End Sub

        Public Function GetGroupChatNotificationByKey(key As String) As Boolean
            Dim g = GetGroupChat(key)
            Return g Is Nothing OrElse g.IsNotification.GetValueOrDefault(True)
        End Function

        Public Function HaveNotificationGroupChat(key As String) As Boolean
            Return GetGroupChatNotificationByKey(key)
        End Function

        Public Sub UpdateGroupChatRSSingleChat(key As String, isRSSingleChat As Boolean, title As String, remoteServerID As Long)
            GetGroupChat(key, True)
            _db.Execute("UPDATE GroupChat SET IsRSSingleChat=@p1, Title=@p2, RemoteServerID=@p3 WHERE GroupChatKey=@p0", key, isRSSingleChat, title, remoteServerID)
        End Sub

        Public Function GetIsRSSingleChat(key As String) As Boolean
            Dim g = GetGroupChat(key)
            Return g IsNot Nothing AndAlso g.IsRSSingleChat.GetValueOrDefault()
        End Function

        Public Sub AddGroupChatUser(u As GroupChatUser)
            If Convert.ToInt64(_db.Scalar("SELECT COUNT(*) FROM GroupChatUser WHERE GroupChatKey=@p0 AND DisplayName=@p1", u.GroupChatKey, u.DisplayName)) > 0 Then Exit Sub
            If u.IsOwner Is Nothing Then u.IsOwner = GetGroupChatUsers(u.GroupChatKey).Count = 0
            _db.Insert("GroupChatUser", u)
        End Sub

        ''' <summary>The members of a group, each added once.</summary>
        Public Sub AddGroupChatUser(users As List(Of GroupChatUser))
            If users Is Nothing Then Exit Sub
            For Each u As GroupChatUser In users
                AddGroupChatUser(u)
            Next
        End Sub

        Public Sub DeleteGroupChatUser(key As String, displayName As String)
            _db.Execute("DELETE FROM GroupChatUser WHERE GroupChatKey=@p0 AND DisplayName=@p1", key, displayName)
        End Sub

        Public Function GetGroupChatUsers(key As String) As List(Of GroupChatUser)
            Return _db.Query(Of GroupChatUser)("SELECT * FROM GroupChatUser WHERE GroupChatKey=@p0", key)
        End Function

        Public Function AmOwnerOfGroupChat(key As String, displayName As String) As Boolean
            Return GetGroupChatUsers(key).Any(Function(u) u.DisplayName = displayName AndAlso u.IsOwner.GetValueOrDefault())
        End Function

        ''' <summary>The newest subject message of the group chat.</summary>
        Public Function GetGroupChatSubject(key As String) As UserLog
            Return AllLogs("GroupChatKey=@p0 AND IsGroupchatSubject=1", key).OrderByDescending(Function(l) l.CreatedTime).FirstOrDefault()
        End Function

        Public Sub GetGroupChatRecentLogAndSubject(key As String, ByRef logs As List(Of UserLog), ByRef subject As UserLog)
            logs = AllLogs("GroupChatKey=@p0 AND IsGroupchatSubject=0", key).OrderBy(Function(l) l.CreatedTime).ToList()
            subject = GetGroupChatSubject(key)
        End Sub

        Public Sub GetGroupChatSearchLogAndSubject(key As String, ByRef logs As List(Of UserLog), ByRef subject As UserLog, searchDate As Date)
            logs = AllLogs("GroupChatKey=@p0 AND IsGroupchatSubject=0 AND CreatedTime>=@p1", key, DateText(searchDate.Date)).OrderBy(Function(l) l.CreatedTime).ToList()
            subject = GetGroupChatSubject(key)
        End Sub

        ''' <summary>Those of the IDs that the group chat already holds in the table.</summary>
        Public Function GetGroupChatMessageIDs(table As String, key As String, messageIDs As IEnumerable(Of String)) As String()
            Return TableLogs(table, "GroupChatKey=@p0", key).Select(Function(l) l.MessageID).Where(Function(id) messageIDs.Contains(id)).ToArray()
        End Function

        ''' <summary>Those of the IDs stored in the group chat as edits or files.</summary>
        Public Function GetGroupChatEditOrFileMessageIDs(table As String, key As String, messageIDs As IEnumerable(Of String)) As String()
            Return TableLogs(table, "GroupChatKey=@p0 AND (IsEdit=1 OR IsFile=1)", key).Select(Function(l) l.MessageID).Where(Function(id) messageIDs.Contains(id)).ToArray()
        End Function

        Public Function GetLastMessagIDInGroupChat(key As String) As String
            Dim l = AllLogs("GroupChatKey=@p0", key).OrderByDescending(Function(x) x.CreatedTime).FirstOrDefault()
            Return If(l Is Nothing, Nothing, l.MessageID)
        End Function

#End Region

#Region "Starred messages"

        ''' <summary>Stars the stored message; returns it (Nothing when it is not stored).</summary>
        Public Function SaveStarredMessage(table As String, userID As Long, groupChatKey As String, messageID As String, isOffline As Boolean) As UserLog
            Dim l = GetLogMessage(table, 0, messageID, "", False, False, True)
            If l Is Nothing Then Return Nothing
            SaveStarredMessage(New StarredMessages With {.MessageID = l.MessageID, .UserID = l.UserID.GetValueOrDefault(), .GroupchatKey = l.GroupChatKey, .Type = l.Type,
                               .CreatedTime = ToDate(l.CreatedTime), .UpdatedTime = Now, .FromName = l.FromName, .Message = l.Message,
                               .IsGroupchat = l.IsGroupChat, .IsChatroom = l.IsChatRoom, .IsFile = l.IsFile, .IsOffline = isOffline})
            Return l
        End Function

        Public Sub SaveStarredMessage(m As StarredMessages)
            _db.Execute("DELETE FROM StarredMessages WHERE MessageID=@p0", m.MessageID)
            _db.Insert("StarredMessages", m)
        End Sub

        Public Sub SaveStarredMessage(list As IEnumerable(Of StarredMessages))
            For Each m In list
                SaveStarredMessage(m)
            Next
        End Sub

        Public Sub SaveStarredMessageByPatch(list As IEnumerable(Of StarredMessages))
            SaveStarredMessage(list)
        End Sub

        ''' <summary>Unstars the message; returns its date (NoDate when it was not starred).</summary>
        Public Function DeleteStarredMessage(messageID As String) As Date
            Dim m = _db.QueryFirst(Of StarredMessages)("SELECT * FROM StarredMessages WHERE MessageID=@p0", messageID)
            _db.Execute("DELETE FROM StarredMessages WHERE MessageID=@p0", messageID)
            Return If(m Is Nothing, NoDate, m.CreatedTime)
        End Function

        Public Sub DeleteStarredMessage(messageIDs As IEnumerable(Of String))
            For Each id In messageIDs
                DeleteStarredMessage(id)
            Next
        End Sub

        Public Function GetLimitedStarredMessages() As List(Of LimitedStarredMessages)
            Return _db.Query(Of LimitedStarredMessages)("SELECT MessageID, CreatedTime, UserID, GroupchatKey FROM StarredMessages ORDER BY CreatedTime DESC")
        End Function

        Public Function GetOfflineStarredMessages() As List(Of StarredMessages)
            Return _db.Query(Of StarredMessages)("SELECT * FROM StarredMessages WHERE IsOffline=1")
        End Function

        ''' <summary>The user and group chat of a message, to star it.</summary>
        Public Function GetStarredMessageKey(messageID As String, table As String) As StarredMessages
            Dim l = GetLogMessage(table, 0, messageID, "", False, False, True)
            If l Is Nothing Then Return Nothing
            Return New StarredMessages With {.MessageID = l.MessageID, .UserID = l.UserID.GetValueOrDefault(), .GroupchatKey = l.GroupChatKey}
        End Function

#End Region

#Region "Offline messages"

        Public Sub AddOfflineMsg(m As OfflineMessage)
            _db.Insert("OfflineMessage", m)
        End Sub

        ''' <summary>Messages kept for the user (0 = all).</summary>
        Public Function GetOfflineMsg(userID As Long) As List(Of OfflineMessage)
            Return _db.Query(Of OfflineMessage)("SELECT * FROM OfflineMessage WHERE (@p0=0 OR FromID=@p0 OR UserID=@p0) ORDER BY CreatedTime", userID)
        End Function

        ''' <summary>Deletes one kept message, by its ID and time (an edit or a reaction keeps the ID of its message).</summary>
        Public Sub DeleteOfflineMsg(m As OfflineMessage)
            _db.Execute("DELETE FROM OfflineMessage WHERE MessageID=@p0 AND CreatedTime=@p1", m.MessageID, m.CreatedTime)
        End Sub

        Public Sub AddOfflineReadMessageIds(m As OfflineReadMessageIds)
            _db.Insert("OfflineReadMessageIds", m)
        End Sub

        Public Sub AddOfflineReadMessageIds(list As IEnumerable(Of OfflineReadMessageIds))
            For Each m In list
                AddOfflineReadMessageIds(m)
            Next
        End Sub

        Public Function GetOfflineReadMessageIds() As List(Of OfflineReadMessageIds)
            Return _db.Query(Of OfflineReadMessageIds)("SELECT * FROM OfflineReadMessageIds")
        End Function

        Public Sub DeleteOfflineReadMessageIds()
            _db.Execute("DELETE FROM OfflineReadMessageIds")
        End Sub

#End Region

    End Class

End Namespace
