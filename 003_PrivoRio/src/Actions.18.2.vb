' Handles user actions on chat messages: emoji reactions, poll votes, pinning and copying a file
' to the clipboard. Reaction and vote sends follow one path. They pick a log table from the
' message date, find the conversation key either from the stored log row (view-log window) or from
' the open chat tab, send a protocol message through ExClient.Client, and refresh the window and
' recent-tab entry. When the tab's connection is not valid, they also store an offline copy. Pin
' actions serialize a PinMessageDetails built from the log row to JSON and send it as a headline
' message.
Imports System.Collections.Specialized
Imports System.IO
Imports Newtonsoft.Json
Imports OM
Imports OM.Packet
Imports OM.OMDB
Imports OM.Common.Modcommon
Imports OM.Common
Imports OM.Client

Partial Friend NotInheritable Class Actions

#Region "Emoji Message"

    ''' <summary>
    ''' Sends the current user's emoji reaction for messageID and updates whichever window started
    ''' it: frmViewLog when it is not Nothing, otherwise the chat tab for key. dt is the original
    ''' message time and selects the log table that holds the message.
    ''' </summary>
    Public Shared Sub SendEmojiReactMessage(chatMaster As ChatMaster,
                                          frmViewLog As frmViewLog, key As String,
                                          messageID As String, msg As String, dt As String, Optional isOtr As Boolean = False)
        Try
            ' 1 Jan 1900 is the "no date" sentinel used throughout this class. If dt is empty, or
            ' the converted date still has year 1900, the current time is used, so the current
            ' month's table is searched.
            Dim msgTime As Date = #1/1/1900#
            If Not String.IsNullOrEmpty(dt) Then
                msgTime = OM.Common.Modcommon.ToDateTime(dt)
            End If
            If msgTime.Year = 1900 Then
                msgTime = Now
            End If
            Dim monthTable As String = OMLOGDB.CTableName(msgTime)
            Dim tabArgs As ExtendsChatArgs = Nothing
            Dim isViewLog As Boolean
            Dim ischatRoom As Boolean
            Dim isSeal As Boolean
            Dim remoteServerID As Long

            ' In the view-log path the key, chat-room flag and remote server come from the stored
            ' log row. If that row is not found, key stays as passed in and the flags stay
            ' False/0.
            If Not frmViewLog Is Nothing Then
                isViewLog = True
                Dim log As DTO.UserLog = OMLOGDB.GetLogMessage(monthTable, 0, messageID)
                If Not log Is Nothing Then

                    If log.IsGroupChat Then
                        key = log.GroupChatKey
                    Else
                        ' One-to-one logs have no group key, so a bare JID is built from the
                        ' sender's numeric user ID.
                        key = CreateJID(CStr(log.UserID), "om").Bare
                    End If

                    ischatRoom = log.IsChatRoom
                    remoteServerID = log.RemoteServerID
                End If
            Else
                ' An empty key means the chat master's current send target.
                If String.IsNullOrEmpty(key) Then
                    key = chatMaster._sendKey.Bare
                End If
                tabArgs = ICHAT_TABS.GetExtendsArg(chatMaster, key)
                ischatRoom = tabArgs.IsChatRoom
                remoteServerID = tabArgs.RemoteServerID
                isSeal = tabArgs.IsSeal
                ' isOtr can only force sealing on; when it is False the tab's own IsSeal value is
                ' kept.
                If isOtr Then
                    isSeal = isOtr
                End If
            End If
            ' Emoji symbols are converted to Unicode before sending, so the packet, the stored
            ' reaction and the recent-tab text all carry the same form.
            If Not String.IsNullOrEmpty(msg) Then
                msg = ReplaceEmojiSymbolToUnicode(msg)
            End If
            ' SendReactMessage returns the updated reacted-users string that is then shown in the
            ' window.
            Dim reactedUsers As String = SendReactMessage(CreateJID(key), messageID, msg, monthTable, isSeal, ischatRoom, remoteServerID)

            If isViewLog Then
                frmViewLog.UpdateReactMessage(messageID, reactedUsers)
            Else
                ' When chat logs are not saved there is no stored list to rely on, so the list is
                ' rebuilt from the reactions already in the chat HTML plus this new reaction at
                ' the current time.
                If Not CHATLOG_SAVE Then
                    Dim existingReactedUsers As String = chatMaster.GetReactedUsersFromHtml(messageID)
                    reactedUsers = chatMaster.BuildReactedUsersInMemory(existingReactedUsers, ExClient.Client.Displayname, msg, Now)
                End If
                chatMaster.UpdateReactMessage(tabArgs, messageID, reactedUsers)
            End If

            ' The recent-tab entry is marked active and shows the reaction under the user's own
            ' display name.
            SetReactMessageInRecentTab(monthTable, key, messageID, ExClient.Client.Displayname, msg, True)

            ' Offline storage only applies to the chat-tab path, because tabArgs stays Nothing
            ' when called from the view log. It is only used when the tab's connection is not
            ' valid.
            If Not tabArgs Is Nothing AndAlso Not IsValidConnection(tabArgs) Then
                ' One-to-one chats store the recipient's user ID and name. Group chats and chat
                ' rooms store recipient ID 0 and the tab key. The trailing arguments True, "" mark
                ' the row as a reaction, unlike the vote path.
                If Not tabArgs.IsGroupChat AndAlso Not tabArgs.IsChatRoom Then
                    SaveOfflineMessage(Now, ExClient.Client.UserId, tabArgs.ToUser.UserId, tabArgs.ToUser.Name.ToString,
                                       ExClient.Client.Displayname, messageID, msg, "", monthTable, "", "",
                                       False, False, False, False, "", "", "", "", "", 0, "", True, "", "", "",
                                       False, "", False, False, "", False, False, True, "")
                Else
                    SaveOfflineMessage(Now, ExClient.Client.UserId, 0, tabArgs.Key,
                                       ExClient.Client.Displayname, messageID, msg, "", monthTable, "", "",
                                       False, False, False, False, "", "", "", "", "", 0, "", True, "", "", "",
                                       tabArgs.IsChatRoom, "", False, False, "", False, False, True, "")
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Reply Message"

    ''' <summary>
    ''' To save react emoji list in db
    ''' </summary>
    ''' <param name="reactEmojis">json</param>
    ''' <remarks></remarks>
    Public Shared Sub SaveReactMessage(reactEmojis As String)
        ' Persists the JSON under the "EmojiList" setting first, then raises the change event so
        ' listeners read the saved value.
        Try
            OMDB.SaveSettingstoDB("EmojiList", reactEmojis)
            EventHandlers.RaiseCustomizeReactEmojisChanged()
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

