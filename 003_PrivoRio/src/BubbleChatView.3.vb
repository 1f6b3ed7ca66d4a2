' Builds the HTML for bubble-style chat entries. GetGalleryHistoryChat renders one history
' message: it picks the delivery, read, edit and acknowledgement bullets, adds a date header when
' the day changes, runs the text through formatting helpers, and then chooses notification,
' subject, voice-call or regular bubble markup. GetIncomingMessage and GetOutgoingMessage turn
' reply-type codes into CSS and multi-selection choices, then hand off to GetMessageHTML. The
' smaller functions build name, voice-call and notification markup. The gallery path reads
' xArg.GalleryPrevDate and writes xArg.GalleryChatTime, and every builder logs an exception and
' returns Nothing.
Imports ChatCommands.Plugins
Imports OM.Common
Imports OM.DragDrop
Imports OM.RD
Imports BELREDOR.RDPro
Imports OM.Snip

Partial Public Class BubbleChatView
    Implements IChatView

#Region "Private Function"

    ''' <summary>
    ''' Returns the HTML for one history message. It returns an empty string for an edited message
    ''' with no text and Nothing when an exception is caught. The content is assembled from the
    ''' reply markup, the transformed text and the reply suffix, in that order.
    ''' </summary>
    Public Function GetGalleryHistoryChat(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal sameUser As Boolean, ByVal chattime As DateTime, ByVal userID As Long, type As String, ByVal toName As String, ByVal fromName As String, Optional ByVal msg As String = "", Optional ByVal msgID As String = "", Optional ByVal filestr As String = "", Optional ByVal isUnread As Boolean = False, Optional ByVal isEdit As Boolean? = False, Optional ByVal isApiNotify As Boolean? = False, Optional ByVal apiColor As String = "", Optional ByVal apiTitle As String = "", Optional ByVal isDelivered As Boolean? = False, Optional isServerDelivered As Boolean? = False, Optional isVoicecall As Boolean? = False, Optional isGroupChatSubject As Boolean = False, Optional ByVal fileName As String = "", Optional ByVal isRightSideNotify As Boolean = False, Optional ByVal msgformat As String = "", Optional ByVal replyMessageID As String = "", Optional ByVal fileAttachedPath As String = "", Optional ByVal isAcknowledgement As Boolean? = False, Optional ByVal ackUsers As String = "", Optional ByVal isAcknowledged As Boolean? = False, Optional ByRef jMessage As JsonMessage = Nothing, Optional ByVal isPluginFile As Boolean = False, Optional ByVal fileDescription As String = "", Optional ByVal isHtml As Boolean = False, Optional remoteServerID As Long = 0, Optional votedUsers As String = "") As String
        ' Passed to ReplaceToPRE only; nothing below reads it.
        Dim txtleft As Boolean = False

        Dim htmlChat As String = String.Empty
        Dim filediv As String = String.Empty
        Dim replyMessage As String = String.Empty
        Dim replyMessageDiv As String = String.Empty
        Dim img As String
        Dim editbullet As String = String.Empty
        Dim ackImg As String = String.Empty
        Dim isStarred As Boolean = False
        Dim messageHeaderCustomCss As String = String.Empty
        Dim profileContent As String = String.Empty
        Try
            If Not String.IsNullOrEmpty(replyMessageID) Then
                ' The reply markup is built before anything else because jMessage is passed ByRef
                ' and may supply the message text used below.
                replyMessage = HtmlHelper.GetReplyMessage(xArg, jMessage, msg, userID, xArg.Key, replyMessageID, xArg.Gcolor, String.Empty, chatForm, Nothing, type, fileAttachedPath, msgID, False, False, remoteServerID, fromName, toName, votedUsers, False)
                ' replyMessageID acts as a type code here. For "1", "5" and "7" the reply markup
                ' moves after the content. Any other non-empty code keeps it in front. For
                ' example, "5" yields content followed by the reply div.
                Select Case replyMessageID
                    Case "1"
                        replyMessageDiv = replyMessage
                        replyMessage = String.Empty
                        ' Only code "1" checks whether the moved markup is an image file message;
                        ' if so, the header CSS comes from fileDescription.
                        If RegexHelper.IsImageFileMessage(replyMessageDiv) Then
                            messageHeaderCustomCss = GetFileImageCss(fileDescription)
                        End If
                    Case "5", "7"
                        replyMessageDiv = replyMessage
                        replyMessage = String.Empty
                End Select
                ' A non-null jMessage overrides the msg argument, so every later formatting step
                ' works on its text.
                If jMessage IsNot Nothing Then
                    msg = jMessage.Message
                End If
            End If

            isStarred = StarredMessagesHelper.CheckMessageExists(msgID)

            ' Missing delivery flags become False, so the bullet logic below treats them as not
            ' delivered.
            If Not isDelivered.HasValue Then
                isDelivered = False
            End If

            If Not isServerDelivered.HasValue Then
                isServerDelivered = False
            End If

            ' Default bullet: server-delivered in group chats and rooms, read in one-to-one chats.
            ' The unread and edit branches below may replace it.
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                img = GetBulletImage("", "server-delivered")
            Else
                img = GetBulletImage("", "read")
            End If

            ' "S" marks a message this user sent, so statuses take the s- prefix; any other type
            ' takes r-. The status is active when isAcknowledged is True.
            If isAcknowledgement Then
                Dim status As String
                If Not isAcknowledged.GetValueOrDefault() Then
                    If type.Equals("S") Then
                        status = "s-inactive"
                    Else
                        status = "r-inactive"
                    End If
                Else
                    If type.Equals("S") Then
                        status = "s-active"
                    Else
                        status = "r-active"
                    End If
                End If

                ' In group chats and rooms the status is recomputed from ackUsers and
                ' isAcknowledged is ignored. A sent message is active once anyone appears in
                ' ackUsers.
                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                    If type.Equals("S") Then
                        If String.IsNullOrEmpty(ackUsers) Then
                            status = "s-inactive"
                        Else
                            status = "s-active"
                        End If
                    Else
                        ' Wrapping ackUsers in semicolons and searching for ";name||" matches only
                        ' a whole entry name at the start of an entry. For example,
                        ' "Ann||x;Bob||y" becomes ";Ann||x;Bob||y;", which contains ";Bob||" for
                        ' Bob but not for "ob".
                        If Not String.IsNullOrEmpty(ackUsers) AndAlso
                            String.Format(";{0};", ackUsers).Contains(String.Format(";{0}||", ExClient.Client().Displayname)) Then
                            status = "r-active"
                        Else
                            status = "r-inactive"
                        End If
                    End If
                End If

                ackImg = GetAcknowledgementBulletImage(status)
            End If


            ' For unread sent messages the bullet shows delivery progress. Group chats show
            ' server-delivered when either flag is set. One-to-one chats prefer delivered over
            ' server-delivered over non-delivered. Unread incoming messages get the unread bullet.
            If isUnread Then
                If type.Equals("S") Then
                    If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                        If isDelivered OrElse isServerDelivered Then
                            img = GetBulletImage("", "server-delivered")
                        Else
                            img = GetBulletImage("", "non-delivered")
                        End If
                    Else
                        If isDelivered Then
                            img = GetBulletImage("", "delivered")
                        Else
                            If isServerDelivered Then
                                img = GetBulletImage("", "server-delivered")
                            Else
                                img = GetBulletImage("", "non-delivered")
                            End If
                        End If
                    End If

                Else
                    img = GetBulletImage("", "unread")
                End If
            Else
                ' A read incoming message still shows as unread while its ID is pending for this
                ' chat key in AckUnreadMessageCollection.
                If type.Equals("R") Then ' If incoming
                    If AckUnreadMessageCollection.CheckMessageExists(xArg.Key, msgID) Then
                        img = GetBulletImage("", "unread")
                    End If
                End If
            End If

            If Not isEdit.HasValue Then
                isEdit = False
            End If

            If apiColor Is Nothing Then
                apiColor = String.Empty
            End If

            ' An edited message with no text renders nothing. Otherwise the edit bullets follow
            ' the unread rules above, except that group chats are not handled separately here.
            If isEdit Then
                If String.IsNullOrEmpty(msg) Then
                    Return ""
                Else
                    img = GetBulletImage("", "edit")
                    If isUnread Then
                        If type.Equals("S") Then
                            If isDelivered Then
                                img = GetBulletImage("", "edit-delivered")
                            Else
                                If isServerDelivered Then
                                    img = GetBulletImage("", "edit-server-delivered")
                                Else
                                    img = GetBulletImage("", "edit-non-delivered")
                                End If
                            End If
                        Else
                            img = GetBulletImage("", "o_edit")
                        End If
                    Else
                        If type.Equals("R") Then ' If incoming
                            If AckUnreadMessageCollection.CheckMessageExists(xArg.Key, msgID) Then
                                img = GetBulletImage("", "o_edit")
                            End If
                        End If
                    End If
                    ' Appended to the bullet class passed to GetMessageHTML below.
                    editbullet = " edit_bullet"
                End If
            End If

            xArg.GalleryChatTime = chattime
            ' Registers a colour when the sender changes, so the Gcolor lookup for the name header
            ' finds an entry.
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                If Not sameUser Then
                    AddUserColor(xArg, Nothing, fromName)
                End If
            End If


            ' Year 1900 marks that no earlier message exists. A new day always resets sameUser so
            ' the name header appears again. The date header is added only if the classification
            ' name also differs; for example, with no previous message the header is always added.
            If xArg.GalleryPrevDate.Year = 1900 OrElse
                    DateDiff(DateInterval.Day, xArg.GalleryPrevDate.Date,
                             (chattime).Date) <> 0 Then
                sameUser = False
                If (xArg.GalleryPrevDate.Year = 1900 OrElse
                    Not GetClassifyHeaderName(xArg.GalleryPrevDate) = GetClassifyHeaderName(chattime)) Then
                    htmlChat &= GetClassifyDateHeaderBox(chattime)
                End If
            End If


            ' Keeps the text before emoji replacement, for the group subject branch.
            Dim subjectText As String = msg
            Dim actualMessage As String
            ' Content source, in priority order: plugin file HTML, then plain text, then filestr
            ' for file messages, then the raw text for voice calls.
            If isPluginFile Then
                actualMessage = CStr(GetPluginFileHTML(msg, False))
            Else
                If Not isVoicecall.GetValueOrDefault() Then
                    ' Plain text gets emoji images and PRE wrapping first. Ordinary messages then
                    ' get entity, currency, link, local-path and plugin replacements, with name
                    ' links only in group chats. API notifications get URL, path and name
                    ' conversion instead. The registered-sign replacement runs for both.
                    If String.IsNullOrEmpty(filestr) Then
                        msg = ReplaceEmojiSymbolToImage(msg)
                        actualMessage = ReplaceToPRE(msg, "", txtleft)
                        If Not isApiNotify Then
                            actualMessage = ReplaceAMP(actualMessage)
                            actualMessage = ReplaceCurrencySign(actualMessage)
                            actualMessage = ConvertUrlsToLinks(actualMessage)
                            actualMessage = ConvertLocalPath(actualMessage)
                            actualMessage = PluginReplaceMessage.ReplaceMessage(actualMessage)
                            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                                actualMessage = ConvertNameToLink(actualMessage)
                            End If
                        Else
                            actualMessage = ConvertUrl(actualMessage)
                            actualMessage = ConvertLocalPath(actualMessage)
                            actualMessage = ConvertNameToLink(actualMessage)
                        End If

                        actualMessage = ReplaceRegisteredSign(actualMessage)
                    Else
                        ' filestr is already markup and is used as is; the filebullet class marks
                        ' the bubble as a file.
                        actualMessage = filestr

                        filediv = " filebullet"
                        If RegexHelper.IsImageFileMessage(actualMessage) Then
                            messageHeaderCustomCss = GetFileImageCss(fileDescription)
                        End If
                    End If
                Else
                    actualMessage = msg
                End If
            End If

            ' The flags are tested in this order, so when several are set, API notification wins,
            ' then right-side notify, subject and voice call. Everything else becomes a regular
            ' bubble.
            If isApiNotify Then   'Platform notify or developers notify
                If String.IsNullOrEmpty(apiTitle) Then apiTitle = fromName
                htmlChat += ApiNotification.GetNotificationMessage(apiTitle, chattime, actualMessage, apiColor, $"c_{msgID}", True, msgID, "", "", "", "", False)
                fromName = String.Empty
            ElseIf isRightSideNotify Then
                htmlChat += GetRightSideHtml(msg, IsTaskMsg(msg), chattime, fromName, "")
            ElseIf isGroupChatSubject Then
                ' This assignment replaces htmlChat rather than appending to it, so any date
                ' header built above is dropped for subjects. The subject text is HTML-encoded
                ' before URLs are converted.
                htmlChat = String.Format("<div id='subject_{1}' class='subject'>{0}</div>", HttpHtmlEncode(subjectText), xArg.Key)
                htmlChat = ReplaceNewlineToBR(htmlChat)
                htmlChat = ConvertUrl(htmlChat)
                ' fileName is resolved against the temp folder. A tab title and image change is
                ' scheduled, keyed by chat key, only when that file exists.
                Dim fileLocation As String = IO.Path.Combine(Modcommon.TEMP_PATH, fileName)
                If IO.File.Exists(fileLocation) Then
                    ToDoIntervalTask.Add($"TitleImageChange_{xArg.Key}", AddressOf ChangeTabTitleAndImage, 1, {xArg.Key, chatForm.Text, fileLocation})
                End If
            ElseIf isVoicecall Then
                htmlChat += GetVoiceMessage(actualMessage, chattime)
            Else
                Dim nameHtml As String = String.Empty
                ' The name header, and the profile block in groups and rooms, appear only when the
                ' sender changes from the previous message.
                If Not sameUser Then
                    nameHtml = GetNameHtml(fromName, chattime, CStr(xArg.Gcolor(fromName)), "")
                    If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                        Dim user As LUser = UserCollection.GetUserByName(fromName)
                        profileContent = GetUserProfileHtml(user, fromName)
                    End If
                End If

                ' Reply prefix, content and reply suffix are joined; for any one code at most one
                ' of the two reply parts is non-empty.
                htmlChat += GetMessageHTML(xArg, fromName,
                                       replyMessage & actualMessage & replyMessageDiv, msgID, "bullet " & editbullet & filediv, "", img, sameUser, chattime, ackImg, (xArg.IsChatRoom OrElse xArg.IsGroupChat), ackUsers, isStarred, "", "", fileDescription, nameHtml, messageHeaderCustomCss, profileContent, "", False, "", "")

            End If
            Return htmlChat

        Catch ex As Exception
            ' Failures are logged and the function falls through to return Nothing.
            Func.LogData(ex)
        Finally
            ' The Finally block runs after the return value has been taken, so clearing these
            ' locals does not change what is returned.
            htmlChat = String.Empty
            img = String.Empty
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds an incoming bubble. Code "4" suppresses the multi-selection markup, code "6" adds the
    ''' important-message class, and other codes have no effect. The body joins reply, content and
    ''' forward markup. isRTLLanguage is not used here.
    ''' </summary>
    Public Function GetIncomingMessage(ByVal xArg As ExtendsChatArgs, ByVal messageID As String, ByVal sameUser As Boolean, ByVal displayName As String, ByVal receivedDate As DateTime, ByVal bulletClass As String, ByVal bulletStyle As String, ByVal readImg As String, ByVal textStyle As String, ByVal content As String, Optional ByVal replyMessage As String = "", Optional ByVal forwardMessage As String = "", Optional ByVal sealMsg As String = "", Optional ByVal ackMessage As String = "", Optional ByVal isRTLLanguage As Boolean = False, Optional ByVal fileDescription As String = "", Optional ByVal customCss As String = "", Optional ByVal replyMessageID As String = "") As String
        Dim skipMultiSelection As Boolean
        Try
            If Not String.IsNullOrEmpty(replyMessageID) Then
                Select Case replyMessageID
                    Case "4"
                        skipMultiSelection = True
                    Case "6"
                        customCss &= " important-message"
                End Select
            End If

            Dim htmlChat As String = String.Empty
            Dim nameHtml As String = String.Empty
            ' The name header appears only when the sender differs from the previous bubble.
            If Not sameUser Then
                nameHtml = GetNameHtml(displayName, receivedDate, CStr(xArg.Gcolor(displayName)), "")
            End If
            If Not skipMultiSelection Then
                ' The multi-selection markup for the message ID is placed before the bubble.
                htmlChat = GetMultiSelectionMessageHtml(xArg, messageID)
            End If
            htmlChat += GetMessageHTML(xArg, displayName, replyMessage & content & forwardMessage, messageID, bulletClass, bulletStyle, readImg, sameUser, receivedDate, ackMessage, False, "", False, sealMsg, textStyle, fileDescription, nameHtml, customCss, "", "", False, "", "")
            Return htmlChat
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Same flow as GetIncomingMessage, plus code "1": when the forwarded markup is an image file
    ''' message, the image CSS from fileDescription is appended to customCss.
    ''' </summary>
    Public Function GetOutgoingMessage(ByVal xArg As ExtendsChatArgs, ByVal messageID As String, ByVal sameUser As Boolean, ByVal displayName As String, ByVal sentDate As DateTime, ByVal bulletClass As String, ByVal bulletStyle As String, ByVal readImg As String, ByVal textStyle As String, ByVal content As String, Optional ByVal replyMessage As String = "", Optional ByVal forwardMessage As String = "", Optional ByVal sealMsg As String = "", Optional ByVal ackMessage As String = "", Optional ByVal isRTLLanguage As Boolean = False, Optional ByVal fileDescription As String = "", Optional ByVal customCss As String = "", Optional ByVal replyMessageID As String = "") As String
        Dim skipMultiSelection As Boolean
        Try
            If Not String.IsNullOrEmpty(replyMessageID) Then
                Select Case replyMessageID
                    Case "1"
                        If RegexHelper.IsImageFileMessage(forwardMessage) Then
                            customCss = customCss & " " & GetFileImageCss(fileDescription)
                        End If
                    Case "4"
                        skipMultiSelection = True
                    Case "6"
                        customCss &= " important-message"
                End Select
            End If

            Dim htmlChat As String = String.Empty
            Dim nameHtml As String = String.Empty
            If Not sameUser Then
                nameHtml = GetNameHtml(displayName, sentDate, CStr(xArg.Gcolor(displayName)), "")
            End If
            If Not skipMultiSelection Then
                htmlChat = GetMultiSelectionMessageHtml(xArg, messageID)
            End If
            htmlChat += GetMessageHTML(xArg, displayName, replyMessage & content & forwardMessage, messageID, bulletClass, bulletStyle, readImg, sameUser, sentDate, ackMessage, False, "", False, sealMsg, textStyle, fileDescription, nameHtml, customCss, "", "", False, "", "")
            Return htmlChat
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Thin wrapper over GetNameHtml with an empty last argument; the two-name overload below
    ''' passes both names through.
    ''' </summary>
    Public Function GetDisplaynameHTML(ByVal displayName As String, ByVal dt As DateTime, Optional ByVal userColor As String = "") As String
        Return GetNameHtml(displayName, dt, userColor, "")
    End Function

    Public Function GetToUserDisplaynameHTML(ByVal displayName As String, ByVal dt As DateTime, Optional ByVal userColor As String = "") As String
        Return GetNameHtml(displayName, dt, userColor, "")
    End Function

    Public Function GetToUserDisplaynameHTML(ByVal myName As String, ByVal displayName As String, ByVal dt As DateTime, Optional ByVal userColor As String = "") As String
        Return GetNameHtml(myName, displayName, dt, userColor, "")
    End Function

    ''' <summary>
    ''' The call text is HTML-encoded, and the icon comes from GetCallImage applied to that same
    ''' text.
    ''' </summary>
    Public Function GetVoiceMessage(ByVal content As String, receivedDate As DateTime) As String

        Return "<div class=""msg_alertstatus_main""><div class='radius_box'>" & GetCallImage(content) & "<span class=""msg_alertstatus"">" & HttpHtmlEncode(content) & "</span></div><div id=""newmsg""  class=""message-data-time alert_time"">" & ToFullDateTimeFormat(receivedDate) & "</div></div>"
    End Function

    ''' <summary>
    ''' The id attribute is emitted only for a non-empty bgID. Unlike the voice message, content is
    ''' inserted without encoding, so callers pass ready markup.
    ''' </summary>
    Public Function GetNotificationMessage(bgID As String, ByVal content As String, receivedDate As DateTime) As String
        If Not String.IsNullOrEmpty(bgID) Then
            bgID = $"id='{bgID}'"
        End If
        Return $"<div {bgID} class='msg_alertstatus_main'><div class='radius_box'><span class='msg_alertstatus'>{content}</span></div><div class='message-data-time alert_time'>{ToFullDateTimeFormat(receivedDate)}</div></div>"
    End Function
#End Region
End Class
