Imports Newtonsoft.Json
Imports OM.ChatCommands
Imports OM.Client
Imports OM.Common
Imports OM.DragDrop
Imports OM.OMDB
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.User
Imports System.ComponentModel
Imports System.IO
Imports System.Threading

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Outgoing Message"

    ''' <summary>
    ''' Shows a message sent from this account, whether from this client or from another device
    ''' (isOtherDevice), and logs it. A group chat (MessageType.MultiChat) gets a group bubble and
    ''' is logged by key. A one-to-one chat gets delivery bullets and is logged against the contact;
    ''' when the client is not authenticated, it is also stored as an offline message.
    ''' </summary>
    Private Sub OutgoingMessage(xArg As ExtendsChatArgs, msg As Message, Optional isOtherDevice As Boolean = False)
        ' Default bullet for every branch. The one-to-one branch swaps it for a delivery-state
        ' image when isRidFile holds.
        Dim acknowledgeBullet As String = HtmlHelper.GetBulletImage("", "read")
        xArg.ChatTime = Now
        ' Called right after ChatTime is set to Now, so this check uses the current time and not
        ' the "dt" date read further down.
        Dim islast As Boolean = IsLastUser(xArg, ExClient.Client().Displayname, xArg.ChatTime)
        Dim chatMessage As String = msg.Body
        Dim dispTime As String = String.Empty
        Dim isCall As Boolean = False

        Dim replyMessage As String = String.Empty
        Dim replyMessageHdn As String = String.Empty
        Dim rid As String = String.Empty
        Dim isForwarded As Boolean

        Dim isRidFile As Boolean = True
        Dim files As String = String.Empty
        Dim ackBulletImage As String = String.Empty
        Dim fdescription As String
        Dim ack As Boolean

        Dim textFontFamily As String
        Dim textFontStyleBold As Boolean
        Dim fntSizes As String

        ' A "notify" attribute turns the message into an API notification. It is drawn with
        ' ApiNotification.GetNotificationMessage instead of a normal bubble, and its names are
        ' linked through ConvertNameToLink.
        Dim isNotification As Boolean = msg.HasAttribute("notify")
        Dim notificationTitle As String = String.Empty
        Dim notificationColor As String = String.Empty
        Dim otrEnabled As Boolean = True

        Try
#Region "Check notify attribute (Api)"

            If isNotification Then
                notificationTitle = msg.GetAttribute("apititle")
                notificationColor = msg.GetAttribute("color")

                If msg.HasAttribute("otr") Then
                    ' otrEnabled ends up True only when "otr" is exactly "0"; "1", any other
                    ' value, or a missing attribute give False. Only otrEnabled notifications are
                    ' logged below, and Not otrEnabled is passed to the notification HTML.
                    ' Example: otr="1" gives False, so the notification is shown but never saved.
                    otrEnabled = msg.GetAttribute("otr").Equals("0")
                Else
                    otrEnabled = False
                End If

                ' A missing colour becomes an empty string so later string use does not meet
                ' Nothing. A missing title falls back to this account's display name.
                If notificationColor Is Nothing Then notificationColor = String.Empty
                If String.IsNullOrEmpty(notificationTitle) Then notificationTitle = ExClient.Client().Displayname
            End If

#End Region

            If msg.HasAttribute("files") Then files = msg.GetAttribute("files")

            If msg.HasAttribute("fdescription") Then
                fdescription = msg.GetAttribute("fdescription")
            End If


            ' ack is True only for the exact value "1". isRidFile still holds its initial True
            ' here, so the "s-inactive" image is the one chosen.
            If msg.HasAttribute("ack") Then
                ack = msg.GetAttribute("ack").Equals("1")
                ackBulletImage = Modcommon.ICHAT_DESIGN.GetAcknowledgementBulletImage(IIf(Not isRidFile, "s-active", "s-inactive"))
            End If

#Region "Reply Message"

            If msg.HasAttribute("rid") Then
                rid = msg.GetAttribute("rid")
                Dim jm As JsonMessage = Nothing
                ' The reply HTML is built from the quoted message with side "S". jm starts as
                ' Nothing; if the call leaves it set, its Message replaces the body shown further
                ' down.
                replyMessage = HtmlHelper.GetReplyMessage(xArg, jm, msg.Body, Modcommon.UserID(xArg.Key),
                                                              xArg.Key, rid, xArg.Gcolor, "",
                                                              Me, Nothing, "S", files,
                                                              msg.Id, False, False, 0L, "", "", "", False)

                ' For rid "1" the reply HTML moves to replyMessageHdn and replyMessage is emptied,
                ' so the bubble gets it in the hidden slot. For rid "4" isForwarded is set, which
                ' skips ConvertLocalPath below. Any other value keeps the reply visible.
                Select Case rid
                    Case "1"
                        replyMessageHdn = replyMessage
                        replyMessage = String.Empty
                    Case "4"
                        isForwarded = True
                End Select

                If Not jm Is Nothing Then chatMessage = jm.Message
            End If

