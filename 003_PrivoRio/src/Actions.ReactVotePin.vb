' Handles emoji reactions, poll votes and pinned messages for chats. Reactions and votes take the
' same path: the message date picks the monthly log table, and the conversation key comes either
' from the stored log entry (log-viewer window) or from the open chat tab's ExtendsChatArgs. The
' update is then recorded and sent, shown in the window, written to the recent-contacts list, and
' queued as an offline message when the chat tab's connection is not valid. The client's current
' display name is shared throughout: it labels the user as "Me" in previews and decides whether a
' logged message is the user's own. Pins are sent only for chat rooms, as JSON inside a meta
' message.
Imports mrousavy ' CustomizableMessageBox
Imports mshtml
Imports OM.Client
Imports OM.Common.Modcommon
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.x
Imports OM.OMDB.DTO
Imports OM.Plugin
Imports OM.Snip
Imports OM.Common
Imports OM.ChatConstants
Imports OM.ICQ.Profiles
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports System.ComponentModel


Partial Friend NotInheritable Class Actions
#Region "EmojiReactMessage"
    ''' <summary>
    ''' If uID is positive and that user is found, the user's name replaces displayName; otherwise
    ''' the caller's name is kept. With no tableName the current month's table is used, so a
    ''' reaction to an older message must pass that message's table. Any exception is logged and the
    ''' function returns Nothing.
    ''' </summary>
    Public Shared Function UpdateReactMessageUsers(messageID As String, reactMessage As String, Optional displayName As String = "", Optional uID As Long = 0, Optional tableName As String = "", Optional reactDate As Date = #1/1/1900#, Optional saveToDb As Boolean = True) As String
        Try
            If uID > 0 Then
                Dim reactUser As LUser = UserCollection.GetUser(uID)
                If reactUser IsNot Nothing Then
                    displayName = reactUser.Name
                End If
            End If
            ' Get table group current month year
            If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Now)
            Return OMLOGDB.UpdateReactMessageUsers(tableName, messageID, displayName, reactMessage, reactDate, saveToDb)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the preview text and pushes it into the recent list under key. The entry becomes
    ''' active if the caller passes isActive or the reacted message is not the user's own. For
    ''' example, isActive False on another user's message gives isMyMessage False, so the entry is
    ''' active. Returns isMyMessage, or False after an exception.
    ''' </summary>
    Public Shared Function SetReactMessageInRecentTab(monthTable As String, key As String, messageID As String, name As String, Optional content As String = "", Optional isActive As Boolean = False, Optional isGroupChat As Boolean = False, Optional isChatRoom As Boolean = False) As Boolean
        Try
            ' Stays False when the message is not in the log, so unknown messages count as someone
            ' else's.
            Dim isMyMessage As Boolean
            Dim contentM As String = FormatReactMessage(monthTable, messageID, name, content, isMyMessage)
            If Not isActive AndAlso Not isMyMessage Then
                isActive = True
            End If
            frmUsers.ChangeRecentTabUserGrid(key, isActive, contentM, isGroupChat, isChatRoom, displayName:=name)
            Return isMyMessage
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Looks up the original message to pick the quoted text: the file name for files that have
    ''' one, the extracted reply text for replies, and otherwise the message with HTML removed. The
    ''' ByRef dt, isMyMessage and isVotedMessage are written only when the log entry exists, so
    ''' callers keep their own values otherwise.
    ''' </summary>
    Public Shared Function FormatReactMessage(monthTable As String, messageID As String, name As String, content As String, ByRef isMyMessage As Boolean, Optional convertToImg As Boolean = False, Optional ByRef dt As Date = #1/1/1900#, Optional ByRef isVotedMessage As Boolean = False) As String
        Try
            Dim chatLog As UserLog = OMLOGDB.GetLogMessage(monthTable, 0, messageID, "", False, False, False, 0)
            ' Emoji symbols become images before formatting, so the reaction part of the preview
            ' carries them.
            If convertToImg Then
                content = ReplaceEmojiSymbolToImage(content)
            End If
            Dim formatMessage As String
            If chatLog IsNot Nothing Then
                dt = ConvertDateString(chatLog.CreatedTime)
                If chatLog.IsFile.GetValueOrDefault AndAlso Not String.IsNullOrEmpty(chatLog.FileName) Then
                    formatMessage = chatLog.FileName
                ElseIf Not String.IsNullOrEmpty(chatLog.ReplyMessageID) Then
                    formatMessage = GetChildReplyMessage(chatLog.Message, chatLog.ReplyMessageID, False, False, True)
                    ' Only ReplyMessageID "4" sets the flag, and nothing here resets it to False,
                    ' so the caller's starting value matters.
                    If chatLog.ReplyMessageID = "4" Then isVotedMessage = True
                Else
                    formatMessage = RemoveHTMLTag(chatLog.Message.Trim, True)
                End If
                ' String.Equals is an ordinal, case-sensitive match on display name, so anyone
                ' sharing the user's exact display name counts as "my" message.
                isMyMessage = chatLog.FromName.Equals(ExClient.Client.Displayname)
                formatMessage = FormatReactMessage(name, content, formatMessage)
            Else
                formatMessage = FormatReactMessage(name, content)
            End If
            Return formatMessage
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Example: name "Ann", message "👍", formatMessage "hello" gives "Ann reacted 👍 to: hello";
    ''' with an empty formatMessage it gives "Ann reacted 👍". A name equal to the user's own display
    ''' name becomes "Me".
    ''' </summary>
    Public Shared Function FormatReactMessage(name As String, message As String, Optional formatMessage As String = "") As String
        Try
            name = IIf(name = ExClient.Client.Displayname, "Me", name)
            If Not String.IsNullOrEmpty(formatMessage) Then
                message = $"{name} reacted {message} to: {formatMessage}"
            Else
                message = $"{name} reacted {message}"
            End If
            Return message
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Sends the user's reaction and updates every place that shows it. The frmViewLog argument
    ''' picks the source of the conversation data: the stored log when it is set, and the chat tab
    ''' otherwise. In the log-viewer path extendArg stays Nothing, so the offline queue at the end
    ''' is skipped.
    ''' </summary>
    Public Shared Sub SendEmojiReactMessage(chatMaster As ChatMaster, frmViewLog As frmViewLog, key As String, messageID As String, msg As String, dt As String, Optional isOtr As Boolean = False)
        Try
            ' Get table group current month year
            Dim messageDate As New Date(1900, 1, 1)
            ' An empty dt, or one that parses to year 1900, falls back to Now, which picks the
            ' current month's table.
            If Not String.IsNullOrEmpty(dt) Then messageDate = ToDateTime(dt)
            If messageDate.Year = 1900 Then messageDate = Now
            Dim monthTable As String = OMLOGDB.CTableName(messageDate)
            ' Send react message
            Dim extendArg As ExtendsChatArgs = Nothing
            Dim isViewLog As Boolean
            Dim isChatRoom As Boolean
            Dim isSeal As Boolean
            Dim remoteServerID As Long
            If frmViewLog IsNot Nothing Then
                isViewLog = True
                ' If the message is not logged, key stays as passed, with isChatRoom False and
                ' remoteServerID 0.
                Dim chatLog As UserLog = OMLOGDB.GetLogMessage(monthTable, 0, messageID, "", False, False, False, 0)
                If chatLog IsNot Nothing Then
                    If chatLog.IsGroupChat.GetValueOrDefault Then
                        key = chatLog.GroupChatKey
                    Else
                        ' For one-to-one chats the key is rebuilt as the bare JID from the
                        ' sender's user ID.
                        key = CreateJID(chatLog.UserID, "om").Bare
                    End If
                    isChatRoom = chatLog.IsChatRoom
                    remoteServerID = chatLog.RemoteServerID
                End If
            Else
                If String.IsNullOrEmpty(key) Then
                    ' An empty key falls back to the chat window's own send key.
                    key = chatMaster._sendKey.Bare
                End If
                extendArg = ICHAT_TABS.GetExtendsArg(chatMaster, key)
                isChatRoom = extendArg.IsChatRoom
                remoteServerID = extendArg.RemoteServerID
                isSeal = extendArg.IsSeal
                ' isOtr can only turn sealing on; it never clears a seal set by the tab.
                If isOtr Then isSeal = isOtr
            End If
            ' The converted Unicode form is used from here on: it is what gets sent, previewed in
            ' the recent list and saved offline.
            If Not String.IsNullOrEmpty(msg) Then msg = ReplaceEmojiSymbolToUnicode(msg)
            Dim reactMessage As String = SendReactMessage(CreateJID(key), messageID, msg, monthTable, isSeal, isChatRoom, remoteServerID, #1/1/1900#, False)
            If isViewLog Then
                frmViewLog.UpdateReactMessage(messageID, reactMessage)
            Else
                ' When CHATLOG_SAVE is False, the result from the send is replaced by a list
                ' rebuilt from the chat window's HTML, with the current user's reaction added at
                ' Now.
                If Not CHATLOG_SAVE Then
                    Dim oldReactMessage As String = chatMaster.GetReactedUsersFromHtml(messageID)
                    reactMessage = chatMaster.BuildReactedUsersInMemory(oldReactMessage, ExClient.Client.Displayname, msg, Now)
                End If
                chatMaster.UpdateReactMessage(extendArg, messageID, reactMessage)
            End If
            ' Add/Change contact in recent list
            SetReactMessageInRecentTab(monthTable, key, messageID, ExClient.Client.Displayname, msg, True)
            'Check user is online
            If extendArg IsNot Nothing AndAlso Not IsValidConnection(extendArg) Then
                If Not extendArg.IsGroupChat AndAlso Not extendArg.IsChatRoom Then
                    ' One-to-one chats use the recipient's user ID and name; group chats and rooms
                    ' pass user ID 0 and the conversation key. The last two arguments here are
                    ' True and "", while the vote path passes False and "VOTED".
                    SaveOfflineMessage(Now, ExClient.Client.UserId, extendArg.ToUser.UserId, extendArg.ToUser.Name.ToString, ExClient.Client.Displayname, messageID, msg, "", monthTable, "", "", False, False, False, False, "", "", "", "", "", 0, "", True, "", "", "", False, "", False, False, "", False, False, True, "")
                Else
                    SaveOfflineMessage(Now, ExClient.Client.UserId, 0, extendArg.Key, ExClient.Client.Displayname, messageID, msg, "", monthTable, "", "", False, False, False, False, "", "", "", "", "", 0, "", True, "", "", "", extendArg.IsChatRoom, "", False, False, "", False, False, True, "")
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Stores the emoji list under "EmojiList" and then raises the change event; if the save
    ''' throws, the event is not raised and the error goes to AppendFile rather than LogData.
    ''' </summary>
    Public Shared Sub SaveReactMessage(reactEmojis As String)
        Try
            OMDB.SaveSettingstoDB("EmojiList", reactEmojis)
            EventHandlers.RaiseCustomizeReactEmojisChanged()
        Catch ex As Exception
            OM.Common.Func.AppendFile(ex)
        End Try
    End Sub
#End Region
#Region "VoteMessage"
    ''' <summary>
    ''' Records the vote locally, then sends it. A server name containing "conference." makes this a
    ''' group message addressed to the room's bare JID, with the user's display name as resource.
    ''' Any other server gets a normal message. Returns the updated voter list from the log, or
    ''' Nothing after an exception.
    ''' </summary>
    Public Shared Function SendVoteMessage([to] As Jid, mid As String, voteMessage As String, Optional tableName As String = "", Optional isChatRoom As Boolean = False, Optional remoteServerID As Long = 0, Optional createdTime As Date = #1/1/1900#, Optional isServerOffline As Boolean = False) As String
        Try
            'Update vote message after save to db
            Dim reactMessage As String = UpdateVoteMessageUsers(mid, voteMessage, ExClient.Client.Displayname, 0, tableName, createdTime)
            Dim m As New Message
            If [to].Server.Contains("conference.") Then
                m.Type = MessageType.GroupMessage
                ' The chatroom attribute is only possible on the group path; for a direct
                ' recipient isChatRoom is ignored.
                If isChatRoom Then
                    m.SetAttribute("chatroom", "1")
                End If
                [to] = New Jid(String.Format("{0}/{1}", [to].Bare, ExClient.Client.Displayname))
            Else
                m.Type = MessageType.Message
            End If
            m.To = [to]
            m.From = ExClient.Client.MyJid
            ' rsid is added only for a positive remote server ID, mtable only when a table is
            ' given, and dt only for dates after 1900, in UTC format.
            If remoteServerID > 0 Then
                m.SetAttribute("remoteserver", "1")
                m.SetAttribute("rsid", remoteServerID)
            End If
            If Not String.IsNullOrEmpty(tableName) Then
                m.SetAttribute("mtable", tableName)
            End If
            If createdTime.Year > 1900 Then m.SetAttribute("dt", createdTime.UTCFormatDate)
            ' Update vote message
            m.SetAttribute("vm", voteMessage)
            ' Event
            m.XEvent = New [Event]
            m.XEvent.Voted = True
            m.XEvent.Id = mid
            ExClient.Client.Send(m)
            Return reactMessage
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Same name resolution and table fallback as UpdateReactMessageUsers, but it writes through
    ''' the vote-specific log update. Returns Nothing after an exception.
    ''' </summary>
    Public Shared Function UpdateVoteMessageUsers(messageID As String, voteMessage As String, Optional displayName As String = "", Optional uID As Long = 0, Optional tableName As String = "", Optional voteDate As Date = #1/1/1900#, Optional saveToDb As Boolean = True) As String
        Try
            If uID > 0 Then
                Dim reactUser As LUser = UserCollection.GetUser(uID)
                If reactUser IsNot Nothing Then
                    displayName = reactUser.Name
                End If
            End If
            ' Get table group current month year
            If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Now)
            Return OMLOGDB.UpdateVoteMessageUsers(tableName, messageID, displayName, voteMessage, voteDate, saveToDb)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Mirrors SendEmojiReactMessage for votes, but with no seal or OTR handling, no emoji
    ''' conversion and no HTML-based rebuild. The voter list from SendVoteMessage is shown in
    ''' whichever window started the vote, and offline entries are tagged "VOTED".
    ''' </summary>
    Public Shared Sub UpdateAndSendVoteMessage(chatMaster As ChatMaster, frmViewLog As frmViewLog, key As String, messageID As String, msg As String, dt As String)
        Try
            ' Get table group current month year
            Dim messageDate As New Date(1900, 1, 1)
            If Not String.IsNullOrEmpty(dt) Then messageDate = ToDateTime(dt)
            If messageDate.Year = 1900 Then messageDate = Now
            Dim monthTable As String = OMLOGDB.CTableName(messageDate)
            ' Send vote message
            Dim extendArg As ExtendsChatArgs = Nothing
            Dim isViewLog As Boolean
            Dim isChatRoom As Boolean
            Dim remoteServerID As Long
            If frmViewLog IsNot Nothing Then
                isViewLog = True
                Dim chatLog As UserLog = OMLOGDB.GetLogMessage(monthTable, 0, messageID, "", False, False, False, 0)
                If chatLog IsNot Nothing Then
                    If chatLog.IsGroupChat.GetValueOrDefault Then
                        key = chatLog.GroupChatKey
                    Else
                        key = CreateJID(chatLog.UserID, "om").Bare
                    End If
                    isChatRoom = chatLog.IsChatRoom
                    remoteServerID = chatLog.RemoteServerID
                End If
            Else
                If String.IsNullOrEmpty(key) Then
                    key = chatMaster._sendKey.Bare
                End If
                extendArg = ICHAT_TABS.GetExtendsArg(chatMaster, key)
                isChatRoom = extendArg.IsChatRoom
                remoteServerID = extendArg.RemoteServerID
            End If

            ' No createdTime is passed, so the 1900 default leaves the dt attribute unset and the
            ' vote date at its default.
            Dim reactMessage As String = SendVoteMessage(CreateJID(key), messageID, msg, monthTable, isChatRoom, remoteServerID)
            If isViewLog Then
                frmViewLog.UpdateVoteMessage(messageID, reactMessage)
            Else
                chatMaster.UpdateVoteMessage(extendArg, messageID, reactMessage)
            End If
            ' Add/Change contact in recent list
            SetVoteMessageInRecentTab(monthTable, key, messageID, ExClient.Client.Displayname, msg, True)
            'Check user is online
            If extendArg IsNot Nothing AndAlso Not IsValidConnection(extendArg) Then
                If Not extendArg.IsGroupChat AndAlso Not extendArg.IsChatRoom Then
                    SaveOfflineMessage(Now, ExClient.Client.UserId, extendArg.ToUser.UserId, extendArg.ToUser.Name.ToString, ExClient.Client.Displayname, messageID, msg, "", monthTable, "", "", False, False, False, False, "", "", "", "", "", 0, "", True, "", "", "", False, "", False, False, "", False, False, False, "VOTED")
                Else
                    SaveOfflineMessage(Now, ExClient.Client.UserId, 0, extendArg.Key, ExClient.Client.Displayname, messageID, msg, "", monthTable, "", "", False, False, False, False, "", "", "", "", "", 0, "", True, "", "", "", extendArg.IsChatRoom, "", False, False, "", False, False, False, "VOTED")
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Works like SetReactMessageInRecentTab, but marks the entry as a reaction-type update through
    ''' isReactMessage. It also forces the entry active whenever the voter is the user.
    ''' </summary>
    Public Shared Function SetVoteMessageInRecentTab(monthTable As String, key As String, messageID As String, name As String, Optional content As String = "", Optional isActive As Boolean = False, Optional isGroupChat As Boolean = False, Optional isChatRoom As Boolean = False) As Boolean
        Try
            Dim isMyMessage As Boolean
            Dim contentM As String = FormatVoteMessage(monthTable, messageID, name, content, isMyMessage)
            ' Example: the user voting on someone else's poll gives isMyMessage False and name
            ' equal to the display name, so the entry is active. Someone else voting on the user's
            ' poll with isActive False leaves it inactive.
            If (Not isActive AndAlso Not isMyMessage) OrElse name = ExClient.Client.Displayname Then
                isActive = True
            End If
            frmUsers.ChangeRecentTabUserGrid(key, isActive, contentM, isGroupChat, isChatRoom, displayName:=name, isReactMessage:=True)
            Return isMyMessage
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Unlike FormatReactMessage, this always runs GetChildReplyMessage on the logged text, without
    ''' checking for files or an empty ReplyMessageID. If the entry is missing, dt and isMyMessage
    ''' are left as the caller passed them.
    ''' </summary>
    Public Shared Function FormatVoteMessage(monthTable As String, messageID As String, name As String, content As String, ByRef isMyMessage As Boolean, Optional ByRef dt As Date = #1/1/1900#) As String
        Try
            Dim chatLog As UserLog = OMLOGDB.GetLogMessage(monthTable, 0, messageID, "", False, False, False, 0)
            Dim formatMessage As String
            If chatLog IsNot Nothing Then
                dt = ConvertDateString(chatLog.CreatedTime)
                formatMessage = GetChildReplyMessage(chatLog.Message, chatLog.ReplyMessageID, False, False, True)
                isMyMessage = chatLog.FromName.Equals(ExClient.Client.Displayname)
                formatMessage = FormatVoteMessage(name, formatMessage)
            Else
                formatMessage = FormatVoteMessage(name, "")
            End If
            Return formatMessage
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Example: "Ann", "Option A" gives "Ann voted ➔ Option A"; the user's own name with an empty
    ''' message gives "Me voted".
    ''' </summary>
    Public Shared Function FormatVoteMessage(name As String, message As String) As String
        Try
            name = IIf(name = ExClient.Client.Displayname, "Me", name)
            If Not String.IsNullOrEmpty(message) Then
                message = $"{name} voted ➔ {message}"
            Else
                message = $"{name} voted"
            End If
            Return message
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Opens a poll form for pollKey, reusing an existing one when possible. If a form for the key
    ''' exists, it is activated (directly, or through its chat window when embedded). Otherwise the
    ''' target comes from xArg or the logged message, and in view mode an existing view-votes form
    ''' may be closed or re-pointed. Failing that, a new form is shown.
    ''' </summary>
    Public Shared Sub OpenPollForm(xArg As ExtendsChatArgs, pollKey As String, Optional isView As Boolean = False, Optional messageID As String = "", Optional messageDate As Date = #1/1/1900#, Optional isFromViewLog As Boolean = False)
        Try
            Dim frmPoll As CreateViewPoll
            ' When DEFAULTVIEW is False an existing form is simply activated. When it is True, the
            ' next branch also handles embedded forms and returns early.
            If (Not DEFAULTVIEW AndAlso CollectionHelper.CheckPollExists(pollKey)) Then
                ' Get form poll
                frmPoll = CollectionHelper.GetPoll(pollKey)
                frmPoll.SetMeActive()
                frmPoll.QuestionFocus()
            Else
                If CollectionHelper.CheckPollExists(pollKey) Then
                    frmPoll = CollectionHelper.GetPoll(pollKey)
                    If frmPoll.TopLevel Then
                        frmPoll.SetMeActive()
                    Else
                        SetActiveChatWindow(pollKey, False)
                    End If
                    frmPoll.QuestionFocus()
                    Return
                End If
                Dim toKey As String
                Dim isChatRoom As Boolean
                ' If xArg is Nothing and the message is not logged, toKey stays Nothing and
                ' isChatRoom False, and the form is built with those values.
                If xArg IsNot Nothing Then
                    toKey = xArg.Key
                    isChatRoom = xArg.IsChatRoom
                Else
                    Dim chatLog As UserLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(messageDate), 0, messageID, "", False, False, False, 0)
                    If chatLog IsNot Nothing Then
                        If chatLog.IsGroupChat.GetValueOrDefault Then
                            toKey = chatLog.GroupChatKey
                        Else
                            toKey = CreateJID(chatLog.UserID, "om").Bare
                        End If
                        isChatRoom = chatLog.IsChatRoom
                    End If
                End If
                ' Close or reuse old instance
                If isView Then
                    ' Only the first view-votes form met is acted on. It is either closed, after
                    ' which a fresh form is created below, or re-pointed to this poll and reused,
                    ' and the method returns.
                    For Each pollKeyS As String In CollectionHelper.GetPollKeys()
                        frmPoll = CollectionHelper.GetPoll(pollKeyS)
                        If frmPoll.IsViewVotes Then
                            ' The form is closed when its hosting does not fit the request: it is
                            ' embedded but the request came from the log viewer, or DEFAULTVIEW is
                            ' on, the request came from a chat, and the form is top-level.
                            If (isFromViewLog AndAlso Not frmPoll.TopLevel) OrElse (DEFAULTVIEW AndAlso Not isFromViewLog AndAlso frmPoll.TopLevel) Then
                                frmPoll.CloseForm(True)
                                Exit For
                            Else
                                ' Edit old instance
                                Dim oldPollKey As String = frmPoll.Key
                                frmPoll.EditValues(pollKey, toKey, isChatRoom, isView, messageID, messageDate)
                                ' DoEvents lets the UI process pending messages between the edit,
                                ' re-registration and activation steps.
                                Application.DoEvents()
                                ' Update key dictionary when edit key
                                ICHAT_TABS.EditDetailScreen(oldPollKey, frmPoll)
                                Application.DoEvents()
                                If frmPoll.TopLevel Then
                                    frmPoll.SetMeActive()
                                    Application.DoEvents()
                                Else
                                    SetActiveChatWindow(pollKey, False)
                                End If
                                Application.DoEvents()
                                frmPoll.QuestionFocus()
                                Return
                            End If
                        End If
                    Next
                End If
                ' Create new instance
                frmPoll = New CreateViewPoll(pollKey, toKey, isChatRoom, isView, messageID, messageDate, isFromViewLog)
                frmMain.ShowDetailScreen(frmPoll, "", "", False, False)
                ' Outside the default view the new form is activated and raised explicitly; in the
                ' default view only ShowDetailScreen places it.
                If Not DEFAULTVIEW Then
                    frmPoll.Activate()
                    frmPoll.BringToFront()
                End If
                frmPoll.QuestionFocus()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
#Region "PinMessage"
    ''' <summary>
    ''' Pins a logged message, or clears the pin, in a chat room. Nothing is sent for non-room
    ''' chats, when not authenticated, or for a peer client. The pin details are serialized to JSON
    ''' and sent as the body of a meta message. With isClear True no lookup is done and pinMessage
    ''' stays Nothing, so the message goes out with no body.
    ''' </summary>
    Public Shared Sub SendPinMessage(cForm As ChatMaster, xArg As ExtendsChatArgs, messageID As String, dt As String, Optional isClear As Boolean = False)
        Try
            Dim pinMessage As String
            If xArg Is Nothing OrElse Not xArg.IsChatRoom OrElse Not ExClient.Client.Authenticated OrElse ExClient.Client.IsPeerClient Then Return
            If Not isClear Then
                Dim messageDate As Date = Now
                If Not String.IsNullOrEmpty(dt) Then
                    messageDate = ToDateTime(dt)
                End If
                ' Get chat log
                Dim chatLog As UserLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(messageDate), 0, messageID, "", False, False, False, 0)
                ' A message missing from that month's log is not pinned.
                If chatLog Is Nothing Then Return
                Dim pinDetail As New PinMessageDetails
                pinDetail.UserID = chatLog.UserID
                pinDetail.DisplayName = chatLog.FromName
                pinDetail.MessageID = messageID
                pinDetail.Message = chatLog.Message
                ' A file with a description becomes "name, description", for example "a.png, cat".
                ' Reply handling below runs later, so a reply's extracted text replaces both.
                If chatLog.IsFile.GetValueOrDefault AndAlso Not String.IsNullOrEmpty(chatLog.FileDescription) Then
                    pinDetail.Message = $"{chatLog.Message}, {chatLog.FileDescription}"
                End If
                If Not String.IsNullOrEmpty(chatLog.ReplyMessageID) Then
                    pinDetail.Message = GetChildReplyMessage(chatLog.Message, chatLog.ReplyMessageID, True, True, False)
                End If
                ' The pin date is messageDate in UTC, which is the parsed dt or Now when dt was
                ' empty.
                pinDetail.MessageDate = TaskActions.StandardDateFormat(messageDate.ToUniversalTime)
                pinMessage = JsonConvert.SerializeObject(pinDetail)
            End If
            Dim m As New Message
            m.Type = MessageType.MetaMessage
            ' Each pin or clear gets a fresh unique ID.
            m.Id = OM.Common.Func.GetUniqueAlphaNumericID
            m.To = xArg.SendKey
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 142)
            ' Always true here because the guard above returns for non-room chats.
            If xArg.IsChatRoom Then
                m.SetAttribute("chatroom", "1")
            End If
            If xArg.RemoteServerID > 0 Then
                m.SetAttribute("rsid", xArg.RemoteServerID)
            End If
            m.Body = pinMessage
            ExClient.Client.Send(m)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the pin locally by passing empty values and True to SetPinMessage; it sends nothing.
    ''' Unlike SendPinMessage it does not require a chat room.
    ''' </summary>
    Public Shared Sub ClearPinMessageInChat(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing OrElse Not ExClient.Client.Authenticated OrElse ExClient.Client.IsPeerClient Then Return
            SetPinMessage(xArg, String.Empty, String.Empty, True)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
End Class
