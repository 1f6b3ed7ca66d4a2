' Builds and sends the chat window's special outgoing messages: buzz, call summaries, seal,
' acknowledgement and edits. It also holds the shared Send path that most of them feed into. Each
' sender creates a Message, takes its Type from the chat's ExtendsChatArgs, tags it with a marker
' attribute such as "buzz", "call", "seal" or "ack", and hands it to Send. Send cleans the body,
' gives it a fresh Id, records it through OutgoingMessage, adds chat-room and @-mention attributes
' and passes it to the client. SendEditMessage and SendNotes repeat these steps themselves, and
' GetSendToKey picks the recipient for all of them.
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.client
Imports OM.OMDB.DTO

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Buzz Specific"
    ''' <summary>
    ''' Sends only when the global ENABLE_BUZZ switch is on and the current chat's args have
    ''' _SendBuzz set. The "buzz" attribute makes Send leave the user's draft in txtSend.
    ''' StartSendBuzzTimer runs only after Send returns.
    ''' </summary>
    Public Sub SendBuzzMessage()
        Try
            If Not Modcommon.ENABLE_BUZZ Then Return
            Dim argExtends = GetExtendsArg()
            If argExtends._SendBuzz Then
                ' Called before building the message, as in every sender here except
                ' SendEditMessage and Send itself.
                CheckNewMessageExists()
                Dim messageBuzz As New Message()
                messageBuzz.Type = argExtends.MessageType
                messageBuzz.Body = "BUZZ!"
                messageBuzz.SetAttribute("buzz", "1")
                Send(messageBuzz, False, argExtends)
                StartSendBuzzTimer()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Posts at most one call summary per chat args. Set duration to append elapsed time,
    ''' missedcall to switch the text to "Missed call from", and callCancelledUser to add a
    ''' "canceller" attribute.
    ''' </summary>
    Public Sub SendVoiceVideocallMessage(Optional duration As Boolean = False, Optional sname As String = "", Optional missedcall As Boolean = False, Optional callCancelledUser As String = "")
        Try
            Dim argExtends = GetExtendsArg()
            If argExtends Is Nothing OrElse argExtends.Iscallmsg Then Return
            ' Only the participant recorded as Vsender gets past this check. For group chats,
            ' _duration is set below, so a second call for the same group stops here.
            If Not argExtends.Vsender.Equals(sname) OrElse argExtends._duration Then Return

            Dim vmesg As New Message()
            vmesg.Type = argExtends.MessageType
            If Not String.IsNullOrEmpty(callCancelledUser) Then
                vmesg.SetAttribute("canceller", callCancelledUser)
            End If

            Dim callId As String = Func.GetUniqueAlphaNumericID()
            CheckNewMessageExists()
            argExtends.CallEndTime = Now.ToLocalTime()
            Dim dur As TimeSpan
            ' A start year of 1900 or earlier counts as never set. dur then stays a zero TimeSpan
            ' and duration is forced off, so no time suffix is shown.
            If argExtends.CallStartTime.Year > 1900 Then
                dur = argExtends.CallEndTime.Subtract(argExtends.CallStartTime)
            Else
                duration = False
            End If

            ' Whole minutes and the Seconds component are formatted. For example, 3 min 7 s gives
            ' "03:07", and 1 h 3 min 7 s gives "63:07".
            Dim ts As String = Format(CInt(Math.Floor(dur.TotalMinutes)), "00")
            Dim tss As String = Format(dur.Seconds, "00")
            DisplayDateHeader(argExtends.Key, Now, False, False)

            vmesg.Id = callId
            ' The earlier check already required Vsender to equal sname, so both branches name the
            ' same person; only the group branch also sets _duration. Example: sname "Ann",
            ' duration True and 3 min 7 s give "Call from Ann (03:07)", with "Call from" passed
            ' through ChangeLanguageForText.
            If argExtends.IsGroupChat Then
                argExtends._duration = True
                If missedcall Then
                    vmesg.Body = Modcommon.ChangeLanguageForText("Missed call from") + " " + argExtends.Vsender
                Else
                    If Not duration Then
                        vmesg.Body = Modcommon.ChangeLanguageForText("Call from") + " " + argExtends.Vsender
                    Else
                        vmesg.Body = Modcommon.ChangeLanguageForText("Call from") + " " + argExtends.Vsender + " (" + ts + ":" + tss + ")"
                    End If
                End If
            Else
                If missedcall Then
                    vmesg.Body = Modcommon.ChangeLanguageForText("Missed call from") + " " + sname
                Else
                    If Not duration Then
                        vmesg.Body = Modcommon.ChangeLanguageForText("Call from") + " " + sname
                    Else
                        vmesg.Body = Modcommon.ChangeLanguageForText("Call from") + " " + sname + " (" + ts + ":" + tss + ")"
                    End If
                End If
            End If
            vmesg.SetAttribute("call", "1")
            ' Iscallmsg is set before sending so any repeat is rejected by the guard at the top.
            ' The "call" attribute keeps Send from clearing the draft.
            argExtends.Iscallmsg = True
            Send(vmesg, False, argExtends)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The body is the given content, marked "seal". Send drops it when the content is empty or
    ''' whitespace, and clears the input box because it is neither a buzz nor a call.
    ''' </summary>
    Public Sub SendSealMessage(content As String)
        Try
            CheckNewMessageExists()
            Dim argExtends = GetExtendsArg()
            Dim sealMessage As New Message()
            sealMessage.Type = argExtends.MessageType
            sealMessage.Body = content
            sealMessage.SetAttribute("seal", "1")
            Send(sealMessage, False, argExtends)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the caller's args instead of the current chat's, so Send routes the acknowledgement
    ''' through GetSendToKey(xArg) to that chat.
    ''' </summary>
    Public Sub SendAcknowledgementMessage(xArg As ExtendsChatArgs, content As String)
        Try
            CheckNewMessageExists()
            Dim ackMessage As New Message()
            ackMessage.Type = xArg.MessageType
            ackMessage.Body = content
            ackMessage.SetAttribute("ack", "1")
            Send(ackMessage, False, xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a replacement whose XReplace.Id points at the original message, calling the client
    ''' directly instead of Send. It therefore gets no new Id, no OutgoingMessage record, no unread
    ''' tracking and no @-mention attributes. Empty msgg is handled separately: the file flag comes
    ''' from the log database and an admin attribute may be added.
    ''' </summary>
    Public Sub SendEditMessage(msgg As String, msgid As String, Optional isTableMessage As Boolean = False, Optional uLog As UserLog = Nothing, Optional tableName As String = "")
        Try
            Dim argExtends = GetExtendsArg()
            Dim messageId = msgid
            Dim rmessageid = String.Empty

            ' A reply id is taken only when there is new text and the chat has a pending
            ' _replyMessage.
            If Not String.IsNullOrEmpty(msgg) Then
                If Not String.IsNullOrEmpty(argExtends._replyMessage) Then
                    rmessageid = StringHelper.GetReplyMessageID(argExtends._replyMessage)
                End If
            End If

            Dim isFilePresent As Boolean = argExtends.IsEditFile
            ' With empty text, the file flag comes from today's log table. One-to-one chats are
            ' looked up by user number, group chats and rooms by group key, and the "c_" prefix is
            ' removed from msgid first.
            If String.IsNullOrEmpty(msgg) Then
                Dim userNumber As Short
                Dim groupKey As String
                If Not argExtends.IsGroupChat AndAlso Not argExtends.IsChatRoom Then
                    userNumber = CShort(Modcommon.UserID(argExtends.Key))
                Else
                    groupKey = argExtends.Key
                End If

                isFilePresent = Modcommon.OMLOGDB.IsFileMessage(Modcommon.OMLOGDB.CTableName(Now), msgid.Replace("c_", ""), CLng(userNumber), groupKey, CLng(ExClient.Client().UserId))
            End If

            ' Ids containing an underscore are reduced to their second segment; for example,
            ' "c_abc123" becomes "abc123".
            If msgid.IndexOf("_") > -1 Then messageId = msgid.Split("_"c)(1)
            If Not String.IsNullOrEmpty(msgg) Then
                msgg = StringHelper.ReplaceAmpLT(msgg)
                msgg = StringHelper.ReplaceAmpGT(msgg)
                If Modcommon.CONVERT_TO_NETWORK_PATH Then
                    msgg = Pathing.ConvertUNCPath(msgg)
                End If
            End If

            Dim msg As New Message()
            msg.Type = argExtends.MessageType

            msg.To = GetSendToKey(argExtends)
            msg.XReplace = New MessageReplace
            msg.XReplace.Id = messageId
            msg.Body = msgg
            If isFilePresent Then msg.SetAttribute("file", "1")
            ' The admin attribute is added only for empty-text edits, and only when the user has
            ' manager rights in this chat.
            If String.IsNullOrEmpty(msgg) Then
                If Modcommon.HaveManagerRightsForAll(argExtends) Then msg.SetAttribute("admin", 1)
            End If

            If Not String.IsNullOrEmpty(rmessageid) Then
                argExtends._replyMessage = StringHelper.ReplaceHtmlEmojiToSymbol(argExtends._replyMessage)
                Dim messagedetails As JsonMessageDetails
                Dim isMesage As String = String.Empty
                Dim isFileId As String = String.Empty

                ' A quoted file is recognised by the OpenReceivedFile or OpenOrDownloadFile
                ' handlers in the reply markup. Its details come from the log record, which is
                ' loaded by messageId when no uLog was passed. That record's first UsersMessages
                ' entry, ReplyMessageID and FileID feed the reply, and parsing the markup is the
                ' fallback when nothing is found.
                If (argExtends._replyMessage.Contains("window.external.OpenReceivedFile") OrElse argExtends._replyMessage.Contains("window.external.OpenOrDownloadFile")) Then
                    If uLog Is Nothing Then
                        uLog = Modcommon.OMLOGDB.GetReplyMessage(CLng(ExClient.Client().UserId), messageId)
                    End If

                    If uLog IsNot Nothing Then
                        Dim message = Modcommon.JsonToObject(Of JsonMessage)(uLog.Message)
                        If message IsNot Nothing Then
                            messagedetails = message.UsersMessages(0)
                            isMesage = uLog.ReplyMessageID
                            isFileId = message.FileID
                        End If
                    End If
                    If messagedetails Is Nothing Then messagedetails = StringHelper.GetReplyMessageDetails(argExtends._replyMessage, isMesage, isFileId)
                Else
                    messagedetails = StringHelper.GetReplyMessageDetails(argExtends._replyMessage, isMesage, isFileId)
                End If

                ' Emoji were turned into symbols before parsing above and are turned back into
                ' images here.
                argExtends._replyMessage = Modcommon.ReplaceEmojiSymbolToImage(argExtends._replyMessage)

                If messagedetails.IsDriveFile Is Nothing Then messagedetails.IsDriveFile = String.Empty
                ' Replaces the body with reply JSON that wraps the new text around the quoted
                ' name, date, text (with <br> changed to newlines), file and drive flags. The
                ' "rid" attribute carries isMesage.
                msg.Body = StringHelper.GetReplyJsonMessage(msgg, messagedetails.Displayname, messagedetails.Date, messagedetails.Message.Replace("<br>", vbNewLine), messagedetails.IsFile, isFileId, messagedetails.FileHash, "", False, "", messagedetails.ChildMessage, messagedetails.IsDriveFile.Equals("1"), Func.CBitToBoolean(messagedetails.IsQuoteSelect), messagedetails.CreatedName)
                msg.SetAttribute("rid", isMesage)
            End If

            If argExtends.IsChatRoom Then
                msg.SetAttribute("chatroom", "1")
                If argExtends.IsRemoteServer Then
                    msg.SetAttribute("remoteserver", "1")
                    msg.SetAttribute("rsid", argExtends.RemoteServerID)
                End If
            End If

            If isTableMessage Then
                msg.SetAttribute("ishtml", "1")
            End If

            ' Same acknowledgement handling as Send: the attribute is added and the mode is
            ' toggled through ToggleAcknowledgementMessage.
            If argExtends.IsActiveAcknowledgement Then
                msg.SetAttribute("ack", "1")
                ToggleAcknowledgementMessage(argExtends)
            End If

            If Not String.IsNullOrEmpty(tableName) Then msg.SetAttribute("mtable", tableName)

            ExClient.Client().Send(msg)
            ScrollToBottom(argExtends, False, False)
            ' Cleared after sending so the next edit does not inherit the file flag.
            argExtends.IsEditFile = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the args' own SendKey when present and otherwise the shared _sendKey field. A
    ''' mismatch between the two is only logged, and an exception also falls back to _sendKey.
    ''' </summary>
    Private Function GetSendToKey(xArg As ExtendsChatArgs) As Jid
        Try
            If xArg IsNot Nothing AndAlso xArg.SendKey IsNot Nothing Then
                ' Prefer the originating chat's key to avoid cross-chat routing.
                If _sendKey IsNot Nothing AndAlso Not xArg.SendKey.Bare.Equals(_sendKey.Bare, StringComparison.OrdinalIgnoreCase) Then
                    Func.LogData(String.Format("GetSendToKey: active tab changed while sending. Routing to originating chat '{0}' instead of active chat '{1}'.", xArg.SendKey.Bare, _sendKey.Bare))
                End If

                Return xArg.SendKey
            End If
        Catch ex As Exception
            Func.LogData("GetSendToKey", ex)
        End Try

        Return _sendKey
    End Function

    ''' <summary>
    ''' xChatArg takes priority over the current chat's args, and with neither nothing is sent. The
    ''' recipient is resolved once, before any other work, and reused at the end.
    ''' </summary>
    Public Overridable Sub Send(msg As Message, Optional isTableMessage As Boolean = False, Optional xChatArg As ExtendsChatArgs = Nothing)
        Dim StrMessage As String = String.Empty
        Dim extArg = If(xChatArg, GetExtendsArg())

        If extArg Is Nothing Then
            Return
        End If

        Dim sendToKey As Jid = GetSendToKey(extArg)

        Try
            ' Buzz and call messages are generated by the program, so the user's typed draft is
            ' kept; any other message clears txtSend.
            If Not msg.HasAttribute("buzz") AndAlso Not msg.HasAttribute("call") Then
                txtSend.Text = String.Empty
            End If

            ' Lets the form handle pending window messages, such as repainting the cleared box,
            ' before sending continues.
            Application.DoEvents()
            StrMessage = msg.Body.Trim()

            If StrMessage Is Nothing Then
                Return
            End If

            ' A failure in this block is logged as "Send2" and the next block still runs. For
            ' example, a Nothing body leaves StrMessage empty, so the message is dropped there.
            StrMessage = StringHelper.ReplaceAmpLT(StrMessage)
            StrMessage = StringHelper.ReplaceAmpGT(StrMessage)
            If Modcommon.CONVERT_TO_NETWORK_PATH Then
                StrMessage = Pathing.ConvertUNCPath(StrMessage)
            End If
        Catch ex As Exception
            Func.LogData("Send2", ex)
        End Try

        Try
            ' Empty or whitespace-only text is never sent; for example, "   " trims to nothing and
            ' returns here.
            If StrMessage Is Nothing OrElse String.IsNullOrEmpty(StrMessage.Trim()) Then
                Return
            End If

            ExClient.Client().IsActive = True
            msg.To = sendToKey
            msg.Body = StrMessage
            ' Each send gets a new unique Id, overwriting any Id the caller set, such as the
            ' callId from SendVoiceVideocallMessage.
            msg.Id = Func.GetUniqueAlphaNumericID()

            If extArg.IsActiveAcknowledgement Then
                msg.SetAttribute("ack", "1")
                ToggleAcknowledgementMessage(extArg)
            End If

            ' Only Chat and GroupChat messages without "ack" are added to the unread list.
            If extArg.MessageType = MessageType.Chat OrElse extArg.MessageType = MessageType.GroupChat Then
                If Not msg.HasAttribute("ack") Then
                    AddUnReadMessageID(extArg, msg.Id, False)
                End If
            End If

            ' Subject messages are not recorded through OutgoingMessage; all other types are
            ' recorded before their namespaces are cleared.
            If extArg.MessageType <> MessageType.Subject Then
                OutgoingMessage(extArg, msg, False)
            End If

            msg.Namespace = String.Empty

            If msg.FirstChild IsNot Nothing Then
                msg.FirstChild.Namespace = String.Empty
            End If

            If extArg.IsChatRoom Then
                msg.SetAttribute("chatroom", "1")

                If extArg.IsRemoteServer Then
                    msg.SetAttribute("remoteserver", "1")
                    msg.SetAttribute("rsid", extArg.RemoteServerID)
                End If
            End If

            ' In rooms and group chats, @-mentions become an "atnotification" attribute holding
            ' user ids, plus the room title. One-to-one chats skip this step.
            If extArg.IsChatRoom OrElse extArg.IsGroupChat Then
                Dim atnotifyids = Pathing.GetUserIdsFromAtName(StrMessage)
                If Not String.IsNullOrEmpty(atnotifyids) Then
                    msg.SetAttribute("atnotification", atnotifyids)
                    msg.SetAttribute("croomname", extArg.ChatRoomTitle)
                End If
            End If

            ' To is set again right before sending, so the recipient resolved at the start goes
            ' out whatever the steps above did to msg.
            If sendToKey IsNot Nothing Then
                msg.To = sendToKey
            End If

            ExClient.Client().Send(msg)
            ' The search state is cleared only after the client accepts the message without
            ' throwing.
            extArg.ClearSearchMessage()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same steps as Send but with required args. The body is not trimmed before
    ''' cleaning (only the empty check trims), and the search state is not cleared afterwards.
    ''' </summary>
    Public Overridable Sub SendNotes(msg As Message, xArg As ExtendsChatArgs)
        Dim strMessage As String = String.Empty
        Dim sendToKey As Jid = GetSendToKey(xArg)

        Try
            If Not msg.HasAttribute("buzz") AndAlso Not msg.HasAttribute("call") Then
                txtSend.Text = String.Empty
            End If

            Application.DoEvents()
            strMessage = msg.Body

            If strMessage Is Nothing Then
                Return
            End If

            strMessage = StringHelper.ReplaceAmpLT(strMessage)
            strMessage = StringHelper.ReplaceAmpGT(strMessage)
            If Modcommon.CONVERT_TO_NETWORK_PATH Then
                strMessage = Pathing.ConvertUNCPath(strMessage)
            End If
        Catch ex As Exception
            Func.LogData("Send2", ex)
        End Try

        Try
            If strMessage Is Nothing OrElse String.IsNullOrEmpty(strMessage.Trim()) Then
                Return
            End If

            ExClient.Client().IsActive = True
            msg.To = sendToKey
            msg.Body = strMessage
            msg.Id = Func.GetUniqueAlphaNumericID()

            If xArg.IsActiveAcknowledgement Then
                msg.SetAttribute("ack", "1")
                ToggleAcknowledgementMessage(xArg)
            End If

            If xArg.MessageType = MessageType.Chat OrElse xArg.MessageType = MessageType.GroupChat Then
                If Not msg.HasAttribute("ack") Then
                    AddUnReadMessageID(xArg, msg.Id, False)
                End If
            End If

            If xArg.MessageType <> MessageType.Subject Then
                OutgoingMessage(xArg, msg, False)
            End If

            msg.Namespace = String.Empty

            If msg.FirstChild IsNot Nothing Then
                msg.FirstChild.Namespace = String.Empty
            End If

            If xArg.IsChatRoom Then
                msg.SetAttribute("chatroom", "1")

                If xArg.IsRemoteServer Then
                    msg.SetAttribute("remoteserver", "1")
                    msg.SetAttribute("rsid", xArg.RemoteServerID)
                End If
            End If

            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Dim atnotifyids = Pathing.GetUserIdsFromAtName(strMessage)
                If Not String.IsNullOrEmpty(atnotifyids) Then
                    msg.SetAttribute("atnotification", atnotifyids)
                    msg.SetAttribute("croomname", xArg.ChatRoomTitle)
                End If
            End If

            If sendToKey IsNot Nothing Then
                msg.To = sendToKey
            End If

            ExClient.Client().Send(msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records the message against the current chat's args, passing isOtherDevice through
    ''' unchanged.
    ''' </summary>
    Public Sub OutgoingMessage(msg As Message, Optional isOtherDevice As Boolean = False)
        OutgoingMessage(GetExtendsArg(), msg, isOtherDevice)
    End Sub

End Class