#End Region

            ' Only one-to-one chats show call text. It becomes "Call to <contact name>". When the
            ' body contains ":", its last five characters are added in brackets; for a body ending
            ' in "00:45", that gives "Call to Name (00:45)". isCall also skips PRE conversion,
            ' swaps the bubble for GetVoiceMessage and changes what is logged.
            If msg.HasAttribute("call") AndAlso Not xArg.IsGroupChat Then
                If Not msg.Body.ToString.Contains(":") Then
                    chatMessage = ChangeLanguageForText("Call to") + " " + UserCollection.GetUser(UserID(msg.To)).Name
                Else
                    chatMessage = ChangeLanguageForText("Call to") + " " + UserCollection.GetUser(UserID(msg.To)).Name + " (" + Microsoft.VisualBasic.Right(msg.Body.ToString, 5) + ")"
                End If
                isCall = True
            End If

            Dim isBuzz As Boolean = False
            ' The buzz plays and its timer starts at once. isBuzz later keeps the message out of
            ' the one-to-one log.
            If msg.HasAttribute("buzz") Then
                PlayBuzzSound()
                StartBuzzTimer(True)
                isBuzz = True
            End If

            ' Emoji codes become images before PRE wrapping and link conversion, so those later
            ' steps see the image markup.
            chatMessage = ReplaceEmojiSymbolToImage(chatMessage)

            ' isHtml is a form field, not a local. It is set per message and is read by SaveLog
            ' and Saveofflinemsg below.
            If msg.HasAttribute("ishtml") AndAlso msg.GetAttribute("ishtml").Equals("1") Then
                isHtml = True
            Else
                isHtml = False
            End If

            ' Call text is kept as built above. Every other text goes through ReplaceToPRE with
            ' the font values given here.
            If Not isCall Then
                chatMessage = StringHelper.ReplaceToPRE(chatMessage, textFontFamily, textFontStyleBold)
            End If

            chatMessage = ConvertUrlsToLinks(chatMessage)
            ' Forwarded messages keep their local paths as they are.
            If Not isForwarded Then chatMessage = ConvertLocalPath(chatMessage)
            chatMessage = PluginReplaceMessage.ReplaceMessage(chatMessage)
            If isNotification Then
                chatMessage = Pathing.ConvertNameToLink(chatMessage)
            End If

            ' These three run after link and plug-in replacement, so they also act on the HTML
            ' those steps produced.
            chatMessage = ReplaceAMP(chatMessage)
            chatMessage = ReplaceCurrencySign(chatMessage)
            chatMessage = ReplaceRegisteredSign(chatMessage)

            ' LastMessage keeps the raw body with &amp; and &nbsp; decoded, so it can serve as a
            ' plain-text fallback.
            xArg.LastMessage = msg.Body
            xArg.LastMessage = xArg.LastMessage.Replace("&amp;", "&")
            xArg.LastMessage = xArg.LastMessage.Replace("&nbsp;", " ")


            ' With no size set, "10" is used.
            If String.IsNullOrEmpty(fntSizes) Then fntSizes = "10"

            ' Sizes above 9 grow by 2 points; anything else shows at 12. Examples: "10" gives
            ' "height:12pt", "14" gives "height:16pt", "8" gives "height:12pt". A non-numeric
            ' value throws in CDbl and ends the method in the Catch.
            Dim fontSize = String.Format("height:{0}pt", IIf(CDbl(fntSizes) > 9, CInt(fntSizes) + 2, 12))
            Dim attachment As String = String.Empty

            Dim displayTm As String
            ' Without "dt" the bubble uses the current time. With it, the UTC value is turned to
            ' local time and clamped to Now, so a sender clock running ahead cannot date a bubble
            ' in the future. Example: local 10:00 with dt giving 10:05 shows 10:00.
            Dim messageDate As Date = Now
            If msg.HasAttribute("dt") Then
                messageDate = UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime
                If messageDate > Now Then
                    messageDate = Now
                End If
            End If
            ' Formatted in the invariant culture as a 12-hour time, e.g. "03:07 PM", whatever the
            ' machine's locale.
            displayTm = messageDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture)
            ' A replace element with an empty body deletes the referenced bubble and the method
            ' stops (isIncoming False). Otherwise EditMessage tries to update the shown bubble.
            ' Only when it returns False does the edit fall through and get appended as a new
            ' message.
            If msg.SelectSingleElement("replace") IsNot Nothing Then
                If String.IsNullOrEmpty(msg.Body) Then
                    DeleteMessage(xArg, msg, False)
                    Exit Sub
                Else
                    If EditMessage(xArg, msg, chatMessage, displayTm, fontSize, textFontFamily, True, replyMessage, replyMessageHdn, isOtherDevice, ack, messageDate) Then
                        Exit Sub
                    End If
                End If
            End If

            ' The date header goes in before the bubble, so a message that starts a new day
            ' appears under that day's header.
            DisplayDateHeader(xArg.Key, messageDate, False, False)
            If xArg.MessageType = MessageType.MultiChat Then
                If isNotification Then
                    ' Group notifications use id "c_" & msg.Id, the same element-id pattern
                    ' DeleteMessage looks up.
                    attachment = ApiNotification.GetNotificationMessage(notificationTitle, messageDate, chatMessage, notificationColor, "c_" & msg.Id, True, msg.Id, "", "", "", "", Not otrEnabled)
                Else
                    attachment = ICHAT_DESIGN.GetGroupchatOutgoingMessage(Me, xArg, msg.Id, islast, ExClient.Client().Displayname, messageDate, fontSize, acknowledgeBullet, textFontFamily, chatMessage, replyMessage, ackBulletImage, textFontStyleBold, fdescription, "shown animated zoomIn fadeInUp", rid)
                End If
                ' A call replaces whatever bubble was built, notification or not.
                If isCall Then attachment = ICHAT_DESIGN.GetVoiceMessage(chatMessage, messageDate)

                AppendHtml(xArg.Key, attachment, msg.Id)


                ' Normal group messages are always logged. Notifications are logged only when
                ' otrEnabled.
                If Not isNotification OrElse otrEnabled Then
                    Actions.SaveLog(messageDate, ExClient.Client().Displayname, xArg.Key, msg.Body, msg.Id, xArg.IsChatRoom, "", False, isNotification, notificationColor, notificationTitle, "", "", False, False, True, False, False, rid, False, False, ack, "")
                End If
            Else
                ' A "cmd" message gets no delivery bullet (isRidFile False) unless it also carries
                ' "sunread". Example: cmd without sunread keeps the default "read" bullet; cmd
                ' with sunread gets "non-delivered", or "server-delivered" when isOtherDevice.
                If msg.HasAttribute("cmd") Then
                    isRidFile = False
                    If msg.HasAttribute("sunread") Then isRidFile = True
                End If
                Dim strClassname As String
                ' Sealed chats use the lock bullet classes and lock images; others use the plain
                ' delivery images.
                If Not xArg.IsSeal Then
                    strClassname = "bullet"
                    If isRidFile Then acknowledgeBullet = HtmlHelper.GetBulletImage("", IIf(isOtherDevice, "server-delivered", "non-delivered"))
                Else
                    strClassname = "bullet lock_bullet"
                    If isRidFile Then acknowledgeBullet = HtmlHelper.GetBulletImage("", IIf(isOtherDevice, "lock-server-delivered", "lock-non-delivered"))
                End If
                If isNotification Then
                    attachment = ApiNotification.GetNotificationMessage(notificationTitle, messageDate, chatMessage, notificationColor, "c_" & msg.Id, True, msg.Id, "", "", "", "", Not otrEnabled)
                Else
                    attachment = ICHAT_DESIGN.GetOutgoingMessage(xArg, msg.Id, islast, ExClient.Client().Displayname, messageDate, strClassname, fontSize, acknowledgeBullet, textFontFamily, chatMessage, replyMessage, replyMessageHdn, "", ackBulletImage,
                                                                 textFontStyleBold, fdescription, "shown animated zoomIn fadeInUp", rid)
                End If

                If isCall Then attachment = ICHAT_DESIGN.GetVoiceMessage(chatMessage, messageDate)
                AppendHtml(xArg.Key, attachment, msg.Id)
                ' Sealed chats and buzz messages are not logged here. Notifications follow the
                ' same otrEnabled rule as in group chats.
                If Not xArg.IsSeal AndAlso Not isBuzz Then

                    If Not isNotification OrElse otrEnabled Then
                        Dim showAsRecentUnread As Boolean = False
                        ' "sunread" makes the log row count as sent from another device.
                        ' showAsRecentUnread is also set unless the contact is Invisible or Away.
                        If msg.HasAttribute("sunread") Then
                            isOtherDevice = True
                            Select Case xArg.ToUser.UserStatus
                                Case UserStatus.Invisible, UserStatus.Away
                                Case Else
                                    showAsRecentUnread = True
                            End Select
                        End If

                        'cd for call messages
                        If isCall AndAlso Not xArg.IsGroupChat AndAlso Not chatMessage = msg.Body Then
                            ' When the call text differs from the raw body, the rendered call text
                            ' is logged. Otherwise the raw body goes into the log.
                            Actions.SaveLog(messageDate, xArg.ToUser.UserId, "S", xArg.ToUser.Name.ToString, ExClient.Client().Displayname, msg.Id, chatMessage, False, False, isRidFile, isNotification, notificationColor,
                                      notificationTitle, "", "", isOtherDevice, False, isCall, False, ConvertTextFormat(textFontFamily), rid, showAsRecentUnread, files, ack, False, "", False, False, False, False, "", isHtml, 0L)
                        Else
                            Actions.SaveLog(messageDate, xArg.ToUser.UserId, "S", xArg.ToUser.Name.ToString, ExClient.Client().Displayname, msg.Id, msg.Body, False, False, isRidFile, isNotification, notificationColor,
                                    notificationTitle, "", "", isOtherDevice, False, isCall, False, ConvertTextFormat(textFontFamily), rid, showAsRecentUnread, files, ack, False, "", False, False, False, False, "", isHtml, 0L)

                        End If
                    End If
                End If

                ''check if disconnected then alternate process
                If Not ExClient.Client().Authenticated Then
                    ' Offline: the bubble's "b_" bullet turns to lock or "Not delivered yet!". The
                    ' row is marked unread in the table named for today's date (Now, not
                    ' messageDate). Saveofflinemsg keeps the message with its files, rid, ack and
                    ' isHtml.
                    If xArg.IsSeal Then
                        SetsealedMessage(xArg, msg.Id)
                    Else
                        SetNondeliveredMessage(xArg, msg.Id)
                    End If
                    OMLOGDB.UpdateUnreadMessage(OMLOGDB.CTableName(Now), xArg.ToUser.UserId, msg.Id, True)
                    frmMain.Saveofflinemsg(Now, ExClient.Client().UserId, xArg.ToUser.UserId, xArg.ToUser.Name.ToString, ExClient.Client().Displayname, msg.Id, msg.Body, dispTime,
                                            "", "", "", True, False, False, False, files, "", "", "", "", 0L, "", True, "", "", "", False, "", False, rid, ack, isHtml)


                End If
            End If

            ' Recorded for every message shown here. IncomingMessage sets the same pair, with the
            ' message date instead of Now.
            xArg.PrevName = ExClient.Client().Displayname
            xArg.PrevDate = Now

            ScrollToBottom(xArg, False, False)

#Region "RecentUsers"

            If SHOW_RECENT_USERS Then 'no need to handle if not visible

                ' If the rendered text matches what GetLastMessage already returns, it is used
                ' unchanged. Otherwise the HTML is stripped; when that leaves nothing (e.g. an
                ' image-only message), the trimmed plain LastMessage is used.
                Dim rMessage = GetLastMessage(xArg)

                If chatMessage <> rMessage Then
                    rMessage = RegexHelper.RemoveHTMLTag(chatMessage, True)
                    If rMessage = String.Empty Then rMessage = xArg.LastMessage.Trim
                End If

                frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, rMessage, xArg.IsGroupChat,
                                                 xArg.IsChatRoom, True, False, ExClient.Client.Displayname, False,
                                                 rid, False, "", ack, False, Nothing, "", False, True, False, False, False, False, False)
            End If
