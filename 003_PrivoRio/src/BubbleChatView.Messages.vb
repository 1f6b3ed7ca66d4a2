' Builds the HTML fragments the bubble chat view renders: history rows, incoming and outgoing
' bubbles, name headers, and voice-call and notification alerts. GetGalleryHistoryChat is the main
' path. It picks a status bullet from the delivery, read, edit and acknowledgement flags, adds a
' date header when the day changes, and runs the text through a conversion pipeline. It then sends
' the result to one of several renderers. The incoming and outgoing builders share the same
' replyMessageID switch and both end in GetMessageHTML. State is shared through xArg: Gcolor
' supplies sender colours, GalleryChatTime is written here, and GalleryPrevDate is read but not
' updated in this file.
Imports System.IO
Imports OM.Common
Imports OM.Common.Func
Imports System.Windows.Forms


Partial Public Class BubbleChatView
    Implements IChatView

    ''' <summary>
    ''' Returns one history row as HTML, or an empty string for an edited message whose text is
    ''' empty. If an exception is logged, the function ends without a Return, so the caller gets
    ''' Nothing. Bullets are chosen in layers, and each later step can override an earlier one:
    ''' first the chat-type default, then the unread or pending-acknowledgement state, then the edit
    ''' state.
    ''' </summary>
    Public Function GetGalleryHistoryChat(chatForm As ChatMaster, xArg As ExtendsChatArgs, sameUser As Boolean, chattime As DateTime, userID As Long, type As String,
                                   toName As String, fromName As String, Optional msg As String = "", Optional msgID As String = "", Optional filestr As String = "", Optional isUnread As Boolean = False, Optional isEdit? As Boolean = False, Optional isApiNotify? As Boolean = False, Optional apiColor As String = "", Optional apiTitle As String = "", Optional isDelivered? As Boolean = False, Optional isServerDelivered? As Boolean = False, Optional isVoicecall? As Boolean = False, Optional isGroupChatSubject As Boolean = False, Optional fileName As String = "", Optional isRightSideNotify As Boolean = False, Optional msgformat As String = "",
                                   Optional replyMessageID As String = "", Optional fileAttachedPath As String = "", Optional isAcknowledgement? As Boolean = False, Optional ackUsers As String = "", Optional isAcknowledged? As Boolean = False, Optional ByRef jMessage As JsonMessage = Nothing, Optional isPluginFile As Boolean = False,
                                   Optional fileDescription As String = "", Optional isHtml As Boolean = False, Optional remoteServerID As Long = 0, Optional votedUsers As String = "") As String Implements IChatView.GetGalleryHistoryChat
        Dim RTLSideClass As Boolean
        Dim msgbuffer As String = String.Empty
        Dim finalText As String
        Dim editBulletClass As String = String.Empty
        Dim fileBullet As String = String.Empty
        Dim bullet As String
        Dim replyMessageHtml As String = String.Empty
        Dim forwardMessage As String = String.Empty
        Dim ackBullet As String = String.Empty
        Dim isStarred As Boolean = False
        Dim userProfileHtml As String = String.Empty
        Dim fileCss = String.Empty
        Try
            ' replyMessageID also acts as a kind code. For "1" and "5", the HTML built from the
            ' referenced message is treated as forwarded content and placed after the text. Any
            ' other value keeps it as a quoted reply placed before the text.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                replyMessageHtml = HtmlHelper.GetReplyMessage(xArg, jMessage, msg, userID, xArg.Key, replyMessageID, xArg.Gcolor, "", chatForm, Nothing, type, fileAttachedPath, msgID, False, False, remoteServerID, fromName, toName, votedUsers, False)
                Select Case replyMessageID
                    Case "1"
                        forwardMessage = replyMessageHtml
                        replyMessageHtml = String.Empty
                        If RegexHelper.IsImageFileMessage(forwardMessage) Then
                            fileCss = Actions.GetFileImageCss(fileDescription)
                        End If
                    Case "5"
                        forwardMessage = replyMessageHtml
                        replyMessageHtml = String.Empty
                End Select

                ' When a JsonMessage is present, its Message replaces msg, so the edit check and
                ' the text pipeline below work on that text instead of the passed one.
                If jMessage IsNot Nothing Then
                    msg = jMessage.Message
                End If
            End If
            isStarred = StarredMessagesHelper.CheckMessageExists(msgID)
            If isDelivered Is Nothing Then
                isDelivered = False
            End If

            If isServerDelivered Is Nothing Then
                isServerDelivered = False
            End If

            ' Sets the default bullet for rows that are neither unread nor awaiting
            ' acknowledgement: group chats and rooms show server-delivered, and one-to-one chats
            ' show read.
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                bullet = GetBulletImage("", "server-delivered")
            Else
                bullet = GetBulletImage("", "read")
            End If

            'Acknowledgement Bullet and Class
            If isAcknowledgement.GetValueOrDefault Then

                Dim bulletClass As String
                ' Starts from the per-message isAcknowledged flag. The suffix tells sent ("s-")
                ' from received ("r-") styling.
                If Not isAcknowledged.GetValueOrDefault Then
                    If type.Equals("S") Then
                        bulletClass = "s-inactive"
                    Else
                        bulletClass = "r-inactive"
                    End If
                Else
                    If type.Equals("S") Then
                        bulletClass = "s-active"
                    Else
                        bulletClass = "r-active"
                    End If
                End If
                ' In group chats and rooms, ackUsers overrides isAcknowledged. A sent message is
                ' active once anyone appears in the list. A received one is active only when the
                ' current client's Displayname starts an entry.
                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then

                    If type.Equals("S") Then
                        If String.IsNullOrEmpty(ackUsers) Then
                            bulletClass = "s-inactive"
                        Else
                            bulletClass = "s-active"
                        End If
                    Else
                        ' Wrapping the list in semicolons makes the match start at an entry
                        ' boundary. With ackUsers "Ann||x;Bob||y" and Displayname "Bob", the
                        ' string ";Ann||x;Bob||y;" contains ";Bob||", so the class becomes
                        ' r-active. A name "Ob" would not match.
                        If String.IsNullOrEmpty(ackUsers) OrElse Not $";{ackUsers};".Contains($";{ExClient.Client().Displayname}||") Then
                            bulletClass = "r-inactive"
                        Else
                            bulletClass = "r-active"
                        End If
                    End If
                End If

                ackBullet = GetAcknowledgementBulletImage(bulletClass)
            End If

            If isUnread Then 'show the user the unread bullets
                ' For unread sent messages, group chats collapse delivered and server-delivered
                ' into one bullet. One-to-one chats tell them apart, and delivered takes
                ' precedence.
                If type.Equals("S") Then
                    If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                        If isDelivered OrElse isServerDelivered Then
                            bullet = GetBulletImage("", "server-delivered")
                        Else
                            bullet = GetBulletImage("", "non-delivered")
                        End If
                    Else
                        If isDelivered Then
                            bullet = GetBulletImage("", "delivered")
                        ElseIf isServerDelivered Then
                            bullet = GetBulletImage("", "server-delivered")
                        Else
                            bullet = GetBulletImage("", "non-delivered")
                        End If
                    End If

                Else
                    bullet = GetBulletImage("", "unread")
                End If
            ElseIf type.Equals("R") AndAlso AckUnreadMessageCollection.CheckMessageExists(xArg.Key, msgID) Then
                bullet = GetBulletImage("", "unread")
            End If
            If isEdit Is Nothing Then
                isEdit = False
            End If
            If apiColor Is Nothing Then apiColor = ""
            ' This runs after the unread logic, so an edit bullet always replaces the bullet
            ' chosen above. Its variants mirror the one-to-one unread cases.
            If isEdit Then
                'if the message is deleted then it hides the editbullet
                If String.IsNullOrEmpty(msg) = True Then
                    ' An edited message with no text is treated as deleted, and no row is produced
                    ' at all.
                    Return ""
                End If
                bullet = GetBulletImage("", "edit")
                If isUnread Then
                    If type.Equals("S") Then
                        If isDelivered Then
                            bullet = GetBulletImage("", "edit-delivered")
                        ElseIf isServerDelivered Then
                            bullet = GetBulletImage("", "edit-server-delivered")
                        Else
                            bullet = GetBulletImage("", "edit-non-delivered")
                        End If
                    Else
                        bullet = GetBulletImage("", "o_edit")
                    End If

                ElseIf type.Equals("R") AndAlso AckUnreadMessageCollection.CheckMessageExists(xArg.Key, msgID) Then
                    bullet = GetBulletImage("", "o_edit")
                End If
                editBulletClass = " edit_bullet"
            End If

            xArg.GalleryChatTime = chattime

            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                ' A sender colour is registered only at the start of a sender run. GetNameHtml
                ' later reads it back from xArg.Gcolor.
                If Not sameUser Then AddUserColor(xArg, Nothing, fromName)
            End If


            'new date
            If xArg.GalleryPrevDate.Year = 1900 OrElse DateDiff(DateInterval.Day, xArg.GalleryPrevDate.Date, chattime.Date) <> 0 Then
                sameUser = False

                ' The header is added only when the bucket name changes. Consecutive days that
                ' GetClassifyHeaderName maps to the same label therefore share one header.
                If xArg.GalleryPrevDate.Year = 1900 OrElse Not GetClassifyHeaderName(xArg.GalleryPrevDate) = GetClassifyHeaderName(chattime) Then
                    msgbuffer &= GetClassifyDateHeaderBox(chattime)
                End If

            End If

            ' Keeps the text before emoji and PRE conversion, because the group subject branch
            ' HTML-encodes it itself.
            Dim subjectText As String = msg
            ' Plugin files, voice calls and file messages each bypass the plain-text pipeline. In
            ' that pipeline, emoji images and PRE wrapping run first, and the link, path and sign
            ' conversions then work on the result.
            If isPluginFile Then
                finalText = HtmlHelper.GetPluginFileHTML(msg, False)
            ElseIf Not isVoicecall.GetValueOrDefault Then
                If String.IsNullOrEmpty(filestr) Then
                    msg = ReplaceEmojiSymbolToImage(msg)
                    finalText = ReplaceToPRE(msg, "", RTLSideClass)

                    ' API notifications get a shorter pipeline with ConvertUrl. They always
                    ' convert names to links, while ordinary messages do so only in group chats
                    ' and rooms.
                    If Not isApiNotify Then
                        finalText = ReplaceAMP(finalText)
                        finalText = ReplaceCurrencySign(finalText)
                        finalText = Pathing.ConvertUrlsToLinks(finalText)
                        finalText = Pathing.ConvertLocalPath(finalText)
                        finalText = PluginReplaceMessage.ReplaceMessage(finalText)

                        If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                            finalText = Pathing.ConvertNameToLink(finalText)
                        End If
                    Else
                        finalText = Pathing.ConvertUrl(finalText)
                        finalText = Pathing.ConvertLocalPath(finalText)
                        finalText = Pathing.ConvertNameToLink(finalText)
                    End If
                    finalText = ReplaceRegisteredSign(finalText)
                Else
                    ' File messages use the prepared filestr unchanged, and the filebullet class
                    ' is added to the bubble's bullet class.
                    finalText = filestr
                    fileBullet = " filebullet"
                    If RegexHelper.IsImageFileMessage(finalText) Then
                        fileCss = Actions.GetFileImageCss(fileDescription)
                    End If
                End If

            Else
                finalText = msg
            End If

            ' Only one renderer is used, in this priority order: API notification, right-side
            ' notice, group subject, voice call, then an ordinary bubble.
            If isApiNotify Then
                If String.IsNullOrEmpty(apiTitle) Then
                    apiTitle = fromName
                End If

                msgbuffer &= ApiNotification.GetNotificationMessage(apiTitle, chattime, finalText, apiColor, $"c_{msgID}", True, msgID, "", "", "", "", False)

                fromName = String.Empty

            ElseIf isRightSideNotify Then

                msgbuffer &= BrowserHelper.GetRightSideHtml(msg, IsTaskMsg(msg), chattime, fromName, "")

            ElseIf isGroupChatSubject Then
                ' The subject branch assigns instead of appending, so any date header added above
                ' is not part of the returned HTML.
                msgbuffer = String.Format("<div id='subject_{1}' class='subject'>{0}</div>", Func.HttpHtmlEncode(subjectText), xArg.Key)
                msgbuffer = ReplaceNewlineToBR(msgbuffer)
                msgbuffer = Pathing.ConvertUrl(msgbuffer)

                ' The tab title and image change is scheduled only when the named image file
                ' already exists in TEMP_PATH. The task key includes the chat key.
                Dim fullFilePath As String = Path.Combine(TEMP_PATH, fileName)
                If File.Exists(fullFilePath) Then
                    ToDoIntervalTask.Add($"TitleImageChange_{xArg.Key}", AddressOf ChangeTabTitleAndImage, 1, xArg.Key, chatForm.Text, fullFilePath)
                End If

            ElseIf isVoicecall Then
                msgbuffer &= GetVoiceMessage(finalText, chattime)
            Else
                Dim displayNameHtml As String

                displayNameHtml = String.Empty
                ' The name header, and in rooms and groups the profile HTML, appear only on the
                ' first bubble of a sender run. This includes a run restarted by a new day.
                If Not sameUser Then
                    displayNameHtml = GetNameHtml(fromName, chattime, CStr(xArg.Gcolor(fromName)), "")

                    If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                        Dim user As LUser = UserCollection.GetUserByName(fromName)
                        userProfileHtml = GetUserProfileHtml(user, fromName)
                    End If
                End If
                ' Reply HTML goes before the message text and forwarded HTML after it. The edit
                ' and file classes are added to the "bullet" class string.
                msgbuffer &= GetMessageHTML(xArg, fromName, replyMessageHtml & finalText & forwardMessage, msgID,
                                            "bullet " & editBulletClass & fileBullet, "",
                                            bullet, sameUser, chattime, ackBullet, xArg.IsChatRoom OrElse xArg.IsGroupChat, ackUsers, isStarred, "", "", fileDescription, displayNameHtml, fileCss, userProfileHtml, "", False, "", "")
            End If

            Return msgbuffer
        Catch ex As Exception
            Call LogData(ex)
        Finally
            ' Finally runs after the Return value has been evaluated, so clearing these locals
            ' does not change the returned string.
            msgbuffer = String.Empty
            bullet = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Builds a received bubble. replyMessageID "4" marks an important message, "6" adds the
    ''' important-message CSS class, and "1" changes nothing. Exceptions are logged, and Nothing is
    ''' returned.
    ''' </summary>
    Public Function GetIncomingMessage(xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String,
                                       receivedDate As Date, bulletClass As String, bulletStyle As String, readImg As String,
                                       textStyle As String, content As String, Optional replyMessage As String = "", Optional forwardMessage As String = "",
                                       Optional sealMsg As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "",
                                       Optional customCss As String = "", Optional replyMessageID As String = "") As String Implements IChatView.GetIncomingMessage
        Try
            Dim isImportantMessage As Boolean = False
            ' Any other replyMessageID value, or an empty one, leaves the flags and CSS as they
            ' were passed in.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                Select Case replyMessageID
                    Case "1"
                        Exit Select 'reply message

                    Case "4"
                        isImportantMessage = True

                    Case "6"
                        customCss &= " important-message"

                End Select
            End If

            Dim messageHtml = String.Empty
            Dim displayNameHtml = String.Empty
            ' The name header is only built when this bubble starts a new sender run. The colour
            ' is looked up from xArg.Gcolor by display name.
            If Not sameUser Then
                displayNameHtml = GetNameHtml(displayName, receivedDate, CStr(xArg.Gcolor(displayName)), "")
            End If

            ' The multi-selection markup is put in front of the bubble for every message except
            ' important ones ("4").
            If Not isImportantMessage Then
                messageHtml = GetMultiSelectionMessageHtml(xArg, messageID)
            End If

            ' The content order is reply, then content, then forward. The received builder passes
            ' no acknowledgement users and no starred state to GetMessageHTML.
            messageHtml &= GetMessageHTML(xArg, displayName, replyMessage & content & forwardMessage, messageID, bulletClass, bulletStyle, readImg, sameUser, receivedDate, ackMessage, False, "", False, sealMsg, textStyle, fileDescription, displayNameHtml, customCss, "", "", False, "", "")

            Return messageHtml
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Builds a sent bubble with the same replyMessageID rules as received ones. In addition, "1"
    ''' adds image CSS when the forwarded content is an image file message.
    ''' </summary>
    Public Function GetOutgoingMessage(xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean,
                                       displayName As String, sentDate As DateTime, bulletClass As String,
                                       bulletStyle As String, readImg As String, textStyle As String, content As String,
                                       Optional replyMessage As String = "", Optional forwardMessage As String = "",
                                       Optional sealMsg As String = "", Optional ackMessage As String = "",
                                       Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "",
                                       Optional replyMessageID As String = "") As String Implements IChatView.GetOutgoingMessage

        Try
            Dim isImportantMessage As Boolean = False
            If Not String.IsNullOrEmpty(replyMessageID) Then
                Select Case replyMessageID
                    Case "1"
                        ' The image check looks at forwardMessage, not content. A plain forwarded
                        ' text message gets no extra CSS.
                        If RegexHelper.IsImageFileMessage(forwardMessage) Then
                            customCss &= " " & Actions.GetFileImageCss(fileDescription)
                        End If
                    Case "4"
                        isImportantMessage = True
                    Case "6"
                        customCss &= " important-message"
                End Select
            End If

            Dim messageHtml = String.Empty
            Dim displayNameHtml = String.Empty
            If Not sameUser Then
                displayNameHtml = GetNameHtml(displayName, sentDate, CStr(xArg.Gcolor(displayName)), "")
            End If

            ' As with received messages, important messages are built without the multi-selection
            ' prefix.
            If Not isImportantMessage Then
                messageHtml = GetMultiSelectionMessageHtml(xArg, messageID)
            End If

            ' Apart from the date name and the extra image CSS, the arguments match those of the
            ' received builder, so both directions share GetMessageHTML's layout.
            messageHtml &= GetMessageHTML(xArg, displayName, replyMessage & content & forwardMessage, messageID,
                                          bulletClass, bulletStyle, readImg, sameUser, sentDate, ackMessage,
                                          False, "", False, sealMsg, textStyle, fileDescription, displayNameHtml, customCss, "", "", False, "", "")

            Return messageHtml
        Catch ex As Exception
            Call LogData(ex)
        End Try


    End Function

    ''' <summary>
    ''' Delegates to the four-argument GetNameHtml with an empty final argument.
    ''' </summary>
    Public Function GetDisplaynameHTML(displayName As String, dt As DateTime, Optional userColor As String = "") As String Implements IChatView.GetDisplaynameHTML
        Return GetNameHtml(displayName, dt, userColor, "")
    End Function

    ''' <summary>
    ''' Same output as GetDisplaynameHTML; the two interface members share one implementation.
    ''' </summary>
    Public Function GetToUserDisplaynameHTML(displayName As String, dt As DateTime, Optional userColor As String = "") As String Implements IChatView.GetToUserDisplaynameHTML
        Return GetNameHtml(displayName, dt, userColor, "")
    End Function

    ''' <summary>
    ''' This overload also passes myName, so it uses the five-argument GetNameHtml.
    ''' </summary>
    Public Function GetToUserDisplaynameHTML(myName As String, displayName As String, dt As DateTime, Optional userColor As String = "") As String Implements IChatView.GetToUserDisplaynameHTML
        Return GetNameHtml(myName, displayName, dt, userColor, "")
    End Function

    Public Function GetVoiceMessage(content As String, receivedDate As DateTime) As String Implements IChatView.GetVoiceMessage
        ' content is used twice: GetCallImage chooses the icon from it, and it is also inserted as
        ' the status text.
        Return "<div class=""msg_alertstatus_main""><div class='radius_box'>" & GetCallImage(content) & "<span class=""msg_alertstatus"">" & content & "</span></div><div id=""newmsg""  class=""message-data-time alert_time"">" & ToFullDateTimeFormat(receivedDate) & "</div></div>"
    End Function

    Public Function GetNotificationMessage(bgID As String, content As String, receivedDate As DateTime) As String Implements IChatView.GetNotificationMessage
        ' The id attribute is emitted only when bgID has a value. Otherwise placeholder {2}
        ' renders empty, and the div has no id.
        If Not String.IsNullOrEmpty(bgID) Then bgID = $"id='{bgID}'"
        Return String.Format("<div {2} class='msg_alertstatus_main'><div class='radius_box'><span class='msg_alertstatus'>{0}</span></div><div class='message-data-time alert_time'>{1}</div></div>", content, ToFullDateTimeFormat(receivedDate), bgID)
    End Function


End Class