#End Region

#Region "Poll Message"
    ''' <summary>
    ''' Records the user's vote locally, then sends it as a message whose XEvent has Voted set and
    ''' Id set to the poll message ID. Returns the reacted-users string from the local update. If an
    ''' exception is caught, it returns Nothing.
    ''' </summary>
    Public Shared Function SendVoteMessage([to] As Packet.Jid, mid As String, voteMessage As String, Optional tableName As String = "",
                                        Optional isChatRoom As Boolean = False, Optional remoteServerID As Long = 0,
                                        Optional createdTime As Date = #1/1/1900#, Optional isServerOffline As Boolean = False) As String
        Try
            ' The local vote list is updated before the packet is built, so the window can show
            ' the vote without waiting for a server echo.
            Dim reactedUsers As String = UpdateVoteMessageUsers(mid, voteMessage, ExClient.Client.Displayname,,
                                                                   tableName, createdTime)

            Dim msg As New protocol.client.Message
            ' A server name containing "conference." is treated as a room. The message becomes
            ' groupchat and is addressed to the occupant JID bare/displayname, so a bare room JID
            ' gains the sender's display name as resource.
            If [to].Server.Contains("conference.") Then

                msg.Type = protocol.client.MessageType.groupchat
                If isChatRoom Then
                    msg.SetAttribute("chatroom", "1")
                End If
                [to] = New Packet.Jid(String.Format("{0}/{1}", [to].Bare, ExClient.Client.Displayname))

            Else
                msg.Type = protocol.client.MessageType.chat
            End If
            msg.To = [to]
            msg.From = ExClient.Client.MyJid
            ' A remote server is flagged with both "remoteserver" and its numeric "rsid"; with an
            ' ID of 0 neither attribute is sent.
            If remoteServerID > 0 Then
                msg.SetAttribute("remoteserver", "1")
                msg.SetAttribute("rsid", remoteServerID)
            End If

            If Not String.IsNullOrEmpty(tableName) Then
                msg.SetAttribute("mtable", tableName)
            End If

            ' With the default 1900 sentinel the "dt" attribute is left out.
            ' UpdateAndSendVoteMessage does not pass createdTime, so its votes never carry "dt".
            If createdTime.Year > 1900 Then
                msg.SetAttribute("dt", StringHelper.UTCFormatDate(createdTime))
            End If
            msg.SetAttribute("vm", voteMessage)
            msg.XEvent = New protocol.x.Event
            msg.XEvent.Voted = True
            msg.XEvent.Id = mid

            ExClient.Client.Send(msg)

            Return reactedUsers
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Resolves the voter name and log table, then delegates to OMLOGDB.UpdateVoteMessageUsers and
    ''' returns its users string. saveToDb is passed through to that call.
    ''' </summary>
    Public Shared Function UpdateVoteMessageUsers(messageID As String, voteMessage As String, Optional displayName As String = "",
                                        Optional uID As Long = 0, Optional tableName As String = "", Optional voteDate As Date = #1/1/1900#,
                                        Optional saveToDb As Boolean = True) As String
        Try
            ' A positive uID overrides displayName with the known user's name. An unknown ID keeps
            ' the name that was passed.
            If uID > 0 Then
                Dim uu As LUser = UserCollection.GetUser(CInt(uID))
                If uu IsNot Nothing Then
                    displayName = uu.Name
                End If
            End If

            ' Without a table name, the current time's table is used, which only finds messages
            ' logged in that same period.
            If String.IsNullOrEmpty(tableName) Then
                tableName = OMLOGDB.CTableName(Now)
            End If

            Return OMLOGDB.UpdateVoteMessageUsers(tableName, messageID, displayName, voteMessage, voteDate, saveToDb)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Vote counterpart of SendEmojiReactMessage with the same window and key resolution. It has no
    ''' seal/OTR handling and does no emoji conversion.
    ''' </summary>
    Public Shared Sub UpdateAndSendVoteMessage(chatMaster As ChatMaster,
                                          frmViewLog As frmViewLog, key As String,
                                          messageID As String, msg As String, dt As String)
        Try
            Dim msgTime As Date = #1/1/1900#
            If Not String.IsNullOrEmpty(dt) Then
                msgTime = OM.Common.Modcommon.ToDateTime(dt)
            End If
            If msgTime.Year = 1900 Then
                msgTime = Now
            End If
            Dim monthTable As String = OMLOGDB.CTableName(msgTime)
            Dim tabArgs As ExtendsChatArgs = Nothing
            Dim isViewLog As Boolean
            Dim ischatRoom As Boolean
            Dim remoteServerID As Long
            If Not frmViewLog Is Nothing Then
                isViewLog = True
                Dim log As DTO.UserLog = OMLOGDB.GetLogMessage(monthTable, 0, messageID)
                If Not log Is Nothing Then

                    If log.IsGroupChat Then
                        key = log.GroupChatKey
                    Else
                        key = CreateJID(CStr(log.UserID), "om").Bare
                    End If

                    ischatRoom = log.IsChatRoom
                    remoteServerID = log.RemoteServerID
                End If
            Else
                If String.IsNullOrEmpty(key) Then
                    key = chatMaster._sendKey.Bare
                End If
                tabArgs = ICHAT_TABS.GetExtendsArg(chatMaster, key)
                ischatRoom = tabArgs.IsChatRoom
                remoteServerID = tabArgs.RemoteServerID
            End If
            ' Sends the vote and takes back the updated voter list used to refresh the poll
            ' message in the window.
            Dim reactedUsers As String = SendVoteMessage(CreateJID(key), messageID, msg, monthTable, ischatRoom, remoteServerID)
            If isViewLog Then
                frmViewLog.UpdateVoteMessage(messageID, reactedUsers)
            Else
                chatMaster.UpdateVoteMessage(tabArgs, messageID, reactedUsers)
            End If
            SetVoteMessageInRecentTab(monthTable, key, messageID, ExClient.Client.Displayname, msg, True)
            ' As with reactions, an offline copy is stored only from the chat-tab path when the
            ' connection is not valid. Here the trailing arguments False, "VOTED" mark the row as
            ' a vote.
            If Not tabArgs Is Nothing AndAlso Not IsValidConnection(tabArgs) Then
                If Not tabArgs.IsGroupChat AndAlso Not tabArgs.IsChatRoom Then
                    SaveOfflineMessage(Now, ExClient.Client.UserId, tabArgs.ToUser.UserId, tabArgs.ToUser.Name.ToString,
                                       ExClient.Client.Displayname, messageID, msg, "", monthTable, "", "",
                                       False, False, False, False, "", "", "", "", "", 0, "", True, "", "", "",
                                       False, "", False, False, "", False, False, False, "VOTED")
                Else
                    SaveOfflineMessage(Now, ExClient.Client.UserId, 0, tabArgs.Key,
                                       ExClient.Client.Displayname, messageID, msg, "", monthTable, "", "",
                                       False, False, False, False, "", "", "", "", "", 0, "", True, "", "", "",
                                       tabArgs.IsChatRoom, "", False, False, "", False, False, False, "VOTED")
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' To set vote message on recent tab
    ''' </summary>
    ''' <param name="monthTable">message dated monthtable</param>
    ''' <param name="key">user key</param>
    ''' <param name="messageID">Message id</param>
    ''' <param name="name">Display name</param>
    ''' <param name="content">Message content</param>
    ''' <param name="isActive">Whether the recent tab entry is marked active</param>
    ''' <param name="isGroupChat">In group chat</param>
    ''' <param name="isChatRoom">In chat room</param>
    ''' <returns>True if the voted message is my own message</returns>
    ''' <remarks></remarks>
    Public Shared Function SetVoteMessageInRecentTab(monthTable As String, key As String, messageID As String,
                                                        name As String, Optional content As String = "",
                                                        Optional isActive As Boolean = False,
                                                        Optional isGroupChat As Boolean = False,
                                                        Optional isChatRoom As Boolean = False) As Boolean
        ' Builds the tooltip text for the vote and pushes it to the recent-tab grid for key.
        Try
            Dim isMyMessage As Boolean
            Dim tooltip As String = FormatVoteMessage(monthTable, messageID, name, content, isMyMessage)

            ' AndAlso binds tighter than OrElse, so this reads (not active and not my message) or
            ' voter is me. Example: isActive False, someone else voting on someone else's message
            ' gives True. The same voter on my own message leaves it False.
            If Not isActive AndAlso Not isMyMessage OrElse name = ExClient.Client.Displayname Then
                isActive = True
            End If
            frmUsers.ChangeRecentTabUserGrid(key, isActive, tooltip, isGroupChat, isChatRoom)
            Return isMyMessage
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Looks up the voted message to build "&lt;voter&gt; voted ➔ &lt;text&gt;". Through ByRef it
    ''' reports whether the message was sent by the current user and the message's creation date. If
    ''' the log row is missing, it returns only "&lt;voter&gt; voted" and leaves isMyMessage and dt
    ''' unchanged.
    ''' </summary>
    Public Shared Function FormatVoteMessage(monthTable As String, messageID As String, name As String,
                            content As String, ByRef isMyMessage As Boolean, Optional ByRef dt As Date = #1/1/1900#) As String
        Try
            Dim log As DTO.UserLog = OMLOGDB.GetLogMessage(monthTable, 0, messageID)
            Dim message As String
            If Not log Is Nothing Then
                dt = OM.Common.Modcommon.ConvertDateString(log.CreatedTime)
                message = HtmlHelper.GetChildReplyMessage(log.Message, log.ReplyMessageID, False, False, True)
                ' Ownership is decided by comparing the log's sender name with the current display
                ' name, not by user ID.
                isMyMessage = log.FromName.Equals(ExClient.Client.Displayname)
                message = FormatVoteMessage(name, message)
            Else
                message = FormatVoteMessage(name, "")
            End If
            Return message
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Example: the current user voting on "Lunch?" gives "Me voted ➔ Lunch?". Another user with an
    ''' empty message gives "&lt;name&gt; voted". If an exception is caught, it returns Nothing.
    ''' </summary>
    Public Shared Function FormatVoteMessage(name As String, message As String) As String
        Try
            name = IIf(name = ExClient.Client.Displayname, "Me", name)
            If Not String.IsNullOrEmpty(message) Then
                message = String.Format("{0} voted ➔ {1}", name, message)
            Else
                message = String.Format("{0} voted", name)
            End If
            Return message
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Opens or reuses a CreateViewPoll form identified by pollKey. When DEFAULTVIEW is off, an
    ''' existing form is only brought forward and focused. Otherwise an existing form is activated
    ''' either as its own window or through its chat window.
    ''' </summary>
    Public Shared Sub OpenPollForm(xArg As ExtendsChatArgs, pollKey As String, Optional isView As Boolean = False, Optional messageID As String = "", Optional messageDate As Date = #1/1/1900#, Optional isFromViewLog As Boolean = False)
        Try
            If Not DEFAULTVIEW AndAlso CollectionHelper.CheckPollExists(pollKey) Then
                Dim pollChatForm As CreateViewPoll = CollectionHelper.GetPoll(pollKey)
                pollChatForm.SetMeActive()
                pollChatForm.QuestionFocus()
            Else
                If CollectionHelper.CheckPollExists(pollKey) Then
                    Dim pollChatForm As CreateViewPoll = CollectionHelper.GetPoll(pollKey)
                    If pollChatForm.TopLevel Then
                        pollChatForm.SetMeActive()
                    Else
                        SetActiveChatWindow(pollKey, False)
                    End If
                    pollChatForm.QuestionFocus()
                    Exit Sub
                Else
                    Dim targetKey As String
                    Dim isChatRoom As Boolean
                    ' The target conversation comes from xArg when given, otherwise from the log
                    ' row found through messageDate's table. If neither yields one, targetKey is
                    ' Nothing when the form is built.
                    If xArg IsNot Nothing Then
                        targetKey = xArg.Key
                        isChatRoom = xArg.IsChatRoom
                    Else
                        Dim log As DTO.UserLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(messageDate), 0, messageID)
                        If Not log Is Nothing Then
                            If log.IsGroupChat Then
                                targetKey = log.GroupChatKey
                            Else
                                targetKey = CreateJID(CStr(log.UserID), "om").Bare
                            End If
                            isChatRoom = log.IsChatRoom
                        End If
                    End If
                    ' In view mode the first form that is already showing votes is retargeted and
                    ' reused instead of opening a new one.
                    If isView Then
                        For Each key In CollectionHelper.GetPollKeys
                            Dim pollChatForm As CreateViewPoll = CollectionHelper.GetPoll(key)
                            If pollChatForm.IsViewVotes Then
                                ' A reusable form whose placement does not match the caller
                                ' (embedded while coming from the view log, or top-level in
                                ' default view from a chat) is closed. The loop then exits and a
                                ' fresh form is created below.
                                If isFromViewLog AndAlso Not pollChatForm.TopLevel OrElse DEFAULTVIEW AndAlso Not isFromViewLog AndAlso pollChatForm.TopLevel Then
                                    pollChatForm.CloseForm(True)
                                    Exit For
                                End If
                                Dim frmKey As String = pollChatForm.Key
                                ' Retargeting and re-registering the detail screen are separated
                                ' by DoEvents, so pending UI messages are processed between each
                                ' step.
                                pollChatForm.EditValues(pollKey, targetKey, isChatRoom, isView, messageID, messageDate)
                                Application.DoEvents()
                                ICHAT_TABS.EditDetailScreen(frmKey, pollChatForm)
                                Application.DoEvents()
                                If pollChatForm.TopLevel Then
                                    pollChatForm.SetMeActive()
                                    Application.DoEvents()
                                Else
                                    SetActiveChatWindow(pollKey, False)
                                End If

                                Application.DoEvents()
                                pollChatForm.QuestionFocus()
                                Exit Sub
                            End If
                        Next

                    End If
                    ' No existing form could be used, so a new one is shown as a detail screen. It
                    ' is only explicitly activated and brought to front when DEFAULTVIEW is off.
                    Dim newPoll As New CreateViewPoll(pollKey, targetKey, isChatRoom, isView, messageID, messageDate, isFromViewLog)
                    frmMain.ShowDetailScreen(newPoll)
                    If DEFAULTVIEW = False Then
                        newPoll.Activate()
                        newPoll.BringToFront()
                    End If
                    newPoll.QuestionFocus()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Pin "

    ''' <summary>
    ''' Sends the pin for a chat-room message as a headline client command (cmd PinMessage). Nothing
    ''' is sent outside chat rooms, when unauthenticated, or for a peer client.
    ''' </summary>
    Public Shared Sub SendPinMessage(cForm As ChatMaster, xArg As ExtendsChatArgs, messageID As String,
                                     dt As String, Optional isClear As Boolean = False)
        Try
            If xArg Is Nothing OrElse Not xArg.IsChatRoom OrElse Not ExClient.Client.Authenticated OrElse
                ExClient.Client.IsPeerClient Then Exit Sub

            Dim json As String

            ' When isClear is True json is never assigned, so the message goes out with a Nothing
            ' body.
            If Not isClear Then
                Dim uDate As Date = Now
                If Not String.IsNullOrEmpty(dt) Then
                    uDate = OM.Common.Modcommon.ToDateTime(dt)
                End If

                Dim log As DTO.UserLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(uDate), 0, messageID)
                ' A pin needs the stored log row; if the message is not in the table chosen from
                ' dt, nothing is sent.
                If log Is Nothing Then Exit Sub

                Dim pin As New DTO.PinMessageDetails
                pin.UserID = log.UserID
                pin.DisplayName = log.FromName
                pin.MessageID = messageID
                pin.Message = log.Message

                ' File messages get their description appended, e.g. "report.pdf, final draft".
                If log.IsFile AndAlso Not String.IsNullOrEmpty(log.FileDescription) Then
                    pin.Message = String.Format("{0}, {1}", log.Message, log.FileDescription)
                End If

                ' A reply's text replaces any file form, so replies never keep the appended
                ' description.
                If Not String.IsNullOrEmpty(log.ReplyMessageID) Then
                    pin.Message = HtmlHelper.GetChildReplyMessage(log.Message, log.ReplyMessageID, True, True, False)
                End If

                ' The pin date is sent in UTC in the standard task date format, so receivers in
                ' other time zones see the same instant.
                pin.MessageDate = Plugin.TaskActions.StandardDateFormat(uDate.ToUniversalTime)

                json = JsonConvert.SerializeObject(pin)
            End If

            Dim message As New protocol.client.Message

            'Set message type and id...
            message.Type = protocol.client.MessageType.headline
            ' Each command gets a fresh alphanumeric ID rather than the pinned message's ID.
            message.Id = GetUniqueAlphaNumericID()

            'Set message destination
            message.To = xArg.SendKey

            message.SetAttribute("mt", MessageType.client)
            message.SetAttribute("cmd", ClientCommandType.PinMessage)
            If xArg.IsChatRoom Then
                message.SetAttribute("chatroom", "1")
            End If
            If xArg.RemoteServerID > 0 Then
                message.SetAttribute("rsid", xArg.RemoteServerID)
            End If

            'Set message body with script content
            message.Body = json

            ExClient.Client.Send(message)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the pin by calling SetPinMessage with isClear, which stores and sends an empty pin.
    ''' </summary>
    Public Shared Sub ClearPinMessageInChat(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing OrElse Not ExClient.Client.Authenticated OrElse ExClient.Client.IsPeerClient Then Exit Sub
            SetPinMessage(xArg, String.Empty, String.Empty, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pins or clears a message for the conversation in xArg. It stores the JSON against the
    ''' conversation's user ID, then shows it in the open chat form and sends cmd Pin with chatroom
    ''' "0".
    ''' </summary>
    Public Shared Sub SetPinMessage(xArg As ExtendsChatArgs, messageID As String, dt As String, Optional isClear As Boolean = False)
        Try
            If xArg Is Nothing OrElse Not ExClient.Client.Authenticated OrElse ExClient.Client.IsPeerClient Then Exit Sub

            Dim json As String
            If Not isClear Then
                Dim uDate As Date = Now
                If Not String.IsNullOrEmpty(dt) Then
                    uDate = OM.Common.Modcommon.ToDateTime(dt)
                End If

                Dim log As DTO.UserLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(uDate), 0, messageID)
                If log Is Nothing Then Exit Sub

                Dim pin As New DTO.PinMessageDetails

                pin.UserID = log.UserID
                pin.DisplayName = log.FromName
                pin.MessageID = messageID
                pin.Message = log.Message

                ' For files with no message text the file name is used, then any description is
                ' appended. Example: message "", file "a.pdf", description "v2" gives "a.pdf, v2".
                If log.IsFile Then
                    If String.IsNullOrEmpty(log.Message) Then
                        If Not String.IsNullOrEmpty(log.FileName) Then
                            pin.Message = log.FileName
                        End If
                    End If
                    If Not String.IsNullOrEmpty(log.FileDescription) Then
                        pin.Message = String.Format("{0}, {1}", pin.Message, log.FileDescription)
                    End If
                End If

                ' Reply text again overrides the file-based text built above.
                If Not String.IsNullOrEmpty(log.ReplyMessageID) Then
                    pin.Message = HtmlHelper.GetChildReplyMessage(log.Message, log.ReplyMessageID, True, True, False)
                End If

                pin.MessageDate = Plugin.TaskActions.StandardDateFormat(uDate.ToUniversalTime)

                json = JsonConvert.SerializeObject(pin)
            End If

            ' The database is updated before the open-form check, so the pin (or Nothing when
            ' clearing) is saved even if no chat form is open.
            OMDB.UpdatePinMessage(UserID(xArg.Key), json)

            Dim message As New protocol.client.Message

            'Set message type and id...
            message.Type = protocol.client.MessageType.headline
            message.Id = GetUniqueAlphaNumericID()

            'Set message destination
            message.To = xArg.SendKey

            ' From is set to the current user's key so the receiver can file the pin under this
            ' conversation.
            message.From = User.UserServices.GetCurrentUser.JKey

            message.SetAttribute("mt", MessageType.client)
            message.SetAttribute("cmd", ClientCommandType.Pin)
            message.SetAttribute("chatroom", "0")

            If xArg.RemoteServerID > 0 Then
                message.SetAttribute("rsid", xArg.RemoteServerID)
            End If

            'Set message body with script content
            message.Body = json

            ' The message is displayed and sent only when a chat form for the key is open.
            ' Otherwise only the database changes.
            If ICHAT_TABS.IsChatFormExsits(xArg.Key) Then
                Dim tabArgs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(My.Forms.ChatMaster, xArg.Key)
                Dim tabForm As ChatForm = ICHAT_TABS.GetChatForm(xArg.Key)

                tabForm.DisplayPinMessage(xArg, json, True)

                ExClient.Client.Send(message)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies an incoming pin: the body is stored under the sender's bare JID, and if that chat
    ''' form is open it is redrawn with the tab's arguments.
    ''' </summary>
    Private Shared Sub ProcessPinMessage(msg As protocol.client.Message)
        Try
            Dim uChat As String = msg.From.Bare

            OMDB.UpdateChatRoomPinMessage(uChat, msg.Body)
            If ICHAT_TABS.IsChatFormExsits(msg.From.Bare) Then
                Dim tabArgs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(My.Forms.ChatMaster, uChat)

                ICHAT_TABS.GetChatForm(uChat).DisplayPinMessage(tabArgs, msg.Body)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Copies the file behind a file URI to the clipboard as a file drop list and shows a localized
    ''' "File Copied" notice through the page script "showjustnotify". Returns True only when the
    ''' local file exists and no exception occurs.
    ''' </summary>
    Public Shared Function CopyFileToClipboard(wBrowser As WebBrowser, fPath As String) As Boolean
        Try
            Dim localpath As String = OM.Common.Func.ConvertFileUriToLocalPath(fPath)
            If File.Exists(localpath) Then

                Dim files As New StringCollection
                files.Add(localpath)
                Clipboard.SetFileDropList(files)

                ' The notice is raised through the page's script, so it only appears if the loaded
                ' document defines that function.
                wBrowser.Document.InvokeScript("showjustnotify", New String() {ChangeLanguageForText("File Copied")})
                Return True
            End If
        Catch
            'Ignore error
        End Try
        ' Reached when the file is missing or any step threw, since the catch block discards the
        ' error.
        Return False
    End Function

End Class
