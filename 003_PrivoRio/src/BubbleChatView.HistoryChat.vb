' Builds the HTML for chat bubbles in the bubble-style chat view: a sent file bubble, incoming and
' outgoing group-chat messages, and any message replayed from history. Each method works out CSS
' classes, status bullet images and header fragments, then passes them to shared builders such as
' GetMessageHTML and GetBubbleBulletMessage and to helpers on BrowserHelper and HtmlHelper,
' returning the markup as a string. replyMessageID also acts as a message-kind code that adds
' classes, moves quoted text after the body, or suppresses the multi-selection markup.
' GetHistoryChat sets xArg.ChatTime and compares each message's date with xArg.PreviousDate, so
' the date dividers it emits depend on the order in which history is fed in. The three builders
' other than AppendFile catch exceptions, log them and then return Nothing.
Imports OM.Common.Helper
Imports OM.Common.Extension
Imports OM.Common.Helper.HtmlHelper
Imports OM.Common
Imports OM.OMDB

Partial Public Class BubbleChatView
    Implements IChatView

    ''' <summary>
    ''' Append file message
    ''' </summary>
    ''' <param name="sentDate">message sent date time</param>
    ''' <param name="hash">message hash code</param>
    ''' <param name="readImg">status image</param>
    ''' <param name="fileHTML">file or image html data</param>
    ''' <param name="sameUser">same user or different user message</param>
    ''' <param name="fileDescription">image or file description</param>
    Public Function AppendFile(ByVal sentDate As DateTime, ByVal hash As String, ByVal readImg As String,
                                          ByVal fileHTML As String, ByVal sameUser As Boolean,
                                          ByVal fileDescription As String, Optional ByVal isChatRoom As Boolean = False,
                                          Optional ByVal msgDt As DateTime = #1/1/1900#, Optional ByVal xArg As ExtendsChatArgs = Nothing, Optional replyMessageID As String = "") As String Implements IChatView.AppendFile

        ' The whole bubble is built in one StringBuilder: the opening div, an optional name
        ' header, the file markup, the bullet, the description, optional workflow markup, the
        ' closing div, and then the reactions and separator placed after the bubble.
        Dim str As New Text.StringBuilder
        With str

            ' The bullet is built for the local user, using the client's own display name.
            ' xArg?.Key passes Nothing instead of throwing when no extended args are given.
            Dim bulletresult As String = GetBubbleBulletMessage(hash, "filebullet", "", readImg, "",
                                                                isChatRoom, sentDate, xArg?.Key, ExClient.Client.Displayname,)
            Dim bubbleClass As String = String.Empty

            If Not String.IsNullOrEmpty(fileHTML) Then

                ' The big-image classes are added only when the file markup carries the exact
                ' class text "small_file big_file". Any other file HTML, or an empty string,
                ' leaves bubbleClass empty.
                If fileHTML.Contains("small_file big_file") Then
                    bubbleClass = " img-message big-img"
                    ' A description under a big image adds the extra img-message-desc class. A
                    ' description on a non-image file adds no class, although
                    ' GetFileDescriptionHtmlForBubble still receives it below.
                    If Not String.IsNullOrEmpty(fileDescription) Then
                        bubbleClass += " img-message-desc"
                    End If
                End If

            End If

            ' The id c_{hash} identifies the bubble element. Consecutive messages from the same
            ' user get hide_message_arrow so only the first bubble in a run shows the arrow.
            ' bubbleClass already starts with a space when set, so it joins the class list
            ' cleanly.
            .AppendFormat("<div id='c_{0}' class='message my-message {1}{2}'>", hash, IIf(sameUser, "hide_message_arrow", ""), bubbleClass)
            ' The display-name header appears only on the first bubble of a run from the same
            ' user.
            If Not sameUser Then .Append(GetDisplaynameHTML(ExClient.Client.Displayname, sentDate))
            .Append(fileHTML).Append(bulletresult)
            .Append(GetFileDescriptionHtmlForBubble(fileDescription, fileHTML))

            ' Only code "5" changes the file bubble; it adds the workflow markup inside the
            ' bubble, before the closing div. Every other code, including an empty string, adds
            ' nothing.
            Select Case replyMessageID
                Case "5"
                    .Append(BrowserHelper.GetWorkflowHtml())
            End Select

            .Append("</div>").Append(vbCrLf)


            ' Reactions and the separator are written after the closing div, so they sit outside
            ' the bubble element rather than inside it.
            .Append(BrowserHelper.GetReactedEmojiHtml(hash))
            .Append("<div class='sep'></div>")
        End With

        Return str.ToString()

    End Function

    ''' <summary>
    ''' Builds one incoming group-chat message. It resolves the code in replyMessageID, adds the
    ''' sender's name and avatar when the previous message came from someone else, and prepends the
    ''' multi-selection markup unless the message is an answer.
    ''' </summary>
    Public Function GetGroupchatIncomingMessage(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs,
                                     ByVal messageID As String, ByVal sameUser As Boolean,
                                     ByVal displayName As String, ByVal receivedDate As DateTime,
                                     ByVal bulletStyle As String, ByVal readImg As String,
                                     ByVal textStyle As String, ByVal content As String,
                                     Optional ByVal replyMessage As String = "",
                                     Optional ByVal forwardMessage As String = "",
                                     Optional ByVal ackMessage As String = "",
                                     Optional ByVal isRTLLanguage As Boolean = False,
                                     Optional ByVal fileDescription As String = "",
                                     Optional ByVal customCss As String = "",
                                     Optional replyMessageID As String = "") As String Implements IChatView.GetGroupchatIncomingMessage
        Try

            Dim html As String
            Dim messageSelectionHtml As String

            Dim userAvatar As String = String.Empty
            messageSelectionHtml = String.Empty

            Dim userInfoHtml As String = String.Empty
            Dim isAnswerMessage As Boolean

            ' Of the codes checked, only "4" and "6" change anything here. "4" marks an answer
            ' message, which drops the selection markup, and "6" appends important-message to the
            ' CSS passed to GetMessageHTML. Code "1" is matched but left as a no-op.
            If Not String.IsNullOrEmpty(replyMessageID) Then

                Select Case replyMessageID

                    Case "1"

                    Case "4"
                        isAnswerMessage = True

                    Case "6"
                        customCss &= " important-message"

                End Select

            End If

            If Not sameUser Then
                ' The name header and avatar are built only when this message starts a new run.
                ' xArg.Gcolor is read with the display name to colour the name.
                userInfoHtml = GetNameHtml(displayName, receivedDate, xArg.Gcolor(displayName))

                ' The user is looked up by display name. Whatever GetUserByName returns, including
                ' no match, is handed to GetUserProfileHtml together with the name.
                Dim luser As LUser = UserCollection.GetUserByName(displayName)
                userAvatar = GetUserProfileHtml(luser, displayName)
            End If

            If Not isAnswerMessage Then
                messageSelectionHtml = BrowserHelper.GetMultiSelectionMessageHtml(xArg, messageID)
            End If

            ' The body is assembled as reply quote, then content, then forwarded text. The literal
            ' arguments fix the bullet class to "bullet" and leave the unused slots empty.
            html = GetMessageHTML(xArg, displayName, replyMessage & content & forwardMessage,
                                              messageID, "bullet", bulletStyle,
                                              readImg, sameUser, receivedDate, ackMessage,
                                              True, "", False, "", "", fileDescription, userInfoHtml,
                                              customCss, userAvatar)

            ' The selection markup goes in front of the bubble, so it is a sibling element and not
            ' part of the message div.
            html = messageSelectionHtml & html

            Return html
        Catch ex As Exception
            ' After logging, execution falls through to End Function, so the caller receives
            ' Nothing rather than an empty string.
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds one outgoing group-chat message. It follows the same steps as the incoming version
    ''' but has no forwardMessage parameter, so only the reply quote is put in front of the content.
    ''' </summary>
    Public Function GetGroupchatOutgoingMessage(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs,
                                     ByVal messageID As String, ByVal sameUser As Boolean,
                                     ByVal displayName As String, ByVal sentDate As DateTime,
                                     ByVal bulletStyle As String, ByVal readImg As String,
                                     ByVal textStyle As String, ByVal content As String,
                                     Optional ByVal replyMessage As String = "",
                                     Optional ByVal ackMessage As String = "",
                                     Optional ByVal isRTLLanguage As Boolean = False,
                                     Optional ByVal fileDescription As String = "",
                                     Optional ByVal customCss As String = "",
                                     Optional replyMessageID As String = "") As String Implements IChatView.GetGroupchatOutgoingMessage
        Try

            Dim html As String
            Dim messageSelectionHtml As String

            Dim userAvatar As String = String.Empty
            messageSelectionHtml = String.Empty

            Dim userInfoHtml As String = String.Empty
            Dim isAnswerMessage As Boolean

            ' The codes work as in the incoming builder: "4" suppresses the selection markup, "6"
            ' adds important-message, and "1" does nothing.
            If Not String.IsNullOrEmpty(replyMessageID) Then

                Select Case replyMessageID

                    Case "1"

                    Case "4"
                        isAnswerMessage = True

                    Case "6"
                        customCss &= " important-message"

                End Select

            End If

            ' Name and avatar are built the same way for outgoing messages, keyed by the
            ' displayName argument, and only when the message starts a new run.
            If Not sameUser Then
                userInfoHtml = GetNameHtml(displayName, sentDate, xArg.Gcolor(displayName))
                Dim luser As LUser = UserCollection.GetUserByName(displayName)
                userAvatar = GetUserProfileHtml(luser, displayName)
            End If

            If Not isAnswerMessage Then
                messageSelectionHtml = BrowserHelper.GetMultiSelectionMessageHtml(xArg, messageID)
            End If

            ' Unlike the incoming builder, nothing is appended after the content.
            html = GetMessageHTML(xArg, displayName, replyMessage & content,
                                          messageID, "bullet", bulletStyle, readImg,
                                          sameUser, sentDate, ackMessage,
                                          True, "", False, "", "", fileDescription, userInfoHtml,
                                          customCss, userAvatar)

            html = messageSelectionHtml & html

            Return html
        Catch ex As Exception
            ' On error the method logs the exception and returns Nothing.
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' GetHistoryChat
    ''' </summary>
    Public Function GetHistoryChat(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs,
                            ByVal sameUser As Boolean,
                            ByVal chattime As DateTime, ByVal userID As Long,
                            ByVal type As String,
                            ByVal toName As String, ByVal fromName As String,
                            Optional ByVal msg As String = "",
                            Optional ByVal msgID As String = "",
                            Optional ByVal filestr As String = "",
                            Optional ByVal isUnread As Boolean = False,
                            Optional ByVal isEdit As Boolean? = False,
                            Optional ByVal isApiNotify As Boolean? = False,
                            Optional ByVal apiColor As String = "",
                            Optional ByVal apiTitle As String = "",
                            Optional ByVal isDelivered As Boolean? = False,
                            Optional ByVal isServerDelivered As Boolean? = False,
                            Optional ByVal isVoicecall As Boolean? = False,
                            Optional ByVal isGroupChatSubject As Boolean = False,
                            Optional ByVal fileName As String = "",
                            Optional ByVal isRightSideNotify As Boolean = False,
                            Optional ByVal msgformat As String = "",
                            Optional ByVal replyMessageID As String = "",
                            Optional ByVal fileAttachedPath As String = "",
                            Optional ByVal isAcknowledgement As Boolean? = False,
                            Optional ByVal ackUsers As String = "",
                            Optional ByVal isAcknowledged As Boolean? = False,
                            Optional ByRef jMessage As JsonMessage = Nothing,
                            Optional isPluginFile As Boolean = False,
                            Optional fileDescription As String = "",
                            Optional isHtml As Boolean = False,
                            Optional ByVal fileMode As String = "",
                            Optional ByVal remoteServerID As Long = 0,
                            Optional ByVal reactedUsers As String = "",
                            Optional ByVal votedUsers As String = "") As String Implements IChatView.GetHistoryChat

        ' html accumulates the output. A date header is appended first, then the message markup,
        ' except in the subject branch, which assigns html instead of appending.
        Dim html As String = String.Empty

        Dim str As String

        Dim bulletstyle As String = String.Empty
        Dim emojiString As String = String.Empty
        Dim filebulletclass As String = String.Empty
        Dim bullet As String

        ' Set only for file messages whose fileMode marks them as too large. It forces the "error"
        ' bullet and skips all later bullet and edit handling.
        Dim isLargerThanFileSize As Boolean
        Dim isHtmlMessage As Boolean

        Dim isAnswerMessage As Boolean

        Dim replyMessage As String = String.Empty

        Dim forwardMessage As String = String.Empty
        Dim acknowledgement As String = String.Empty

        Dim isStarredMessage As Boolean = False

        Dim userAvatar As String = String.Empty

        Dim messageSelectionHtml As String
        messageSelectionHtml = String.Empty

        ' CSS classes passed to GetMessageHTML for the bubble itself. They are filled from the
        ' reply code, and for image files from the file description.
        Dim reply_bubbleclass As String = String.Empty

        Try
            ' The reply or forward markup is fetched once, for any non-empty code. The Select
            ' below then decides whether that markup goes before the body (replyMessage) or after
            ' it (forwardMessage).
            If Not String.IsNullOrEmpty(replyMessageID) Then

                replyMessage = HtmlHelper.GetReplyMessage(xArg, jMessage, msg, userID, xArg.Key, replyMessageID,
                                                          xArg.Gcolor, "", chatForm, Nothing, type,
                                                          fileAttachedPath, msgID, , , remoteServerID,
                                                          fromName, toName, votedUsers)

                Select Case replyMessageID

                    Case "1"

                        ' For code "1" the fetched markup is moved into forwardMessage, so it is
                        ' rendered after the body. If that markup is an image file, the bubble
                        ' also takes the image CSS for the file description.
                        forwardMessage = replyMessage
                        replyMessage = String.Empty

                        If RegexHelper.IsImageFileMessage(forwardMessage) Then
                            reply_bubbleclass = Actions.GetFileImageCss(fileDescription)
                        End If

                    ' Codes "5" and "7" also move the markup after the body, but they add no image
                    ' CSS.
                    Case "5", "7"

                        forwardMessage = replyMessage
                        replyMessage = String.Empty

                    ' An answer message keeps its markup in front of the body. It also skips the
                    ' selection markup and the local-path conversion later on.
                    Case "4"
                        isAnswerMessage = True

                    Case "6"
                        reply_bubbleclass &= " important-message"

                End Select
                ' When jMessage is set, its Message replaces msg, so the body and subject rendered
                ' below come from it rather than from the msg argument.
                If jMessage IsNot Nothing Then msg = jMessage.Message
            End If

            If Not String.IsNullOrEmpty(filestr) Then
                ' The match is exact and case-sensitive, and it is checked only when filestr is
                ' non-empty.
                If fileMode = "larger file size" Then
                    isLargerThanFileSize = True
                End If
            End If


            'Check isStarred
            isStarredMessage = StarredMessagesHelper.CheckMessageExists(msgID)

            ' Both nullable flags are pinned to False here, so the OrElse and = True tests below
            ' always see a real value instead of Nothing.
            If Not isDelivered.HasValue Then isDelivered = False

            If Not isServerDelivered.HasValue Then isServerDelivered = False

            ' Default bullet: group chats and chat rooms start at server-delivered, one-to-one
            ' chats at read, and oversize files at error. Later branches may replace this default
            ' only when the file is not oversize.
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                bullet = HtmlHelper.GetBulletImage(, IIf(isLargerThanFileSize, "error", "server-delivered"))
            Else
                bullet = HtmlHelper.GetBulletImage(, IIf(isLargerThanFileSize, "error", "read"))
            End If


            ' A Nothing value in isAcknowledgement is treated as False by If, so no
            ' acknowledgement bullet is built.
            If isAcknowledgement Then
                Dim ackClass As String

                ' The first choice uses isAcknowledged (Nothing counts as not acknowledged) and
                ' the S or R type. For group chats and chat rooms the block below overrides it.
                If Not isAcknowledged.GetValueOrDefault() Then
                    If type.Equals("S") Then
                        ackClass = "s-inactive"
                    Else
                        ackClass = "r-inactive"
                    End If
                Else
                    If type.Equals("S") Then
                        ackClass = "s-active"
                    Else
                        ackClass = "r-active"
                    End If
                End If

                ' In multi-user chats the state comes from ackUsers rather than isAcknowledged. A
                ' sent message is active once anyone is listed, and a received one is active only
                ' if the local user is listed.
                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then


                    If type.Equals("S") Then

                        If String.IsNullOrEmpty(ackUsers) Then
                            ackClass = "s-inactive"
                        Else
                            ackClass = "s-active"
                        End If

                    Else

                        ' The list is wrapped in semicolons so that the first entry also matches.
                        ' For example, ackUsers "A||1;B||2" and display name "B" give
                        ' ";A||1;B||2;", which contains ";B||", so the class is r-active. The name
                        ' must be followed directly by "||".
                        If String.IsNullOrEmpty(ackUsers) OrElse Not String.Format(";{0};", ackUsers).Contains(String.Format(";{0}||", ExClient.Client.Displayname)) Then
                            ackClass = "r-inactive"
                        Else
                            ackClass = "r-active"
                        End If


                    End If

                End If

                acknowledgement = GetAcknowledgementBulletImage(ackClass)
            End If

            ' For oversize files the error bullet stays and the edit handling is skipped,
            ' including the empty-edit early return.
            If Not isLargerThanFileSize Then
                If isUnread Then
                    ' For an unread sent message, a multi-user chat shows only server-delivered or
                    ' non-delivered. A one-to-one chat checks isDelivered before
                    ' isServerDelivered, so delivered wins when both are set.
                    If type.Equals("S") Then
                        If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                            If isDelivered OrElse isServerDelivered Then
                                bullet = HtmlHelper.GetBulletImage(, "server-delivered")
                            Else
                                bullet = HtmlHelper.GetBulletImage(, "non-delivered")
                            End If
                        Else
                            If isDelivered = True Then
                                bullet = HtmlHelper.GetBulletImage(, "delivered")
                            ElseIf isServerDelivered = True Then
                                bullet = HtmlHelper.GetBulletImage(, "server-delivered")
                            Else
                                bullet = HtmlHelper.GetBulletImage(, "non-delivered")
                            End If
                        End If

                    Else
                        bullet = HtmlHelper.GetBulletImage(, "unread")
                    End If
                Else
                    ' A message that is already read but still listed in
                    ' AckUnreadMessageCollection for this chat is shown with the unread bullet
                    ' again.
                    If type.Equals("R") Then
                        If AckUnreadMessageCollection.CheckMessageExists(xArg.Key, msgID) Then
                            bullet = HtmlHelper.GetBulletImage(, "unread")
                        End If
                    End If
                End If

                ' Normalised for the same reason as the delivery flags. apiColor is also turned
                ' from Nothing into empty text before it reaches the notification builder.
                If Not isEdit.HasValue Then isEdit = False
                If apiColor Is Nothing Then apiColor = String.Empty

                If isEdit = True Then
                    ' An edit that leaves neither text nor description returns an empty string, so
                    ' nothing is rendered for that entry.
                    If String.IsNullOrEmpty(msg) AndAlso String.IsNullOrEmpty(fileDescription) Then
                        Return String.Empty
                    End If
                    ' Edited messages swap to the edit bullet family using the same delivered,
                    ' server-delivered and unread rules as above. edit_bullet is added to the
                    ' bullet class as well.
                    bullet = HtmlHelper.GetBulletImage(, "edit")
                    If isUnread Then
                        If type.Equals("S") Then
                            If isDelivered Then
                                bullet = HtmlHelper.GetBulletImage(, "edit-delivered")
                            ElseIf isServerDelivered Then
                                bullet = HtmlHelper.GetBulletImage(, "edit-server-delivered")
                            Else
                                bullet = HtmlHelper.GetBulletImage(, "edit-non-delivered")
                            End If
                        Else
                            bullet = HtmlHelper.GetBulletImage(, "o_edit")
                        End If
                    Else
                        If type.Equals("R") Then
                            If AckUnreadMessageCollection.CheckMessageExists(xArg.Key, msgID) Then
                                bullet = HtmlHelper.GetBulletImage(, "o_edit")
                            End If
                        End If
                    End If
                    bulletstyle = " edit_bullet"
                End If

            End If

            ' Each message stores its own time on xArg.ChatTime. This method only reads
            ' PreviousDate and does not update it.
            xArg.ChatTime = chattime

            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                ' In multi-user chats, each message that starts a new run registers the sender
                ' through AddUserColor before Gcolor is read for the name header.
                If sameUser = False Then
                    BrowserHelper.AddUserColor(xArg, , fromName)
                End If
            End If


            '' set date divider 
            If xArg.PreviousDate.Year = 1900 OrElse DateDiff(DateInterval.Day, xArg.PreviousDate.Date, chattime.Date) <> 0 Then


                ' When TodayLogClick is set, no header is added and sameUser is left as passed.
                If Not xArg.TodayLogClick Then
                    ' After a date divider the next bubble always shows the name header again,
                    ' even when the sender did not change.
                    sameUser = False

                    If chattime.Date.Equals(Now.Date) Then

                        ' For today's messages in a non-plugin group chat, the header is skipped
                        ' when nothing came before it (year 1900). Every other chat, and any
                        ' earlier day, always gets the header.
                        If xArg.IsGroupChat AndAlso Not xArg.IsPluginGroupChat Then
                            If xArg.PreviousDate.Year <> 1900 Then html &= GetDateHeaderBox(chattime)
                        Else
                            html &= GetDateHeaderBox(chattime)
                        End If
                    Else
                        html &= GetDateHeaderBox(chattime)

                    End If
                End If


            End If


            ' The subject keeps the text as it is before emoji replacement, and it is HTML-encoded
            ' later.
            Dim subjectText As String = msg
            If isPluginFile Then
                ' Plugin files bypass every other body conversion and use the plugin renderer on
                ' msg.
                str = HtmlHelper.GetPluginFileHTML(msg, False)
            Else

                If Not isVoicecall.GetValueOrDefault() Then

                    If String.IsNullOrEmpty(filestr) Then
                        ' Plain text passes through emoji and PRE conversion first, then a chain
                        ' of string replacements. The order matters because each step works on the
                        ' output of the step before it.
                        msg = ReplaceEmojiSymbolToImage(msg)
                        str = ReplaceToPRE(msg, , isHtmlMessage)
                        ' A Nothing value in isApiNotify makes this comparison Nothing, which If
                        ' treats as False, so such a message takes the Else conversion path but is
                        ' then rendered as a normal bubble below.
                        If isApiNotify = False Then

                            str = ReplaceAMP(str)
                            str = ReplaceCurrencySign(str)

                            'Register
                            str = ReplaceRegisteredSign(str)

                            str = Pathing.ConvertUrlsToLinks(str)

                            ' Answer messages keep local paths as plain text; every other message
                            ' converts them to links.
                            If Not isAnswerMessage Then
                                str = Pathing.ConvertLocalPath(str)
                            End If

                            str = PluginReplaceMessage.ReplaceMessage(str)

                            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                                ' Names are turned into links only in group chats and chat rooms.
                                str = Pathing.ConvertNameToLink(str)
                            End If

                        Else
                            ' API notifications use ConvertUrl instead of ConvertUrlsToLinks and
                            ' always link names, whatever the chat type.
                            str = Pathing.ConvertUrl(str)
                            str = Pathing.ConvertLocalPath(str)
                            str = Pathing.ConvertNameToLink(str)

                        End If

                        'Register
                        str = ReplaceRegisteredSign(str)
                    Else
                        ' For file messages, the prepared file markup becomes the body unchanged,
                        ' and filebullet is added to the bullet class.
                        str = filestr
                        filebulletclass = " filebullet"
                        If RegexHelper.IsImageFileMessage(str) Then
                            ' Plain '=' here replaces any class set from replyMessageID, so
                            ' important-message from code "6" is added again.
                            reply_bubbleclass = Actions.GetFileImageCss(fileDescription) & If(replyMessageID = "6", " important-message", "")
                        End If

                    End If
                Else
                    ' Voice-call entries keep msg unchanged. GetVoiceMessage renders them later in
                    ' the S or R branch.
                    str = msg
                End If
            End If


            ' Sent ("S") and all other types go through matching branches that differ only in
            ' trivial argument spacing. Keep edits to both branches in step.
            If type.Equals("S") Then
                If isApiNotify = True Then

                    ' A notification with no title falls back to the sender's name.
                    If String.IsNullOrEmpty(apiTitle) Then apiTitle = fromName

                    Dim ackBullet As String = String.Empty
                    Dim ackButton As String = String.Empty

                    If Not String.IsNullOrEmpty(acknowledgement) Then
                        ackBullet = GetAckBubbleBulletMessage(xArg, msgID, acknowledgement, chattime, , xArg.IsChatRoom OrElse xArg.IsGroupChat, fromName, ackUsers)

                        ' The acknowledge button is added only while the acknowledgement class is
                        ' r-inactive. The table name for it is derived from the message time.
                        If StringHelper.GetClassnameFromHTML(acknowledgement) = "r-inactive" Then
                            ackButton = GetAckButton(xArg, msgID, OMLOGDB.CTableName(chattime))
                        End If

                    End If


                    ' The notification element uses the same c_{msgID} id form as a normal bubble.
                    html &= ApiNotification.GetNotificationMessage(apiTitle, chattime,
                                                              str, apiColor, String.Format("c_{0}", msgID),
                                                              True, msgID, ackBullet, ackButton, reactedUsers, xArg.Key)
                    fromName = String.Empty

                Else
                    If isRightSideNotify Then
                        html &= BrowserHelper.GetRightSideHtml(msg, Modcommon.IsTaskMsg(msg), chattime,
                                                               fromName, )
                    Else

                        If isGroupChatSubject = True Then
                            ' Assigning rather than appending discards any date header built
                            ' above, so the subject renders alone. The text is encoded before
                            ' newlines become <br> and URLs are converted.
                            html = String.Format("<div id='subject_{1}' class='subject'>{0}</div>", OM.Common.Func.HttpHtmlEncode(subjectText), xArg.Key)
                            html = StringHelper.ReplaceNewlineToBR(html)
                            html = Pathing.ConvertUrl(html)

                            ' The subject image is looked for in TEMP_PATH under fileName. A tab
                            ' title and image change is scheduled only when that file exists, and
                            ' the task key includes xArg.Key so each chat has its own entry.
                            Dim filepath As String = IO.Path.Combine(TEMP_PATH, fileName)

                            If IO.File.Exists(filepath) Then

                                ToDoIntervalTask.Add(String.Format("TitleImageChange_{0}", xArg.Key), AddressOf BrowserHelper.ChangeTabTitleAndImage,
                                                 1, xArg.Key, chatForm.Text, filepath)

                            End If

                        Else

                            ' A Nothing value in isVoicecall counts as False here, so the entry is
                            ' rendered as an ordinary bubble.
                            If isVoicecall Then
                                html &= GetVoiceMessage(str, chattime)
                            Else

                                Dim userInfoHtml As String = String.Empty

                                ' The name header appears on the first message of a run. The
                                ' avatar is added only in group chats and chat rooms.
                                If Not sameUser Then
                                    userInfoHtml = GetNameHtml(fromName, chattime, xArg.Gcolor(fromName))

                                    If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                                        Dim luser As LUser = UserCollection.GetUserByName(fromName)
                                        userAvatar = GetUserProfileHtml(luser, fromName)
                                    End If

                                End If

                                ' The selection markup is prepended as a sibling, except for
                                ' answer messages.
                                If Not isAnswerMessage Then
                                    html &= BrowserHelper.GetMultiSelectionMessageHtml(xArg, msgID)
                                End If

                                ' Reply markup comes before the body and forwarded markup after
                                ' it. Acknowledgement and starred state, bubble classes and
                                ' reactions are all passed in, and the multi-user flag decides how
                                ' ackUsers is used.
                                html &= GetMessageHTML(xArg, fromName, replyMessage & str & forwardMessage,
                                                       msgID, "bullet " & bulletstyle & filebulletclass, , bullet, sameUser,
                                                        chattime, acknowledgement,
                                                        (xArg.IsChatRoom OrElse xArg.IsGroupChat), ackUsers,
                                                        isStarredMessage, "", "", fileDescription, userInfoHtml,
                                                        reply_bubbleclass, userAvatar, , , , reactedUsers)

                            End If
                        End If

                    End If
                End If
            Else
                'Same User R
                If isApiNotify = True Then
                    ' A received API notification is built exactly like a sent one, with the same
                    ' title fallback and acknowledge button rule.
                    If String.IsNullOrEmpty(apiTitle) Then apiTitle = fromName

                    Dim ackBullet As String = String.Empty
                    Dim ackButton As String = String.Empty

                    If Not String.IsNullOrEmpty(acknowledgement) Then
                        ackBullet = GetAckBubbleBulletMessage(xArg, msgID, acknowledgement, chattime, , xArg.IsChatRoom OrElse xArg.IsGroupChat, fromName, ackUsers)

                        If StringHelper.GetClassnameFromHTML(acknowledgement) = "r-inactive" Then
                            ackButton = GetAckButton(xArg, msgID, OMLOGDB.CTableName(chattime))
                        End If

                    End If


                    ' The notification reuses the c_{msgID} id, so it can be found the same way as
                    ' a normal bubble.
                    html &= ApiNotification.GetNotificationMessage(apiTitle, chattime,
                                                                   str, apiColor, String.Format("c_{0}", msgID),
                                                                   True, msgID, ackBullet, ackButton, reactedUsers, xArg.Key)
                    fromName = String.Empty

                Else

                    ' Right-side notices use msg as it stands after reply handling, not the
                    ' converted body.
                    If isRightSideNotify = True Then
                        html &= BrowserHelper.GetRightSideHtml(msg, Modcommon.IsTaskMsg(msg), chattime,
                                                               fromName)
                    Else

                        If isGroupChatSubject = True Then
                            ' As in the sent branch, the subject replaces any date header and may
                            ' schedule a tab title and image change.
                            html = String.Format("<div id='subject_{1}' class='subject'>{0}</div>", OM.Common.Func.HttpHtmlEncode(subjectText), xArg.Key)
                            html = StringHelper.ReplaceNewlineToBR(html)
                            html = Pathing.ConvertUrl(html)

                            Dim filepath As String = IO.Path.Combine(TEMP_PATH, fileName)

                            If IO.File.Exists(filepath) Then

                                ToDoIntervalTask.Add(String.Format("TitleImageChange_{0}", xArg.Key), AddressOf BrowserHelper.ChangeTabTitleAndImage,
                                             1, xArg.Key, chatForm.Text, filepath)

                            End If

                        Else

                            If isVoicecall Then
                                html &= GetVoiceMessage(str, chattime)
                            Else

                                Dim userInfoHtml As String = String.Empty

                                ' Received messages follow the same name and avatar rules as sent
                                ' ones.
                                If Not sameUser Then
                                    userInfoHtml = GetNameHtml(fromName, chattime, xArg.Gcolor(fromName))

                                    If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                                        Dim luser As LUser = UserCollection.GetUserByName(fromName)
                                        userAvatar = GetUserProfileHtml(luser, fromName)
                                    End If
                                End If

                                If Not isAnswerMessage Then
                                    html &= BrowserHelper.GetMultiSelectionMessageHtml(xArg, msgID)
                                End If


                                ' Same composition as the sent branch, so the bubble markup does
                                ' not depend on direction apart from the type-based bullet choice
                                ' made earlier.
                                html &= GetMessageHTML(xArg, fromName, replyMessage & str & forwardMessage,
                                                       msgID, "bullet " & bulletstyle & filebulletclass, , bullet, sameUser,
                                                        chattime, acknowledgement,
                                                       (xArg.IsChatRoom OrElse xArg.IsGroupChat), ackUsers,
                                                       isStarredMessage, "", "", fileDescription, userInfoHtml, reply_bubbleclass,
                                                       userAvatar, , , , reactedUsers)

                            End If
                        End If

                    End If

                End If
            End If


            ' The returned value is fixed here. Clearing html in Finally afterwards does not
            ' change what the caller gets.
            Return html
        Catch ex As Exception
            ' On error the exception is logged, and the function returns Nothing because no value
            ' is returned after the catch.
            OM.Common.Func.LogData(ex)
        Finally
            html = String.Empty
            bullet = String.Empty
        End Try

    End Function

End Class
