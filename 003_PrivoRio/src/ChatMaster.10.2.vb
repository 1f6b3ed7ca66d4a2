' Builds the chat window's outgoing messages (buzz, call summary, seal, acknowledgement, edit and
' plain text) and hands them to the client connection. Each builder reads the per-chat
' ExtendsChatArgs and calls CheckNewMessageExists before it builds. All except edits then go
' through Send, which cleans the body, gives it a fresh id, echoes it locally and routes it
' through GetSendToKey. Edits skip Send and call ExClient.Client.Send directly. Shared state
' includes the compose box txtSend, the active-tab key _sendKey and flags on the chat args that
' are flipped as messages are sent.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Threading
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports NAudio
Imports NAudio.Wave
Imports System.Web
Imports System.Web.UI
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.IO.Path
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Xml.XPath
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.OMDB.DTO
Imports System.Data.Entity
Imports OM.DragDrop
Imports OM.Common
Imports OM.Packet.Objects
Imports PrivoRio.Pages
Imports File = OM.Packet.protocol.client.File
Imports Message = OM.Packet.protocol.client.Message

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Buzz"

    ''' <summary>
    ''' Sends only when the feature switch is on and the current chat's _SendBuzz flag is set. The
    ''' buzz attribute set below also stops Send from clearing the compose box.
    ''' </summary>
    Public Sub SendBuzzMessage()
        Try
            If Not ENABLE_BUZZ Then Return

            Dim xChatArgs = GetExtendsArg()
            If xChatArgs._SendBuzz Then
                CheckNewMessageExists()

                Dim msg As New Message
                msg.Type = xChatArgs.MessageType
                msg.Body = "BUZZ!"
                msg.SetAttribute("buzz", "1")

                Send(msg, False, xChatArgs)

                'Start the timer to prevent duplicate buzz form this user
                StartSendBuzzTimer()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Voice Video Call Message"

    ''' <summary>
    ''' Posts at most one call summary per chat: it stops when Iscallmsg is already set, when sname
    ''' differs from Vsender, or when _duration is set. Because of the sname check, the group and
    ''' one-to-one branches below end up showing the same name.
    ''' </summary>
    Public Sub SendVoiceVideocallMessage(Optional duration As Boolean = False, Optional sname As String = "", Optional ByVal missedcall As Boolean = False, Optional callCancelledUser As String = "")
        Try
            Dim xChatArgs = GetExtendsArg()
            If xChatArgs Is Nothing OrElse xChatArgs.Iscallmsg Then Return
            If Not xChatArgs.Vsender.Equals(sname) OrElse xChatArgs._duration Then Return

            Dim msg As New Message
            msg.Type = xChatArgs.MessageType

            If Not String.IsNullOrEmpty(callCancelledUser) Then
                msg.SetAttribute("canceller", callCancelledUser)
            End If

            Dim uid As String = GetUniqueAlphaNumericID()
            CheckNewMessageExists()

            'Call Duration
            xChatArgs.CallEndTime = Now.ToLocalTime()
            Dim span As TimeSpan
            ' A start time in year 1900 or earlier counts as never set. The span then stays zero
            ' and duration is forced off, so no "(mm:ss)" suffix is added even if the caller asked
            ' for one.
            If xChatArgs.CallStartTime.Year > 1900 Then
                span = xChatArgs.CallEndTime.Subtract(xChatArgs.CallStartTime)
            Else
                duration = False
            End If
            ' Whole minutes (hours included) and the Seconds component of the span, e.g. 125 seconds
            ' gives "02" and "05", shown as "(02:05)".
            Dim scexpired As String = Format(CInt(Math.Floor(span.TotalMinutes)), "00")
            Dim sccount As String = Format(span.Seconds, "00")
            ' The date header is shown before the message is sent, so the summary appears under
            ' the current day.
            DisplayDateHeader(xChatArgs.Key, Now, False, False)

            ' Send overwrites this id with a fresh one, so the id set here never reaches the wire.
            msg.Id = uid
            If xChatArgs.IsGroupChat Then
                ' In group chats _duration is set before sending, which makes the guard above
                ' reject later call summaries for this chat while it stays set.
                xChatArgs._duration = True
                If missedcall Then
                    msg.Body = ChangeLanguageForText("Missed call from") & " " & xChatArgs.Vsender
                Else
                    If Not duration Then
                        msg.Body = ChangeLanguageForText("Call from") & " " & xChatArgs.Vsender
                    Else
                        msg.Body = ChangeLanguageForText("Call from") & " " & xChatArgs.Vsender & " (" & scexpired & ":" & sccount & ")"
                    End If
                End If
            Else

                If missedcall Then
                    msg.Body = ChangeLanguageForText("Missed call from") & " " & sname
                Else
                    If Not duration Then
                        msg.Body = ChangeLanguageForText("Call from") & " " & sname
                    Else
                        msg.Body = ChangeLanguageForText("Call from") & " " & sname & " (" & scexpired & ":" & sccount & ")"
                    End If
                End If
            End If

            ' The call attribute keeps Send from clearing whatever the user has typed in the
            ' compose box.
            msg.SetAttribute("call", "1")

            ' The flag is set before Send runs, so a failed send still blocks a second summary
            ' through the guard at the top.
            xChatArgs.Iscallmsg = True
            Send(msg, False, xChatArgs)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Seal Message"

    ''' <summary>
    ''' Wraps the given text as a seal-marked message and sends it through Send, which trims,
    ''' escapes and assigns the id. CheckNewMessageExists runs before the chat args are read.
    ''' </summary>
    Public Sub SendSealMessage(ByVal content As String)
        Try
            CheckNewMessageExists()
            Dim xChatArgs = GetExtendsArg()
            Dim msg As New Message
            msg.Type = xChatArgs.MessageType
            msg.Body = content
            msg.SetAttribute("seal", "1")
            Send(msg, False, xChatArgs)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Acknowledgement Message"

    ''' <summary>
    ''' Uses the caller's chat args instead of the active chat's, so Send and GetSendToKey route the
    ''' acknowledgement to that chat.
    ''' </summary>
    Public Sub SendAcknowledgementMessage(xArg As ExtendsChatArgs, ByVal content As String)
        Try
            CheckNewMessageExists()

            Dim msg As New Message
            msg.Type = xArg.MessageType
            msg.Body = content
            msg.SetAttribute("ack", "1")

            Send(msg, False, xArg)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Send Edit Message"

    ''' <summary>
    ''' Sends a replacement for an existing message: XReplace.Id carries the target id, and the new
    ''' text goes in the body. The message goes straight to the client, so unlike Send it gets no
    ''' new id, no local echo, no unread tracking and no compose-box clearing.
    ''' </summary>
    Public Sub SendEditMessage(ByVal msgg As String, ByVal msgid As String, Optional isTableMessage As Boolean = False,
                               Optional uLog As UserLog = Nothing, Optional tableName As String = "")
        Try
            Dim xArg = GetExtendsArg()

            Dim uniqueid As String = msgid
            Dim replyMsgId As String = String.Empty
            'Replay Message detection
            If Not String.IsNullOrEmpty(msgg) AndAlso Not String.IsNullOrEmpty(xArg._replyMessage) Then
                replyMsgId = StringHelper.GetReplyMessageID(xArg._replyMessage)
            End If

            Dim isfile As Boolean = xArg.IsEditFile

            ' With empty text, the file flag comes from today's log table instead of IsEditFile.
            ' One-to-one chats pass the peer's user id; groups and rooms pass the chat key, and
            ' the other value keeps its default. The "c_" prefix is removed before the lookup.
            If String.IsNullOrEmpty(msgg) Then

                Dim chatUserId As Short
                Dim groupKey As String
                If Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom Then
                    chatUserId = CShort(UserID(xArg.Key))
                Else
                    groupKey = xArg.Key
                End If

                isfile = OMLOGDB.IsFileMessage(OMLOGDB.CTableName(Now), msgid.Replace("c_", ""), chatUserId, groupKey, ExClient.Client.UserId)
            End If

            ' Keeps the segment after the first underscore, e.g. "c_ab12" gives "ab12"; an id
            ' without an underscore is used as it is.
            If msgid.IndexOf("_") > -1 Then
                uniqueid = msgid.Split(CChar("_"))(1)
            End If

            ' Uses the same escaping and optional UNC conversion as Send, so edited text is
            ' encoded like new text.
            If Not String.IsNullOrEmpty(msgg) Then
                msgg = StringHelper.ReplaceAmpLT(msgg)
                msgg = StringHelper.ReplaceAmpGT(msgg)
                If CONVERT_TO_NETWORK_PATH Then
                    msgg = ConvertUNCPath(msgg)
                End If
            End If

            Dim msg As New Message
            msg.Type = xArg.MessageType
            msg.To = GetSendToKey(xArg)
            msg.XReplace = New advanced.MessageReplace
            msg.XReplace.Id = uniqueid
            msg.Body = msgg

            If isfile Then msg.SetAttribute("file", "1")

            ' The admin attribute is added only for empty text sent by a user with manager rights
            ' over the chat.
            If String.IsNullOrEmpty(msgg) AndAlso HaveManagerRightsForAll(xArg) Then
                msg.SetAttribute("admin", 1)
            End If

            If Not String.IsNullOrEmpty(replyMsgId) Then

                ' Emoji HTML is turned into symbols before the reply HTML is parsed, and back into
                ' images afterwards. The parsing below therefore works on the symbol form.
                xArg._replyMessage = StringHelper.ReplaceHtmlEmojiToSymbol(xArg._replyMessage)

                Dim replyDetails As JsonMessageDetails
                Dim replyRid As String
                Dim fileId As String
                ' When the quoted message is a file link, its details come from the stored log
                ' entry: the passed uLog, or one fetched by this message's id. Otherwise they are
                ' parsed from the reply HTML.
                If xArg._replyMessage.Contains("window.external.OpenReceivedFile") OrElse
                    xArg._replyMessage.Contains("window.external.OpenOrDownloadFile") Then

                    If uLog Is Nothing Then
                        uLog = OMLOGDB.GetReplyMessage(ExClient.Client.UserId, uniqueid)
                    End If

                    If uLog IsNot Nothing Then
                        Dim replyJson = JsonToObject(Of JsonMessage)(uLog.Message)
                        If replyJson IsNot Nothing Then
                            replyDetails = replyJson.UsersMessages(0)
                            replyRid = uLog.ReplyMessageID
                            fileId = replyJson.FileID
                        End If
                    End If
                Else
                    replyDetails = StringHelper.GetReplyMessageDetails(xArg._replyMessage, replyRid, fileId)
                End If

                xArg._replyMessage = ReplaceEmojiSymbolToImage(xArg._replyMessage)

                If replyDetails IsNot Nothing Then

                ' A missing IsDriveFile becomes an empty string so the Equals("1") call below
                ' cannot fail on Nothing.
                If replyDetails.IsDriveFile Is Nothing Then
                    replyDetails.IsDriveFile = String.Empty
                End If

                ' The body becomes a JSON reply payload that wraps the new text with the quoted
                ' author, date and text. In the quoted text, "<br>" tags become newlines.
                msg.Body = StringHelper.GetReplyJsonMessage(msgg, replyDetails.Displayname, replyDetails.Date,
                                                            replyDetails.Message.Replace("<br>", Environment.NewLine), replyDetails.IsFile,
                                                            fileId, replyDetails.FileHash, "", False, "", replyDetails.ChildMessage,
                                                            replyDetails.IsDriveFile.Equals("1"), Func.CBitToBoolean(replyDetails.IsQuoteSelect), replyDetails.CreatedName)


                msg.SetAttribute("rid", replyRid)
                End If
            End If

            If xArg.IsChatRoom Then
                msg.SetAttribute("chatroom", "1")
                If xArg.IsRemoteServer Then
                    msg.SetAttribute("remoteserver", "1")
                    msg.SetAttribute("rsid", xArg.RemoteServerID)
                End If
            End If

            If isTableMessage Then
                msg.SetAttribute("ishtml", "1")
            End If

            ' The acknowledgement state is used here: the attribute is added and the chat's toggle
            ' is flipped, as in Send.
            If xArg.IsActiveAcknowledgement Then
                msg.SetAttribute("ack", "1")
                ToggleAcknowledgementMessage(xArg)
            End If

            If Not String.IsNullOrEmpty(tableName) Then
                msg.SetAttribute("mtable", tableName)
            End If

            ' After the direct send, the view scrolls down and IsEditFile is reset so the next
            ' edit does not inherit the file flag.
            ExClient.Client.Send(msg)
            ScrollToBottom(xArg, False, False)
            xArg.IsEditFile = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Send Message Logic"

    ''' <summary>
    ''' Prefers the key of the chat where the send started and falls back to the active tab's
    ''' _sendKey when the args or their key are missing, or on any error. Keys are compared by Bare
    ''' id, ignoring case.
    ''' </summary>
    Private Function GetSendToKey(xArg As ExtendsChatArgs) As Jid
        Try
            If xArg IsNot Nothing AndAlso xArg.SendKey IsNot Nothing Then
                ' If the user switched the active tab between "Send" firing and this 
                ' method running, _sendKey has already been updated to the new tab. 
                ' Send via xArg.SendKey (the chat where the send was initiated), 
                ' and log the mismatch for support visibility.
                If _sendKey IsNot Nothing AndAlso Not xArg.SendKey.Bare.Equals(_sendKey.Bare, StringComparison.OrdinalIgnoreCase) Then
                    LogData($"GetSendToKey: active tab changed while sending. Routing to originating chat '{xArg.SendKey.Bare}' instead of active chat '{_sendKey.Bare}'.")
                End If
                Return xArg.SendKey
            End If
        Catch ex As Exception
            LogData("GetSendToKey", ex)
        End Try

        Return _sendKey
    End Function

    ''' <summary>
    ''' The chat args and recipient are fixed before Application.DoEvents runs, because pending UI
    ''' events such as a tab switch could change the active chat while the message is being
    ''' prepared.
    ''' </summary>
    Public Overridable Sub Send(ByVal msg As Message, Optional ByVal isTableMessage As Boolean = False,
                  Optional xChatArg As ExtendsChatArgs = Nothing)
        Dim content As String = String.Empty

        Dim xArg = If(xChatArg IsNot Nothing, xChatArg, GetExtendsArg())
        If xArg Is Nothing Then Return
        Dim sendToKey = GetSendToKey(xArg)

        Try
            ' Buzz and call messages are not typed by the user, so the compose box is left as it
            ' is for them.
            If Not msg.HasAttribute("buzz") AndAlso Not msg.HasAttribute("call") Then
                txtSend.Text = String.Empty
            End If

            Application.DoEvents()
            ' A Nothing body throws here. The catch logs it and content stays empty, so the second
            ' block returns without sending.
            content = msg.Body.Trim()

            If content Is Nothing Then
                Return
            Else

                content = StringHelper.ReplaceAmpLT(content)
                content = StringHelper.ReplaceAmpGT(content)

                If CONVERT_TO_NETWORK_PATH Then
                    content = ConvertUNCPath(content)
                End If
            End If
        Catch ex As Exception
            LogData("Send2", ex)
        End Try
        Try

            ' Empty or whitespace-only content is dropped silently.
            If content Is Nothing OrElse String.IsNullOrEmpty(content.Trim()) Then
                Return
            End If

            ExClient.Client.IsActive = True
            msg.To = sendToKey
            msg.Body = content
            ' Every outgoing message gets a fresh id here, replacing any id the caller set.
            msg.Id = GetUniqueAlphaNumericID()
            If xArg.IsActiveAcknowledgement Then
                msg.SetAttribute("ack", "1")
                ToggleAcknowledgementMessage(xArg)
            End If
            ' Chat and groupchat messages are tracked as unread ids, except acknowledgement
            ' messages.
            If xArg.MessageType = MessageType.chat OrElse xArg.MessageType = MessageType.groupchat Then

                If Not msg.HasAttribute("ack") Then
                    AddUnReadMessageID(xArg, msg.Id, False)
                End If
            End If
            ' Messages of type normal are not echoed into the local chat view.
            If xArg.MessageType <> MessageType.normal Then
                OutgoingMessage(xArg, msg, False)
            End If

            ' The message and its first child have their namespace cleared before sending.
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

            ' In rooms and groups, @-mentions in the text become a list of user ids, sent along
            ' with the room title.
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Dim xuserids = GetUserIdsFromAtName(content)
                If Not String.IsNullOrEmpty(xuserids) Then
                    msg.SetAttribute("atnotification", xuserids)
                    msg.SetAttribute("croomname", xArg.ChatRoomTitle)
                End If
            End If


            ' The recipient is set again right before sending so it matches the key resolved at
            ' entry.
            If sendToKey IsNot Nothing Then
                msg.To = sendToKey
            End If

            ExClient.Client.Send(msg)

            ' The chat's search state is cleared only after a send that did not throw.
            xArg.ClearSearchMessage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as Send for a given chat, except that the body is not trimmed before escaping and
    ''' the search state is not cleared.
    ''' </summary>
    Public Overridable Sub SendNotes(ByVal msg As Message, ByVal xArg As ExtendsChatArgs)
        Dim content As String = String.Empty

        Dim sendToKey = GetSendToKey(xArg)

        Try
            If Not msg.HasAttribute("buzz") AndAlso Not msg.HasAttribute("call") Then
                txtSend.Text = String.Empty
            End If

            Application.DoEvents()
            content = msg.Body

            If content Is Nothing Then
                Return
            Else

                content = StringHelper.ReplaceAmpLT(content)
                content = StringHelper.ReplaceAmpGT(content)

                If CONVERT_TO_NETWORK_PATH Then
                    content = ConvertUNCPath(content)
                End If
            End If
        Catch ex As Exception
            LogData("Send2", ex)
        End Try
        Try

            If content Is Nothing OrElse String.IsNullOrEmpty(content.Trim()) Then
                Return
            End If

            ExClient.Client.IsActive = True
            msg.To = sendToKey
            msg.Body = content
            msg.Id = GetUniqueAlphaNumericID()
            If xArg.IsActiveAcknowledgement Then
                msg.SetAttribute("ack", "1")
                ToggleAcknowledgementMessage(xArg)
            End If
            If xArg.MessageType = MessageType.chat OrElse xArg.MessageType = MessageType.groupchat Then

                If Not msg.HasAttribute("ack") Then
                    AddUnReadMessageID(xArg, msg.Id, False)
                End If
            End If
            If xArg.MessageType <> MessageType.normal Then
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
                Dim xuserids = GetUserIdsFromAtName(content)
                If Not String.IsNullOrEmpty(xuserids) Then
                    msg.SetAttribute("atnotification", xuserids)
                    msg.SetAttribute("croomname", xArg.ChatRoomTitle)
                End If
            End If


            If sendToKey IsNot Nothing Then
                msg.To = sendToKey
            End If

            ExClient.Client.Send(msg)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the local echo against the active chat's args.
    ''' </summary>
    Public Sub OutgoingMessage(ByVal msg As Message, Optional isOtherDevice As Boolean = False)
        OutgoingMessage(GetExtendsArg(), msg, isOtherDevice)
    End Sub

#End Region

End Class