#End Region

            ' The chat's newest message id and time move forward to this message.
            xArg.SetHistoryLatestMessageIDs(msg.Id, Now)

            ' After a reply bubble is appended, the page script shortens the last "reply_message"
            ' element. The disposed check comes first because the form may have closed while the
            ' message was being handled.
            If Not String.IsNullOrEmpty(rid) Then
                If Me.IsDisposed Then Exit Sub
                webChat.Document.InvokeScript("ellipsizetextlastelement", New String() {"reply_message"})
            End If
        Catch ex As Exception
            ' Any failure is logged and the remaining steps are skipped, even if the bubble was
            ' already appended.
            LogData("OutgoingMessage", ex)
        End Try

    End Sub

#End Region

#Region "Incoming Message"

    ''' <summary>
    ''' Shows a received message in its chat: the text gets the same emoji, PRE, link and sign
    ''' replacements as an outgoing one; edits and deletions (a replace element) change the shown
    ''' bubble. A new message (isNewMessage) that the user can't see yet is kept as unread for the
    ''' displayed report. The log row is written before, by ReceiveMessage.
    ''' </summary>
    Private Sub IncomingMessage(xArg As ExtendsChatArgs, msg As Message, isNewMessage As Boolean, isOtherDevice As Boolean)
        Try
            ' A message or body that is Nothing shows nothing.
            If msg Is Nothing OrElse msg.Body Is Nothing Then Exit Sub
            ' A group bubble is chosen when any of the three group markers is set.
            Dim isGroup As Boolean = xArg.IsGroupChat OrElse xArg.IsChatRoom OrElse xArg.MessageType = MessageType.groupchat
            Dim displayName As String
            If isGroup Then
                ' In a group, the sender's name is the resource part of From. In a one-to-one
                ' chat, it is the contact's name.
                displayName = If(msg.From IsNot Nothing, msg.From.Resource, String.Empty)
            Else
                displayName = If(xArg.ToUser IsNot Nothing, xArg.ToUser.Name, String.Empty)
            End If

            ' Same clamping as in OutgoingMessage: local time from "dt", never later than Now.
            Dim messageDate As Date = Now
            If msg.HasAttribute("dt") Then
                messageDate = UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime
                If messageDate > Now Then messageDate = Now
            End If
            ' ChatTime takes the message's own date here, while OutgoingMessage uses Now.
            xArg.ChatTime = messageDate
            Dim displayTm As String = messageDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture)

            Dim chatMessage As String = msg.Body
            Dim replyMessage As String = String.Empty
            Dim replyMessageHdn As String = String.Empty
            Dim rid As String = String.Empty
            Dim isForwarded As Boolean
            Dim files As String = String.Empty
            Dim fdescription As String = String.Empty
            Dim ack As Boolean = msg.HasAttribute("ack") AndAlso msg.GetAttribute("ack").Equals("1")
            Dim ackBulletImage As String = String.Empty
            If msg.HasAttribute("files") Then files = msg.GetAttribute("files")
            If msg.HasAttribute("fdescription") Then fdescription = msg.GetAttribute("fdescription")
            ' A received message asking for acknowledgement always starts with the "s-inactive"
            ' image.
            If ack Then ackBulletImage = ICHAT_DESIGN.GetAcknowledgementBulletImage("s-inactive")

            If msg.HasAttribute("rid") Then
                rid = msg.GetAttribute("rid")
                Dim jm As JsonMessage = Nothing
                ' Built as in OutgoingMessage, but with side "R" and the sender's id taken from
                ' From.
                replyMessage = HtmlHelper.GetReplyMessage(xArg, jm, msg.Body, UserID(msg.From), xArg.Key, rid, xArg.Gcolor, "",
                                                          Me, Nothing, "R", files, msg.Id, False, False, 0L, "", "", "", False)
                Select Case rid
                    Case "1"
                        replyMessageHdn = replyMessage
                        replyMessage = String.Empty
                    Case "4"
                        isForwarded = True
                End Select
                If jm IsNot Nothing Then chatMessage = jm.Message
            End If

            Dim isBuzz As Boolean = msg.HasAttribute("buzz")
            ' Buzz sounds only for new messages, so a replay of received messages (isNewMessage
            ' False) stays silent.
            If isBuzz AndAlso isNewMessage Then
                PlayBuzzSound()
                StartBuzzTimer(True)
            End If

            Dim textFontFamily As String = String.Empty
            chatMessage = ReplaceEmojiSymbolToImage(chatMessage)
            ' The font family is passed in empty and bold as False; ReplaceToPRE may fill
            ' textFontFamily, which then goes to the bubble.
            chatMessage = StringHelper.ReplaceToPRE(chatMessage, textFontFamily, False)
            chatMessage = ConvertUrlsToLinks(chatMessage)
            If Not isForwarded Then chatMessage = ConvertLocalPath(chatMessage)
            chatMessage = PluginReplaceMessage.ReplaceMessage(chatMessage)
            chatMessage = ReplaceAMP(chatMessage)
            chatMessage = ReplaceCurrencySign(chatMessage)
            chatMessage = ReplaceRegisteredSign(chatMessage)

            xArg.LastMessage = msg.Body.Replace("&amp;", "&").Replace("&nbsp;", " ")
            ' Received bubbles always use 12pt, with no font-size setting involved.
            Dim fontSize As String = "height:12pt"

            ' An empty body with a replace element deletes the shown message; otherwise it is an
            ' edit, appended as new only when the original is not shown.
            If msg.SelectSingleElement("replace") IsNot Nothing Then
                If String.IsNullOrEmpty(msg.Body) Then
                    DeleteMessage(xArg, msg, True)
                    Exit Sub
                End If
                If EditMessage(xArg, msg, chatMessage, displayTm, fontSize, textFontFamily, False, replyMessage, replyMessageHdn, isOtherDevice, ack, messageDate) Then
                    Exit Sub
                End If
            End If

            ' Checked only after the edit path, so a message handled by EditMessage does not
            ' change the sender grouping.
            Dim islast As Boolean = IsLastUser(xArg, displayName, messageDate)
            Dim readBullet As String = HtmlHelper.GetBulletImage("", "read")
            DisplayDateHeader(xArg.Key, messageDate, False, False)
            Dim attachment As String
            If isGroup Then
                attachment = ICHAT_DESIGN.GetGroupchatIncomingMessage(Me, xArg, msg.Id, islast, displayName, messageDate, fontSize, readBullet,
                                                                      textFontFamily, chatMessage, replyMessage, "", ackBulletImage, False, fdescription, "shown animated zoomIn fadeInUp", rid)
            Else
                ' The same bubble classes as for sent messages: lock classes in sealed chats.
                attachment = ICHAT_DESIGN.GetIncomingMessage(xArg, msg.Id, islast, displayName, messageDate, IIf(xArg.IsSeal, "bullet lock_bullet", "bullet"), fontSize, readBullet,
                                                             textFontFamily, chatMessage, replyMessage, replyMessageHdn, "", ackBulletImage, False, fdescription, "shown animated zoomIn fadeInUp", rid)
            End If
            AppendHtml(xArg.Key, attachment, msg.Id)

            ' PrevName and PrevDate take the sender and the message date of what was just shown.
            xArg.PrevName = displayName
            xArg.PrevDate = messageDate
            xArg.SetHistoryLatestMessageIDs(msg.Id, messageDate)

            If isNewMessage Then
                ' Not seen yet: kept for the displayed report that CheckNewMessageExists sends.
                If Not IsActiveChatTab(xArg.Key) OrElse Not IsActiveWindow(Handle) Then
                    xArg.NewMessageExists = True
                    UnreadMessageCollection.Add(xArg.Key, msg.Id, messageDate, msg.HasAttribute("otr"))
                    SetTabColor(xArg)
                Else
                    ' When the chat tab and window are both active, the displayed report goes at
                    ' once, in the log table for the message's date.
                    MessageAcknowledgement.SendDisplayedReport(msg.From, msg.Id, OMLOGDB.CTableName(messageDate), False, xArg.IsChatRoom)
                End If
                ' Announced as the chat's notification settings allow (a mention always): a pop-up, or the sound.
                If (xArg.IsNotification AndAlso Not xArg.IsSnooze AndAlso Not IS_PAUSE_NOTIFY) OrElse Modcommon.Contains(msg.Body, ExClient.Client().Displayname, StringComparison.OrdinalIgnoreCase) Then
                    ' The pop-up text is the sender name, a colon and two spaces, then the message
                    ' with its HTML stripped.
                    ShowNotification(xArg, String.Format("{0}:  {1}", displayName, RegexHelper.RemoveHTMLTag(chatMessage, True)), xArg.Key, msg.Body, isBuzz)
                End If
                If SHOW_RECENT_USERS Then
                    Dim rMessage As String = RegexHelper.RemoveHTMLTag(chatMessage, True)
                    If rMessage = String.Empty Then rMessage = xArg.LastMessage.Trim
                    ' The second argument is True only when the message was seen at once, i.e.
                    ' NewMessageExists was not set above.
                    frmUsers.ChangeRecentTabUserGrid(xArg.Key, Not xArg.NewMessageExists, rMessage, xArg.IsGroupChat,
                                                     xArg.IsChatRoom, True, False, displayName, False,
                                                     rid, False, "", ack, False, Nothing, "", False, True, False, False, False, False, False)
                End If
                ' A one-to-one sender gets the custom status's reply and the chat its window rule.
                CheckForAutoReply(True, xArg)
            End If
            ' Runs for edits that were appended as new and for replayed messages too, not only for
            ' new ones.
            ScrollToBottom(xArg, False, False)
        Catch ex As Exception
            LogData("IncomingMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chat traffic handed over by frmMain.OnMessage: the log row is written first, then the
    ''' message goes to its chat's queue; a message for a chat with no window opens it (blinking),
    ''' the message becoming the window's first one.
    ''' </summary>
    Public Shared Sub ReceiveMessage(msg As Message)
        Try
            ' Plug-in traffic is MessageGrabber's.
            If msg Is Nothing OrElse msg.From Is Nothing OrElse msg.HasAttribute("pluginid") Then Exit Sub
            ' Only chat and groupchat types continue; every other type is dropped before logging.
            Select Case msg.Type
                Case MessageType.chat, MessageType.groupchat
                Case Else
                    Exit Sub
            End Select
            Dim details = Actions.GetMessageTypeDetails(msg)
            ' A message whose chat key cannot be found is neither logged nor shown.
            If String.IsNullOrEmpty(details.Key) Then Exit Sub
            Dim cForm As ChatMaster = If(ICHAT_TABS.IsChatFormExsits(details.Key), ICHAT_TABS.GetChatForm(details.Key), Nothing)
            ' The log row is written before any delivery report or display, even when no window is
            ' open (cForm Nothing).
            Actions.SaveLogFirst(ExClient.Client(), cForm, details.Key, msg)
            ' A new message from someone else is reported delivered (an edit reports in EditMessage).
            Dim isNewChatFromOther As Boolean = msg.Type = MessageType.chat AndAlso msg.SelectSingleElement("replace") Is Nothing AndAlso UserID(msg.From) <> ExClient.Client().UserId
            ' The report goes out before the chat window is looked for or opened.
            If isNewChatFromOther Then MessageAcknowledgement.SendDeliveryReport(msg)
            If cForm Is Nothing Then
                ' A body-less message with no window is logged but opens nothing.
                If msg.Body Is Nothing Then Exit Sub
                ' A room or group with no window opens it (blinking) as the queued replay in ToDoTask does.
                If details.IsChatRoom Then
                    ChatRoom.CreateChatRoomForm(ExClient.Client(), msg, False)
                    Exit Sub
                ElseIf details.IsGroupChat Then
                    cForm = frmMain.CreatGroupChat(msg.From, True, False, "", True)
                    ' The new group form gets the message through ProcessMessage, like an already
                    ' open form.
                    If cForm IsNot Nothing Then cForm.ProcessMessage(msg, details.Key, Nothing)
                    Exit Sub
                End If
                ' details.UserId must be numeric here; a non-numeric value throws in CInt and ends
                ' in the Catch. An unknown user means no window is opened.
                Dim u As LUser = UserCollection.GetUser(CInt(details.UserId))
                If u IsNot Nothing Then
                    ' Unread until the user looks at the chat (CheckNewMessageExists reports it then).
                    UnreadMessageCollection.Add(details.Key, msg.Id, Now, msg.HasAttribute("otr"))
                    ' The message is registered as unread before the window opens. OpenChatWindow
                    ' receives the message itself.
                    cForm = ICHAT_TABS.OpenChatWindow(u, msg)
                    ' Its first line shows from the log, not through IncomingMessage: the custom status's reply is checked here.
                    If cForm IsNot Nothing AndAlso isNewChatFromOther Then cForm.CheckForAutoReply(True, ICHAT_TABS.GetExtendsArg(details.Key))
                    ' Marked in the list as IncomingMessage marks a message in an open chat.
                    If SHOW_RECENT_USERS Then frmUsers.ChangeRecentTabUserGrid(details.Key, False, msg.Body, False, False, False, False, u.Name)
                End If
                Exit Sub
            End If
            ' An open form queues the message through ProcessMessage with the key already found.
            cForm.ProcessMessage(msg, details.Key, Nothing)
        Catch ex As Exception
            LogData("ReceiveMessage", ex)
        End Try
    End Sub

#End Region

#Region "Unread messages"

    ''' <summary>
    ''' Runs when the user looks at the chat (sends, activates its tab): the received messages
    ''' still unread get their displayed report and the chat loses its new-message mark.
    ''' </summary>
    Public Sub CheckNewMessageExists()
        Try
            ' Without the current chat's args nothing changes.
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub
            ' The new-message mark is cleared whether or not unread ids exist for the chat.
            xArg.NewMessageExists = False
            ' Reports, the orange recent-tab colour and the title-bar count only change when
            ' UnreadMessageCollection still holds the chat's key.
            If UnreadMessageCollection.CheckUserExists(xArg.Key) Then
                MessageAcknowledgement.SendDisplayedReport(xArg.Key, xArg.IsChatRoom)
                frmUsers.ClearRecentTabOrangecolor(xArg.Key, xArg.IsGroupChat, xArg.IsChatRoom)
                ' In the default view, a chat counted in the title bar is taken out of the count,
                ' and the taskbar title is redrawn.
                If DEFAULTVIEW AndAlso TitlebarChatCount.CheckUserExists(xArg.Key) Then
                    TitlebarChatCount.ReplaceUser(xArg.Key)
                    frmMain.ChangeTitleInTaskBar(False)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps sent message ids (comma-joined when several) that the other side has not seen yet;
    ''' their bullets turn to "read" when it has.
    ''' </summary>
    Public Sub AddUnReadMessageID(xArg As ExtendsChatArgs, messageIDs As String, Optional isFile As Boolean = False)
        Try
            If String.IsNullOrEmpty(messageIDs) Then Exit Sub
            ' Empty pieces and ids already held are skipped; every id added gets the same isFile
            ' flag. Example: "a,,b,a" adds "a" and "b" once each.
            For Each id As String In messageIDs.Split(","c)
                If id <> String.Empty AndAlso Not xArg.UnreadMessages.Exists(Function(u) u.MessageID = id) Then
                    xArg.UnreadMessages.Add(New UnreadMessageArg With {.MessageID = id, .IsFile = isFile})
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Ids of older sent messages, moved to UnreadMessages once a reply is possible.</summary>
    Public Sub AddAllUnReadMessageID(xArg As ExtendsChatArgs, messageIDs As String)
        Try
            If String.IsNullOrEmpty(messageIDs) Then Exit Sub
            For Each id As String In messageIDs.Split(","c)
                ' Kept as plain strings without a file flag; duplicates and empty pieces are
                ' skipped as in AddUnReadMessageID.
                If id <> String.Empty AndAlso Not xArg.AllUnreadMessages.Contains(id) Then xArg.AllUnreadMessages.Add(id)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies every held id into UnreadMessages (non-file, skipping ones already there), then
    ''' empties AllUnreadMessages. With an empty list, the joined string is empty and
    ''' AddUnReadMessageID returns at once.
    ''' </summary>
    Public Sub MoveAllUnReadMessageID(xArg As ExtendsChatArgs)
        Try
            AddUnReadMessageID(xArg, String.Join(",", xArg.AllUnreadMessages))
            xArg.AllUnreadMessages.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RemoveUnReadMessageID(xArg As ExtendsChatArgs, messageID As String)
        Try
            ' Removes every entry with this id; an id not held changes nothing.
            xArg.UnreadMessages.RemoveAll(Function(u) u.MessageID = messageID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The other side has seen the chat: the sent messages kept as unread are marked read, in
    ''' the log (when isUpdateToLocaldb) and on their bullets.
    ''' </summary>
    Public Sub UpdateUnreadMessage(xArg As ExtendsChatArgs, tableName As String, isUpdateToLocaldb As Boolean)
        Try
            If xArg Is Nothing OrElse xArg.UnreadMessages.Count = 0 Then Exit Sub
            ' The ids are copied and the list emptied before the log and bullets are updated. If a
            ' later step throws, the list stays empty.
            Dim ids As String() = xArg.UnreadMessages.Select(Function(u) u.MessageID).ToArray()
            xArg.UnreadMessages.Clear()
            ' The log is only updated for a chat with a contact (ToUser); the bullets are updated
            ' in either case.
            If isUpdateToLocaldb AndAlso xArg.ToUser IsNot Nothing Then Actions.UpdateUnreadMessage(xArg.ToUser.UserId, ids, tableName)
            For Each id As String In ids
                ' SetSeenMessage runs once for each id that was held.
                SetSeenMessage(xArg, id)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The other side typing means it has the chat in view: its unread marks go.</summary>
    Public Sub BeginInvokeUpdateUnreadMessage()
        Try
            If IsDisposed Then Exit Sub
            ' Queued onto the form's UI thread with an empty table name and the log update
            ' switched on.
            BeginInvoke(New MethodInvoker(Sub() UpdateUnreadMessage(GetExtendsArg(), String.Empty, True)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A message for a tab the user is not looking at: the tab shows its new-message alert, with
    ''' the text (emoji images back to codes) as the chat's last message.
    ''' </summary>
    Public Sub ChangeEmojiMsgToCodeIntab(xArg As ExtendsChatArgs, msg As Message, isFile As Boolean)
        Try
            If xArg Is Nothing OrElse msg Is Nothing OrElse msg.Body Is Nothing Then Exit Sub
            ' LastMessage is set even when the chat is in view; only the alert is skipped then.
            xArg.LastMessage = ReplaceEmojiToCode(msg.Body)
            If IsActiveChatTab(xArg.Key) AndAlso IsActiveWindow(Handle) Then Exit Sub
            Dim isMine As Boolean = msg.From IsNot Nothing AndAlso UserID(msg.From) = ExClient.Client().UserId
            ' Own messages clear the new-message mark; others set it.
            xArg.NewMessageExists = Not isMine
            If IsWebBrowserDisposed(False) OrElse webChat.Document Is Nothing Then Exit Sub
            ' The page script gets the key, a count of 1 and CBit(isMine) as the third argument.
            webChat.Document.InvokeScript("shownewmsgalert", New Object() {xArg.Key, 1, CBit(isMine)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' A message for one of this form's chats (received, or a local one to show, like a reply just
    ''' sent): queued and shown in turn. Without xArg the chat is found by key, or by the message.
    ''' </summary>
    Public Sub ProcessMessage(msg As Message, key As String, xArg As ExtendsChatArgs)
        Try
            If msg Is Nothing Then Exit Sub
            If xArg Is Nothing Then
                ' With no key either, the key comes from the message's type details.
                If String.IsNullOrEmpty(key) Then key = Actions.GetMessageTypeDetails(msg).Key
                xArg = ICHAT_TABS.GetExtendsArg(Me, key)
            End If
            If xArg Is Nothing Then Exit Sub
            ' Only messages whose chat belongs to this form are queued.
            AddAndProcessMessage(xArg, msg)
        Catch ex As Exception
            LogData("ProcessMessage", ex)
        End Try
    End Sub

#Region "Html append"

    ''' <summary>
    ''' Appends through ICHAT_TABS for this form and chat key.
    ''' </summary>
    Public Sub AppendHtml(key As String, html As String, Optional messageID As String = "")
        ICHAT_TABS.AppendHtml(Me, key, html)
    End Sub

    Public Sub InsertHtml(key As String, html As String)
        ICHAT_TABS.InsertHtml(Me, key, html)
    End Sub

    ''' <summary>Earlier messages go into the chat's next-message container.</summary>
    Public Sub AppendNextHtml(key As String, html As String)
        Try
            If IsWebBrowserDisposed(True) Then Exit Sub
            ' "appendnexthtml" is run in the page with the chat key and the HTML.
            webChat.Document.InvokeScript("appendnexthtml", {key, html})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub InsertGalleryHtml(key As String, html As String)
        ICHAT_TABS.InsertGalleryHtml(Me, key, html)
    End Sub

    Public Sub AppendGalleryHtml(key As String, html As String, Optional messageID As String = "")
        ICHAT_TABS.AppendGalleryHtml(Me, key, html)
    End Sub

    Public Sub AppendGalleryHtmlEnd(key As String, html As String, Optional messageID As String = "")
        ICHAT_TABS.AppendGalleryHtmlEnd(Me, key, html)
    End Sub

    ''' <summary>Log rows fetched later (downloaded history) appended to the chat.</summary>
    Public Sub AppendLogsToHtml(xArg As ExtendsChatArgs, logs As List(Of OM.OMDB.DTO.UserLog))
        Try
            If logs Is Nothing OrElse logs.Count = 0 Then Exit Sub
            ' The logs become HTML in a single AppendChatLogs call and one append, followed by a
            ' scroll to the end. A Nothing or empty list changes nothing.
            AppendHtml(xArg.Key, AppendChatLogs(xArg, logs, False, False), "")
            ScrollToBottom(xArg, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Tmr Arrow Blink"


    ''' <summary>
    ''' Each tick flips the blink arrow's visibility. The timer stops once the view reaches the
    ''' bottom, and StopBlinkingArrow then clears the chat's new-message state.
    ''' </summary>
    Private Sub TmrArrowBlink_Tick(sender As Object, e As EventArgs) Handles TmrArrowBlink.Tick
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' With no usable page, blinking stops at once.
            If IsWebBrowserDisposed(True) OrElse webChat.Document Is Nothing OrElse webChat.Document.Body Is Nothing Then
                StopBlinkingArrow(xArg, True, True)
                Exit Sub
            End If
            Dim scrRectangle As Rectangle = ICHAT_TABS.GetBodyScrollRectangle(Me, xArg)
            Dim clientSrRectangle As Rectangle = ICHAT_TABS.GetBodyClientRectangle(Me, xArg)

            ' top is the scroll offset; the scroll rectangle's height is the full content height
            ' and clientHeight the visible height.
            Dim top As Integer = scrRectangle.Top
            Dim bottom As Integer = scrRectangle.Height
            Dim clientHeight = clientSrRectangle.Height



            ' Counts as the bottom when the offset equals content minus client height, when it
            ' equals content minus the browser control's height, or when the content is shorter
            ' than the client area. Example: content 2000, client 500, top 1500 stops; top 900
            ' keeps blinking.
            If _
                top =
                bottom - clientHeight OrElse top = bottom - webChat.Height OrElse
                bottom - clientHeight < 0 Then
                StopBlinkingArrow(xArg, True, True)
                SetScrollPosition(xArg)
            Else
                If picArrowBlink.Visible = False Then
                    picArrowBlink.Visible = True
                Else
                    picArrowBlink.Visible = False
                End If
            End If
        Catch ex As Exception
        End Try


    End Sub

#End Region

    ''' <summary>
    ''' Stops the blink timer and hides the blink arrow. The reply and scroll-to-bottom arrows are
    ''' hidden, and their flags cleared, as the two options ask. When the chat is in view, its new
    ''' messages are reported seen.
    ''' </summary>
    Public Sub StopBlinkingArrow(xArg As ExtendsChatArgs, Optional replyArrow As Boolean = True,
                                 Optional ScrollBottomArrow As Boolean = True)

        Try
            TmrArrowBlink.Enabled = False

            picArrowBlink.Visible = False
            If replyArrow Then
                picReplyMsgArrow.Visible = False
                If xArg IsNot Nothing Then xArg.IsReplyMsgArrow = False
            End If
            If ScrollBottomArrow Then
                picScrollBottomArrow.Visible = False
                If xArg IsNot Nothing Then xArg.IsScrollBottomArrow = False
            End If
            ' DoEvents lets pending window messages run, and the form can be disposed during that,
            ' hence the check right after.
            Application.DoEvents()
            If Me.IsDisposed Then Return

            If xArg IsNot Nothing Then
                xArg.IsBlinkingArrow = False
                ' With a chat given, the unread check runs only when its tab and the window are
                ' active. Without one, it always runs.
                If Not IsActiveChatTab(xArg.Key) OrElse Not IsActiveWindow(Handle) Then Exit Sub
            End If

            CheckNewMessageExists()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Only one arrow shows at a time: the reply arrow is hidden, and the chat's other arrow flags
    ''' are cleared, while the blink arrow shows and its timer starts.
    ''' </summary>
    Public Sub StartBlinkingArrow(xArg As ExtendsChatArgs)
        Try

            picReplyMsgArrow.Visible = False
            picArrowBlink.Visible = True
            picArrowBlink.BringToFront()
            TmrArrowBlink.Enabled = True
            If xArg IsNot Nothing Then
                xArg.IsBlinkingArrow = True
                If xArg.IsReplyMsgArrow Then xArg.IsReplyMsgArrow = False
                If xArg.IsScrollBottomArrow Then xArg.IsScrollBottomArrow = False
            End If

        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    Public Function IsScrollInMiddle(xArg As ExtendsChatArgs) As Boolean
        Try

            ' A reading of 0 falls back to the chat's stored LastScrollBottom.
            Dim scrollbot As Long = ICHAT_TABS.GetBodyScrollBottom(Me, xArg)
            If scrollbot = 0 Then
                scrollbot = xArg.LastScrollBottom
            End If

            ' The view counts as away from the end when the scroll bottom is below the stored
            ' ScrollBot, or when the scroll-to-bottom arrow is shown.
            Return scrollbot < xArg.ScrollBot OrElse xArg.IsScrollBottomArrow

        Catch ex As Exception
            LogData(ex)
        End Try


    End Function


    Private Function IsActiveChatKey(xArg As ExtendsChatArgs) As Boolean
        Try
            If xArg IsNot Nothing Then
                ' True only for the chat whose key equals the bare form of this form's send key;
                ' Nothing gives False.
                Return xArg.Key = _sendKey.Bare
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try


    End Function

    ''' <summary>
    ''' Scrolls the chat to its end unless an incoming message arrived while the reader was scrolled
    ''' up. In that case the blinking arrow is shown instead, or the chat is only flagged for it.
    ''' Every call in this file passes isIncoming False and so skips that incoming branch.
    ''' </summary>
    Public Sub ScrollToBottom(xArg As ExtendsChatArgs, Optional isIncoming As Boolean = False, Optional isSameUser As Boolean = False)
        Try

            If IsWebBrowserDisposed(True) OrElse xArg Is Nothing Then Exit Sub

            ' A pending reply arrow is always dropped when scrolling to the bottom.
            If xArg.IsReplyMsgArrow Then
                xArg.IsReplyMsgArrow = False
                picReplyMsgArrow.Visible = False
            End If
            ' The first call made with the window active and no _tmrScroll positions the scroll
            ' once. _isScrollTimerEnd then keeps this from repeating.
            If Not _isScrollTimerEnd AndAlso _tmrScroll Is Nothing AndAlso IsActiveWindow(Handle) Then
                SetScrollPosition(xArg)
                _isScrollTimerEnd = True
            End If

            If ICHAT_TABS.IsActiveChatKey(xArg) OrElse IS_CUSTOM_CLIENT Then
                If isIncoming AndAlso _isScrollTimerEnd Then
                    If IsActiveWindow(Handle) OrElse IS_CUSTOM_CLIENT Then
                        If webChat.Document IsNot Nothing AndAlso IsScrollInMiddle(xArg) Then
                            ' Scrolled up: a message from the same sender leaves everything as it
                            ' is. A chat other than the send key's only gets IsBlinkingArrow set,
                            ' with no timer. The send key's chat starts blinking.
                            If isSameUser Then Exit Sub
                            If Not IsActiveChatKey(xArg) Then
                                xArg.IsBlinkingArrow = True
                                xArg.IsScrollBottomArrow = False
                                picScrollBottomArrow.Visible = False
                                Exit Sub
                            Else
                                xArg.IsScrollBottomArrow = False
                                picScrollBottomArrow.Visible = False
                                StartBlinkingArrow(xArg)
                            End If
                        Else
                            ' At the bottom already: every arrow is hidden and its flag cleared.
                            picArrowBlink.Visible = False
                            picReplyMsgArrow.Visible = False
                            xArg.IsReplyMsgArrow = False
                            picScrollBottomArrow.Visible = False
                            xArg.IsScrollBottomArrow = False

                        End If

                    End If


                End If
            End If


            Try
                ' While the blink arrow shows for an incoming message, the view is not moved, so
                ' the reader keeps their place.
                If picArrowBlink.Visible = True AndAlso isIncoming Then
                    'do nothing on stop blink
                Else
                    ' An empty or missing page body skips the scroll.
                    If webChat.Document Is Nothing OrElse webChat.Document.Body Is Nothing OrElse
                   webChat.Document.Body.All.Count <= 0 Then
                    Else
                        If xArg.IsScrollBottomArrow Then
                            picScrollBottomArrow.Visible = False
                            xArg.IsScrollBottomArrow = False
                            xArg.ScrollTop = 0
                        End If

                        ' After the scroll, the stored ScrollTop is set to 0, and a shown
                        ' scroll-to-bottom arrow is hidden first.
                        ICHAT_TABS.ScrollToBottom(Me, xArg)
                        SetScrollTopToXrg(xArg, 0)

                    End If
                End If
            Catch ex As Exception
                LogData("ScrollToBottom1", ex)
            End Try

            ' The scroll position is saved only when no blink arrow is showing.
            If picArrowBlink.Visible = False Then

                SetScrollPosition(xArg)

            End If
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    Public Sub SetScrollTopToXrg(xArg As ExtendsChatArgs)

        Try
            If xArg Is Nothing OrElse webChat.Document Is Nothing OrElse Not webChat.Created _
                Then Exit Sub

            ' The page's current scroll top is stored in xArg. Then the reply arrow is checked,
            ' and the scroll-to-bottom arrow is shown or hidden.
            Dim scrollBot As Integer = ICHAT_TABS.GetBodyScrollTop(Me, xArg)
            SetScrollTopToXrg(xArg, scrollBot)
            CheckReplyMessageArrow(xArg)
            CheckScrollBottomMessageArrow(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub
    Public Sub CheckReplyMessageArrow(xArg As ExtendsChatArgs)
        Try
            ' The reply arrow is only checked when it is flagged for this chat.
            If xArg.IsReplyMsgArrow Then
                HideReplyArrowOnScroll(xArg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Public Sub CheckScrollBottomMessageArrow(xArg As ExtendsChatArgs)
        Try
            ' A flagged scroll-to-bottom arrow goes through the hide check; otherwise the show
            ' check runs.
            If xArg.IsScrollBottomArrow Then
                HideScrollBottomArrowOnScroll(xArg)
            Else
                ShowScrollBottomArrow(xArg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Public Sub SetScrollTopToXrg(xArg As ExtendsChatArgs, scrollTop As Long)
        Try
            ' Only stores the value; nothing on the page moves.
            xArg.ScrollTop = scrollTop
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Sub ScrollToTop(xArg As ExtendsChatArgs)
        Try
            ICHAT_TABS.ScrollToTop(Me, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Sub ScrollToElement(xArg As ExtendsChatArgs, elem As HtmlElement, Optional increaseHeight As Short = 0)
        ICHAT_TABS.ScrollToElement(Me, xArg, elem, increaseHeight)

    End Sub

    Function GetXOffSet(elem As HtmlElement) As Integer
        Try
            ' Adds each OffsetRectangle.Left up the OffsetParent chain to get the element's left
            ' position on the page. The loop ends when reading the next parent throws, which
            ' happens once the chain reaches Nothing. Example: 10 plus a parent's 20 plus a
            ' grandparent's 5 gives 35.
            Dim iOffset As Integer = elem.OffsetRectangle.Left
            Dim hElemParent As HtmlElement = elem.OffsetParent
            Dim bDone As Boolean = False
            Do Until bDone
                Try
                    iOffset += hElemParent.OffsetRectangle.Left
                    hElemParent = hElemParent.OffsetParent
                Catch ex As Exception
                    bDone = True
                End Try
            Loop
            Return iOffset
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    Function GetYOffSet(elem As HtmlElement) As Integer
        Try
            ' The vertical twin of GetXOffSet: the Top values are summed up the OffsetParent chain
            ' until reading the next parent throws.
            Dim iOffset As Integer = elem.OffsetRectangle.Top
            Dim hElemParent As HtmlElement = elem.OffsetParent
            Dim bDone As Boolean = False
            Do Until bDone
                Try
                    iOffset += hElemParent.OffsetRectangle.Top
                    hElemParent = hElemParent.OffsetParent
                Catch ex As Exception
                    bDone = True
                End Try
            Loop
            Return iOffset
        Catch ex As Exception
        End Try

    End Function

    Private Function ReplaceImgTag(ByVal document As HtmlDocument) As HtmlDocument
        Try
            Dim imgCount As String
            ' Every image's src is pointed at the Emotions folder beside the executable, keeping
            ' only the text after the last "/". Example: "images/smile.png" becomes "<exe
            ' folder>\Emotions\smile.png". A src with no "/" is kept whole (InStrRev gives 0, so
            ' Mid starts at 1).
            Dim emotePath As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\Emotions\"
            For Each hElem As HtmlElement In document.Images
                imgCount = Mid(hElem.GetAttribute("src"), InStrRev(hElem.GetAttribute("src"), "/") + 1)
                hElem.SetAttribute("src", emotePath & imgCount)
            Next
            Return document
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    Public Sub ChangeMsgtimeColor(xArg As ExtendsChatArgs)
        Try
            If IsWebBrowserDisposed(True) Then Exit Sub
            ' Orange-marked messages of the chat get the "lock" bullet in sealed chats and "read"
            ' otherwise. The chat is then removed from OrangeMessageCollection, so a second call
            ' finds no list.
            If ICHAT_TABS.GetDocumentBody(Me, xArg) IsNot Nothing Then
                Dim lst As List(Of String) = OrangeMessageCollection.GetOrangeMessages(xArg.Key)
                If lst Is Nothing Then Exit Sub
                Dim bulletStatus As String = IIf(xArg.IsSeal, "lock", "read")
                For Each id In lst
                    ChangeBulletStatus(xArg, id, bulletStatus)
                Next
                OrangeMessageCollection.RemoveUser(xArg.Key)
            End If
            ' Done whether or not the page body was there: the title-bar count drops the chat, and
            ' the chat leaves OrangeChatHelper.
            If TitlebarChatCount.CheckUserExists(xArg.Key) Then
                TitlebarChatCount.ReplaceUser(xArg.Key)
                frmMain.ChangeTitleInTaskBar(False)
            End If
            OrangeChatHelper.RemoveChat(xArg.Key)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub SetsealedMessage(xArg As ExtendsChatArgs, id As String)
        Try
            ' The bullet element "b_" & id gets the lock class and image. A missing element ends
            ' in the empty Catch, and the page stays unchanged.
            webChat.Document.Body.Document.GetElementById(String.Concat("b_", id)).SetAttribute("className", "bullet lock_bullet")
            webChat.Document.Body.Document.GetElementById(String.Concat("b_", id)).InnerHtml = HtmlHelper.GetBulletImage("", "lock")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SetNondeliveredMessage(xArg As ExtendsChatArgs, id As String)
        Try
            ' The bullet element "b_" & id gets the non-delivered image with its "Not delivered
            ' yet!" text.
            webChat.Document.Body.Document.GetElementById(String.Concat("b_", id)).InnerHtml = HtmlHelper.GetBulletImage("Not delivered yet!", "non-delivered")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A deletion (an edit with an empty body) from the other side or the own other device: the
    ''' bubble shows that the message was removed. The log row goes in SaveLogFirst.
    ''' </summary>
    Private Sub DeleteMessage(xArg As ExtendsChatArgs, msg As Message, isIncoming As Boolean)
        Try
            ' Needs the replaced message's id. The bubble is found as "c_" & that id.
            If msg.XReplace Is Nothing OrElse String.IsNullOrEmpty(msg.XReplace.Id) Then Exit Sub
            Dim elementID As String = "c_" & msg.XReplace.Id
            ' If the user is editing that very message, the edit is cancelled before anything
            ' else, even when the page is gone.
            If xArg.EditMsgID = elementID Then CancelEditMessage()
            If IsWebBrowserDisposed(True) OrElse webChat.Document Is Nothing Then Exit Sub
            Dim ele As HtmlElement = webChat.Document.GetElementById(elementID)
            If ele Is Nothing Then Exit Sub
            ' The sender-name HTML already in the bubble is kept. The rest is replaced by a delete
            ' bullet, the translated removal text and the delete style.
            Dim name As String = StringHelper.GetNameHtml(ele.InnerHtml)
            Dim emo As String = CStr(ICHAT_DESIGN.GetBubbleBulletMessage("", "edit_bullet", "", HtmlHelper.GetBulletImage("", "delete"), "edit-bubble-emotion delete-bubble-emotion", False, #1/1/1900#, "", "", False))
            ele.InnerHtml = name & emo & ChangeLanguageForText("This message has been removed")
            ele.Style = ICHAT_DESIGN.GetDeleteMessageInlineStyle()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Read messages keep their orange time a few seconds, then turn to read.</summary>
    Private Sub StartOrangeTimer(xArg As ExtendsChatArgs)
        Try
            ' While _tmrOrange is set, later calls do nothing. The one-shot 3-second timer fires
            ' on a pool thread, so the end step is queued onto the UI thread.
            If _tmrOrange IsNot Nothing Then Exit Sub
            _tmrOrange = New System.Timers.Timer(3000) With {.AutoReset = False}
            AddHandler _tmrOrange.Elapsed, Sub()
                                               If IsDisposed Then Exit Sub
                                               BeginInvoke(New MethodInvoker(Sub() ICHAT_TABS.EndOrangeTimer(Me, xArg)))
                                           End Sub
            _tmrOrange.Start()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetBrowserDocumentText() As String
        Return ICHAT_TABS.GetBrowserDocumentText()
    End Function

    ''' <summary>The single-window view lists the chats with new messages on the page.</summary>
    Public Sub SingleViewDisplayNewMessageNotification()
        Try
            ' Only the single-window view runs the page's "displaynewmessagenotification" script.
            If Not IS_SINGLE_WINDOW_VIEW OrElse IsWebBrowserDisposed(True) OrElse webChat.Document Is Nothing Then Exit Sub
            webChat.Document.InvokeScript("displaynewmessagenotification")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Scrolling upward: the earlier messages load once the scrolling has rested a second.</summary>
    Public Sub StartPreviousMessageTimer(xArg As ExtendsChatArgs)
        Try
            ' While a timer is pending, later calls do nothing and do not restart it, so it fires
            ' one second after the first call. _tmrPrevMessage is cleared on firing, before the
            ' scroll handler is queued on the UI thread, so the next scroll can start a new timer.
            If xArg Is Nothing OrElse _tmrPrevMessage IsNot Nothing Then Exit Sub
            _tmrPrevMessage = New System.Timers.Timer(1000) With {.AutoReset = False}
            AddHandler _tmrPrevMessage.Elapsed, Sub()
                                                    _tmrPrevMessage = Nothing
                                                    If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
                                                    BeginInvoke(New MethodInvoker(Sub() WebChat_OnScroll(xArg)))
                                                End Sub
            _tmrPrevMessage.Start()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Scrolled to the end of a tab: its arrows go and its new messages count as read.</summary>
    Public Sub OnWebTabScrollToBottom(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            StopBlinkingArrow(xArg, True, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>A line of the chat's own (a member left, a status) shown on the right side.</summary>
    Public Sub ShowMessageToRightSide(xArg As ExtendsChatArgs, message As String, Optional saveLog As Boolean = False, Optional messageDate As Date = #1/1/1900#, Optional messageID As String = "")
        Try
            If xArg Is Nothing Then Exit Sub
            ' The default 1/1/1900 date, or any year up to 1900, means "now".
            If messageDate.Year <= 1900 Then messageDate = Now
            ' The text is HTML-encoded, so markup in it shows literally. The log, when asked for,
            ' keeps the raw text and marks it as a right-side notification.
            AppendHtml(xArg.Key, ICHAT_DESIGN.GetNotificationMessage(messageID, System.Net.WebUtility.HtmlEncode(message), messageDate), messageID)
            If saveLog Then Actions.SaveLog(messageDate, ExClient.Client().Displayname, xArg.Key, message, messageID, xArg.IsChatRoom, isRightSideNotify:=True)
            ScrollToBottom(xArg, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The status mark (online, idle, offline) of a group member, as an image source.</summary>
    Public Function GetStatusImagePath(u As OM.User.UserInfo) As String
        ' The user's status class picks the embedded image; any class other than online or idle
        ' gives the offline image.
        Select Case BrowserHelper.GetUserStatusHtmlClass(u)
            Case "useronline-icon"
                Return HtmlHelper.EmbedImageToSourcePath(My.Resources.useronline1, "useronline1.png")
            Case "useridle-icon"
                Return HtmlHelper.EmbedImageToSourcePath(My.Resources.useridle2, "useridle2.png")
            Case Else
                Return HtmlHelper.EmbedImageToSourcePath(My.Resources.useroffline1, "useroffline1.png")
        End Select
    End Function

    ''' <summary>Files of a drag that ended elsewhere are forgotten.</summary>
    Public Sub ClearDroppingFiles()
        dropFiles = Nothing
    End Sub

    ''' <summary>
    ''' Forwards the builder's comma-joined ids to the string version.
    ''' </summary>
    Public Sub AddUnReadMessageID(xArg As ExtendsChatArgs, messageIDs As System.Text.StringBuilder)
        AddUnReadMessageID(xArg, messageIDs.ToString())
    End Sub

    ''' <summary>
    ''' Forwards the builder's comma-joined ids to the string version.
    ''' </summary>
    Public Sub AddAllUnReadMessageID(xArg As ExtendsChatArgs, messageIDs As System.Text.StringBuilder)
        AddAllUnReadMessageID(xArg, messageIDs.ToString())
    End Sub

End Class
