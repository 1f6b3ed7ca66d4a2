' Builds the HTML fragments that the bubble-style chat view shows: incoming and outgoing group
' messages, file messages sent by the current user, and messages replayed from history. Each
' builder returns a markup string for the caller to insert. The group builders add a name, date
' and profile header only when the sender differs from the previous message. They put a
' multi-selection block in front unless the message is an "extra message". GetHistoryChat is the
' longest path: it resolves reply and forward markup, picks a status bullet from the delivery,
' read and edit flags, and inserts date headers based on the previous and current dates held in
' ExtendsChatArgs. It then renders the message as an API notification, a right-side notice, a
' subject, a voice call or a regular bubble. When an exception is caught, it is logged and the
' function returns Nothing.
Imports OM.Common.Imports
Imports OM.Common.ViewModels
Imports OM.Common.Helper
Imports OM.Core.Browser.Javascript

Partial Public Class BubbleChatView
    Implements IChatView

    ''' <summary>
    ''' Renders an incoming group message as one HTML string. replyMessageID acts as a type code
    ''' here: "4" marks an extra message, which gets no multi-selection block, and "6" adds the
    ''' important-message class. For example, customCss "x" with code "6" becomes "x
    ''' important-message"; any other code leaves the styling unchanged.
    ''' </summary>
    Public Function GetGroupchatIncomingMessage(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs,
                                                      ByVal messageID As String, ByVal sameUser As Boolean, ByVal displayName As String, ByVal receivedDate As DateTime, ByVal bulletStyle As String,
                                                      ByVal readImg As String,
                                                      ByVal textStyle As String, ByVal content As String, Optional ByVal replyMessage As String = "",
                                                      Optional ByVal forwardMessage As String = "", Optional ByVal ackMessage As String = "", Optional ByVal isRTLLanguage As Boolean = False,
                                                      Optional ByVal fileDescription As String = "", Optional ByVal customCss As String = "",
                                                      Optional ByVal replyMessageID As String = "") As String Implements IChatView.GetGroupchatIncomingMessage
        Try
            Dim luser As LUser
            Dim bHTML As String
            Dim displayNameHTML As String = String.Empty
            Dim _dateName As String
            Dim isextraMessage As Boolean

            bHTML = String.Empty
            _dateName = String.Empty

            If Not String.IsNullOrEmpty(replyMessageID) Then
                Select Case replyMessageID
                    Case "4"
                        isextraMessage = True 'handle different design according to extra-message
                    Case "6"
                        customCss &= " important-message"
                End Select
            End If

            ' Consecutive messages from the same user skip the name/date header and profile block,
            ' so only the first bubble of a run carries them.
            If Not sameUser Then
                ' The name colour comes from the per-chat colour table in xArg, keyed by display
                ' name.
                _dateName = GetNameHtml(displayName, receivedDate, CStr(xArg.Gcolor(displayName)), "")
                luser = UserCollection.GetUserByName(displayName)
                displayNameHTML = GetUserProfileHtml(luser, displayName)
            End If

            ' This is an assignment, not an append, because bHTML is still empty here, so the
            ' selection markup becomes the start of the result.
            If Not isextraMessage Then bHTML = BrowserHelper.GetMultiSelectionMessageHtml(xArg, messageID)

            ' The bubble body is the reply quote, then the content, then the forwarded part, in
            ' that order. The literal True passed in flags the bubble as a group message.
            bHTML &= GetMessageHTML(xArg, displayName, replyMessage & content & forwardMessage, messageID,
                                          "bullet", bulletStyle, readImg, sameUser, receivedDate, ackMessage, True,
                                          "", False, "", "", fileDescription, _dateName,
                                          customCss, displayNameHTML, "", False,
                                          "", "")

            Return bHTML

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the incoming builder but takes no forwardMessage, so the body is only the reply
    ''' quote followed by the content, stamped with sentDate. On an exception the error is logged
    ''' and Nothing is returned.
    ''' </summary>
    Public Function GetGroupchatOutgoingMessage(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs,
                                                      ByVal messageID As String, ByVal sameUser As Boolean, ByVal displayName As String,
                                                      ByVal sentDate As DateTime, ByVal bulletStyle As String,
                                                      ByVal readImg As String,
                                                      ByVal textStyle As String, ByVal content As String, Optional ByVal replyMessage As String = "",
                                                      Optional ByVal ackMessage As String = "", Optional ByVal isRTLLanguage As Boolean = False,
                                                      Optional ByVal fileDescription As String = "", Optional ByVal customCss As String = "",
                                                      Optional ByVal replyMessageID As String = "") As String Implements IChatView.GetGroupchatOutgoingMessage
        Try
            Dim luser As LUser
            Dim bHTML As String
            Dim displayNameHTML As String = String.Empty
            Dim _dateName As String
            Dim isextraMessage As Boolean

            bHTML = String.Empty
            _dateName = String.Empty

            ' Same type codes as for incoming messages: "4" suppresses the multi-selection block
            ' and "6" appends the important-message class.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                Select Case replyMessageID
                    Case "4"
                        isextraMessage = True 'handle different design according to extra-message
                    Case "6"
                        customCss &= " important-message"
                End Select
            End If

            If Not sameUser Then
                _dateName = GetNameHtml(displayName, sentDate, CStr(xArg.Gcolor(displayName)), "")
                luser = UserCollection.GetUserByName(displayName)
                displayNameHTML = GetUserProfileHtml(luser, displayName)
            End If

            If Not isextraMessage Then bHTML = BrowserHelper.GetMultiSelectionMessageHtml(xArg, messageID)

            ' An outgoing message has no forwarded section, so nothing follows the content.
            bHTML &= GetMessageHTML(xArg, displayName, replyMessage & content, messageID,
                                          "bullet", bulletStyle, readImg, sameUser, sentDate, ackMessage, True,
                                          "", False, "", "", fileDescription, _dateName,
                                          customCss, displayNameHTML, "", False,
                                          "", "")

            Return bHTML

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a file message sent by the current user. The bubble div has id c_ plus the hash, and
    ''' its name header always uses the client's own display name. Reactions and a separator are
    ''' placed after the bubble.
    ''' </summary>
    Public Function AppendFile(ByVal sentDate As DateTime, ByVal hash As String, ByVal readImg As String, ByVal fileHTML As String,
                                     ByVal sameUser As Boolean, ByVal fileDescription As String,
                                     Optional ByVal isChatRoom As Boolean = False, Optional ByVal msgDt As DateTime = #1/1/1900#,
                                     Optional ByVal xArg As ExtendsChatArgs = Nothing, Optional ByVal replyMessageID As String = "") As String Implements IChatView.AppendFile

        Dim _strmsg As New Text.StringBuilder
        With _strmsg
            ' xArg is optional; when it is Nothing, an empty chat key is passed to the bullet
            ' builder.
            Dim bulletString As String = CStr(GetBubbleBulletMessage(hash, "filebullet", "", readImg, "", isChatRoom, sentDate, If(xArg Is Nothing, String.Empty, xArg.Key), ExClient.Client.Displayname, False))

            Dim bigImgCss As String = String.Empty
            ' A big image is detected by the "small_file big_file" class text in the file markup.
            ' The description class is added only for big images that also have a description.
            If Not String.IsNullOrEmpty(fileHTML) AndAlso fileHTML.Contains("small_file big_file") Then
                bigImgCss = " img-message big-img"
                If Not String.IsNullOrEmpty(fileDescription) Then bigImgCss &= " img-message-desc" 'desc
            End If

            ' Example: sameUser True on a big image with a description gives class "message
            ' my-message hide_message_arrow img-message big-img img-message-desc". A new sender
            ' leaves {1} empty, so the arrow is shown.
            .AppendFormat("<div id='c_{0}' class='message my-message {1}{2}'>", hash, IIf(sameUser, "hide_message_arrow", ""), bigImgCss)
            If Not sameUser Then
                .Append(GetDisplaynameHTML(ExClient.Client.Displayname, sentDate, ""))
            End If

            .Append(fileHTML).Append(bulletString).Append(GetFileDescriptionHtmlForBubble(fileDescription, fileHTML))

            ' Type code "5" adds the workflow markup inside the bubble, before the closing div.
            ' Other codes add nothing.
            Select Case replyMessageID
                Case "5"
                    .Append(BrowserHelper.GetWorkflowHtml())
            End Select
            .Append("</div>").Append(vbNewLine)

            ' The reaction strip is appended after the bubble's closing div, so it sits outside
            ' the bubble but before the separator.
            _strmsg.Append(BrowserHelper.GetReactedEmojiHtml(hash, True, "", False))

            .Append("<div class='sep'></div>")
        End With
        Return _strmsg.ToString
    End Function

    ''' <summary>
    ''' Rebuilds one logged message as HTML. It first sets the styling and bullet state, then adds
    ''' any date header, then renders the content in the form chosen by the flags. On an exception
    ''' the error is logged and Nothing is returned.
    ''' </summary>
    Public Function GetHistoryChat(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs,
                                   ByVal sameUser As Boolean, ByVal chattime As DateTime,
                                   ByVal userID As Long, ByVal type As String, ByVal toName As String,
                                   ByVal fromName As String, Optional ByVal msg As String = "",
                                   Optional ByVal msgID As String = "", Optional ByVal filestr As String = "",
                                   Optional ByVal isUnread As Boolean = False, Optional ByVal isEdit As Nullable(Of Boolean) = False,
                                   Optional ByVal isApiNotify As Nullable(Of Boolean) = False, Optional ByVal apiColor As String = "",
                                   Optional ByVal apiTitle As String = "", Optional ByVal isDelivered As Nullable(Of Boolean) = False,
                                   Optional ByVal isServerDelivered As Nullable(Of Boolean) = False,
                                   Optional ByVal isVoicecall As Nullable(Of Boolean) = False,
                                   Optional ByVal isGroupChatSubject As Boolean = False, Optional ByVal fileName As String = "",
                                   Optional ByVal isRightSideNotify As Boolean = False, Optional ByVal msgformat As String = "",
                                   Optional ByVal replyMessageID As String = "",
                                   Optional ByVal fileAttachedPath As String = "",
                                   Optional ByVal isAcknowledgement As Nullable(Of Boolean) = False,
                                   Optional ByVal ackUsers As String = "", Optional ByVal isAcknowledged As Nullable(Of Boolean) = False,
                                   Optional ByRef jMessage As OM.Common.JsonMessage = Nothing, Optional ByVal isPluginFile As Boolean = False,
                                   Optional ByVal fileDescription As String = "", Optional ByVal isHtml As Boolean = False,
                                   Optional ByVal fileMode As String = "",
                                   Optional ByVal remoteServerID As Long = 0, Optional ByVal reactedUsers As String = "", Optional ByVal votedUsers As String = "") As String Implements IChatView.GetHistoryChat

        Dim bHTML As String = String.Empty
        Dim ImageHtml As String
        Dim classes As String = String.Empty
        Dim fileClass As String = String.Empty
        Dim replyHtml As String = String.Empty
        Dim bulletimg As String
        Dim errFound As Boolean
        Dim acknowledgeImage As String = String.Empty
        Dim starred As Boolean = False
        Dim isReplyExtraMessage As Boolean
        Dim isSmallVoiceMessage As Boolean
        Dim forwardHtml As String = String.Empty
        Dim imagemessagecss As String = String.Empty
        Dim userProfileHTML As String = String.Empty

        Try
            ' Type codes: "1" (forward) and "5" move the rendered reply markup into the forward
            ' slot, so it appears after the content instead of before it. "4" marks an extra
            ' message, and "6" adds important-message styling. Any other non-empty code keeps the
            ' markup as a reply quote in front.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                replyHtml = HtmlHelper.GetReplyMessage(xArg, jMessage, msg, userID, xArg.Key, replyMessageID, xArg.Gcolor, "", chatForm, Nothing, type, fileAttachedPath, msgID, False, False, remoteServerID, fromName, toName, votedUsers, False)

                Select Case replyMessageID
                    Case "1"
                        forwardHtml = replyHtml
                        replyHtml = String.Empty

                        ' A forwarded image file takes its image CSS from the file description, in
                        ' the same way as a direct file message does further on.
                        If RegexHelper.IsImageFileMessage(forwardHtml) Then imagemessagecss = Actions.GetFileImageCss(fileDescription)
                    Case "5"
                        forwardHtml = replyHtml
                        replyHtml = String.Empty

                    Case "4"
                        isReplyExtraMessage = True
                    Case "6"
                        imagemessagecss &= " important-message"
                End Select

                ' jMessage is passed ByRef; when it is set after the reply lookup, its Message
                ' text replaces msg for all later rendering.
                If jMessage IsNot Nothing Then msg = jMessage.Message
            End If

            If Not String.IsNullOrEmpty(filestr) Then
                ' An error bullet is shown only for a file message whose fileMode is exactly
                ' "larger file size".
                If fileMode = "larger file size" Then errFound = True
            End If

            starred = StarredMessagesHelper.CheckMessageExists(msgID)

            ' Null delivery flags are set to False so the later bare If tests on them get a
            ' definite value.
            If Not isDelivered.HasValue Then isDelivered = False
            If Not isServerDelivered.HasValue Then isServerDelivered = False

            ' Default bullet: "error" when errFound, else "server-delivered" in group or room
            ' chats and "read" in one-to-one chats. The unread and edit checks below may replace
            ' it.
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                bulletimg = HtmlHelper.GetBulletImage("", IIf(errFound, "error", "server-delivered"))
            Else
                bulletimg = HtmlHelper.GetBulletImage("", IIf(errFound, "error", "read"))
            End If

            Dim textClass As String
            ' Type "S" marks a message the current user sent and "R" one they received, giving the
            ' s-/r- class prefix. An inactive class means the acknowledgement is still pending. A
            ' null isAcknowledgement skips this block.
            If isAcknowledgement = True Then 'Text class used to highlight acknowledgement messages
                If Not isAcknowledged.GetValueOrDefault() Then
                    If type.Equals("S") Then
                        textClass = "s-inactive"
                    Else
                        textClass = "r-inactive"
                    End If
                Else
                    If type.Equals("S") Then
                        textClass = "s-active"
                    Else
                        textClass = "r-active"
                    End If
                End If

                ' In group and room chats the ackUsers list overrides the flag. A sent message is
                ' active once anyone has acknowledged it. A received one is active only if the
                ' current user appears in the list.
                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                    If type.Equals("S") Then
                        If String.IsNullOrEmpty(ackUsers) Then
                            textClass = "s-inactive"
                        Else
                            textClass = "s-active"
                        End If
                    Else
                        ' Entries are ';'-separated and each starts with a name followed by "||".
                        ' Wrapping the list in semicolons lets the first and last entries match
                        ' too. Example: "u1||a;u2||b" with display name "u2" becomes
                        ' ";u1||a;u2||b;", which contains ";u2||", giving r-active.
                        If Not String.IsNullOrEmpty(ackUsers) AndAlso String.Format(";{0};", ackUsers).Contains(String.Format(";{0}||", ExClient.Client.Displayname)) Then
                            textClass = "r-active"
                        Else
                            textClass = "r-inactive"
                        End If
                    End If
                End If

                acknowledgeImage = GetAcknowledgementBulletImage(textClass)
            End If

            ' Status bullets are chosen only when there is no error, so the error bullet set above
            ' is never overwritten.
            If Not errFound Then
                If isUnread Then
                    If type.Equals("S") Then
                        If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                            ' AndAlso binds tighter than OrElse, so this test passes whenever
                            ' either isDelivered or isServerDelivered is True. Group chats show
                            ' only server-delivered or non-delivered, never per-recipient
                            ' delivered.
                            If (isDelivered.HasValue AndAlso isDelivered.Value = True) OrElse
                                (isServerDelivered.HasValue AndAlso isServerDelivered.Value = True OrElse isDelivered) Then
                                bulletimg = HtmlHelper.GetBulletImage("", "server-delivered")
                            Else
                                bulletimg = HtmlHelper.GetBulletImage("", "non-delivered")
                            End If
                        Else
                            ' One-to-one sent messages tell recipient delivery ("delivered") apart
                            ' from server receipt ("server-delivered"), with recipient delivery
                            ' taking priority.
                            If isDelivered Then
                                bulletimg = HtmlHelper.GetBulletImage("", "delivered")
                            ElseIf isServerDelivered Then
                                bulletimg = HtmlHelper.GetBulletImage("", "server-delivered")
                            Else
                                bulletimg = HtmlHelper.GetBulletImage("", "non-delivered")
                            End If
                        End If
                    Else
                        bulletimg = HtmlHelper.GetBulletImage("", "unread")
                    End If
                ElseIf type.Equals("R") AndAlso AckUnreadMessageCollection.CheckMessageExists(xArg.Key, msgID) Then
                    bulletimg = HtmlHelper.GetBulletImage("", "unread")
                End If

                If Not isEdit.HasValue Then isEdit = False
                If apiColor Is Nothing Then apiColor = String.Empty
                ' An edit whose text and file description are both empty renders nothing at all.
                ' Otherwise the edit bullet variants replace the status bullets, following the
                ' same sent/received and delivery order, and the bubble gets the edit_bullet
                ' class.
                If isEdit Then
                    If String.IsNullOrEmpty(msg) AndAlso String.IsNullOrEmpty(fileDescription) Then Return String.Empty
                    bulletimg = HtmlHelper.GetBulletImage("", "edit")
                    If isUnread Then
                        If type.Equals("S") Then
                            If isDelivered Then
                                bulletimg = HtmlHelper.GetBulletImage("", "edit-delivered")
                            ElseIf isServerDelivered Then
                                bulletimg = HtmlHelper.GetBulletImage("", "edit-server-delivered")
                            Else
                                bulletimg = HtmlHelper.GetBulletImage("", "edit-non-delivered")
                            End If
                        Else
                            bulletimg = HtmlHelper.GetBulletImage("", "o_edit")
                        End If
                    ElseIf type.Equals("R") AndAlso AckUnreadMessageCollection.CheckMessageExists(xArg.Key, msgID) Then
                        bulletimg = HtmlHelper.GetBulletImage("", "o_edit")
                    End If
                    classes = " edit_bullet"
                End If
            End If

            ' The chat time is stored on the shared args on every call, whatever rendering branch
            ' follows.
            xArg.ChatTime = chattime

            'set usercolor .. set multi color
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                ' Registers a colour for a new sender so that the Gcolor lookup for the name
                ' header below finds an entry.
                If Not sameUser Then BrowserHelper.AddUserColor(xArg, Nothing, fromName)
            End If

            Dim _dateDiff As DateInterval = DateInterval.Day
            ' Year 1900 means no previous date is known. If the previous message was on the same
            ' calendar day, nothing is added. Otherwise, unless TodayLogClick is set, sameUser is
            ' forced False so a name header appears, and a date header box is added. The exception
            ' is a message from today in a non-plugin group chat with no previous date, which gets
            ' no header.
            If Not xArg.PreviousDate.Year = 1900 AndAlso DateAndTime.DateDiff(_dateDiff, xArg.PreviousDate.Date, chattime.Date, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) = 0 Then
            Else
                If Not xArg.TodayLogClick Then
                    sameUser = False
                    If chattime.Date.Equals(Now.Date) Then
                        If (xArg.IsGroupChat AndAlso Not xArg.IsPluginGroupChat) AndAlso xArg.PreviousDate.Year = 1900 Then
                        Else
                            bHTML &= GetDateHeaderBox(chattime)
                        End If
                    Else
                        bHTML &= GetDateHeaderBox(chattime)
                    End If
                End If
            End If


            ' Keeps the raw text for the subject path, before emoji and link conversions change
            ' msg.
            Dim subjectText As String = msg
            If isPluginFile Then
                ImageHtml = CStr(HtmlHelper.GetPluginFileHTML(msg, False))
            Else
                If Not isVoicecall.GetValueOrDefault() Then
                    If String.IsNullOrEmpty(filestr) Then
                        ' Plain text path: emoji symbols become images, and the text is wrapped by
                        ' ReplaceToPRE before the entity, currency, link and local-path
                        ' conversions run.
                        msg = Modcommon.ReplaceEmojiSymbolToImage(msg)
                        ImageHtml = StringHelper.ReplaceToPRE(msg, "", isSmallVoiceMessage)
                        ' Comparing the nullable with False yields Nothing when it is null, so a
                        ' null isApiNotify takes the shorter Else pipeline, just as True does.
                        If isApiNotify = False Then
                            ImageHtml = StringHelper.ReplaceAMP(ImageHtml)
                            ImageHtml = StringHelper.ReplaceCurrencySign(ImageHtml)
                            ImageHtml = StringHelper.ReplaceRegisteredSign(ImageHtml)
                            ImageHtml = Pathing.ConvertUrlsToLinks(ImageHtml)
                            ' Extra messages keep local paths unconverted; all other text gets
                            ' them turned into links.
                            If Not isReplyExtraMessage Then
                                ImageHtml = Pathing.ConvertLocalPath(ImageHtml)
                            End If
                            ImageHtml = PluginReplaceMessage.ReplaceMessage(ImageHtml)

                            ' Names become links only in group and room chats, where several
                            ' senders appear.
                            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                                ImageHtml = Pathing.ConvertNameToLink(ImageHtml)
                            End If
                        Else
                            ImageHtml = Pathing.ConvertUrl(ImageHtml)
                            ImageHtml = Pathing.ConvertLocalPath(ImageHtml)
                            ImageHtml = Pathing.ConvertNameToLink(ImageHtml)
                        End If

                        ImageHtml = StringHelper.ReplaceRegisteredSign(ImageHtml)
                    Else
                        ' File messages use the prepared file markup unchanged. Image files also
                        ' get image CSS, with important-message appended for type code "6".
                        ImageHtml = filestr
                        fileClass = " filebullet"
                        If RegexHelper.IsImageFileMessage(ImageHtml) Then imagemessagecss = Actions.GetFileImageCss(fileDescription) & If(replyMessageID = "6", " important-message", "")
                    End If
                Else
                    ' Voice call entries pass msg through without any conversion; it is rendered
                    ' by GetVoiceMessage further on.
                    ImageHtml = msg
                End If
            End If

            If type.Equals("S") Then
            End If

            ' API notifications use fromName when no title is given. After rendering, fromName is
            ' cleared. An acknowledgement bullet block is built only if an acknowledgement image
            ' was set, and a button only when that image carries the r-inactive class, meaning a
            ' received message the user has not acknowledged yet.
            If isApiNotify = True Then
                If String.IsNullOrEmpty(apiTitle) Then apiTitle = fromName

                Dim acknowledges As String = String.Empty
                Dim ButtonHTML As String = String.Empty

                If Not String.IsNullOrEmpty(acknowledgeImage) Then
                    acknowledges = CStr(GetAckBubbleBulletMessage(xArg, msgID, acknowledgeImage, chattime, "", (xArg.IsChatRoom OrElse xArg.IsGroupChat), fromName, ackUsers))
                    If StringHelper.GetClassnameFromHTML(acknowledgeImage) = "r-inactive" Then
                        ButtonHTML = CStr(GetAckButton(xArg, msgID, Modcommon.OMLOGDB.CTableName(chattime)))
                    End If
                End If

                bHTML &= ApiNotification.GetNotificationMessage(apiTitle, chattime, ImageHtml, apiColor, String.Format("c_{0}", msgID), True, msgID, acknowledges, ButtonHTML, reactedUsers, xArg.Key, False)
                fromName = String.Empty
            Else
                If isRightSideNotify Then
                    bHTML &= BrowserHelper.GetRightSideHtml(msg, Modcommon.IsTaskMsg(msg), chattime, fromName, "")
                Else
                    If isGroupChatSubject Then
                        ' The subject is assigned rather than appended, which drops any date
                        ' header built above. It uses the HTML-encoded original text, with
                        ' newlines turned into breaks and URLs into links.
                        bHTML = String.Format("<div id='subject_{1}' class='subject'>{0}</div>", OM.Common.Func.HttpHtmlEncode(subjectText), xArg.Key)
                        bHTML = StringHelper.ReplaceNewlineToBR(bHTML)
                        bHTML = Pathing.ConvertUrl(bHTML)

                        ' When the named file exists in the temp folder, a task keyed by chat key
                        ' is queued to update the tab title and image, passing the form text and
                        ' the file path.
                        Dim filepath As String = IO.Path.Combine(Modcommon.TEMP_PATH, fileName)
                        If IO.File.Exists(filepath) Then
                            ToDoIntervalTask.Add(String.Format("TitleImageChange_{0}", xArg.Key), AddressOf BrowserHelper.ChangeTabTitleAndImage, 1, New String() {xArg.Key, chatForm.Text, filepath})
                        End If
                    Else
                        'voicecall message added
                        If isVoicecall = True Then
                            bHTML &= GetVoiceMessage(ImageHtml, chattime)
                        Else
                            Dim nameHTML As String = String.Empty

                            ' Only the first message of a run gets a name header; the profile
                            ' block is added only in group or room chats.
                            If Not sameUser Then
                                nameHTML = GetNameHtml(fromName, chattime, CStr(xArg.Gcolor(fromName)), "")

                                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                                    Dim luser As LUser = UserCollection.GetUserByName(fromName)
                                    userProfileHTML = GetUserProfileHtml(luser, fromName)
                                End If
                            End If

                            If Not isReplyExtraMessage Then
                                bHTML &= BrowserHelper.GetMultiSelectionMessageHtml(xArg, msgID)
                            End If

                            ' The class list joins the base, edit and file classes, e.g. "bullet
                            ' edit_bullet filebullet" for an edited file message. The bubble body
                            ' is the reply quote, then the content, then the forwarded part.
                            bHTML &= GetMessageHTML(xArg, fromName, replyHtml & ImageHtml & forwardHtml, msgID, "bullet " & classes & fileClass,
                                                  "", bulletimg, sameUser, chattime, acknowledgeImage, (xArg.IsChatRoom OrElse xArg.IsGroupChat), ackUsers, starred, "", "",
                                                  fileDescription, nameHTML, imagemessagecss, userProfileHTML, "",
                                                  False, "", reactedUsers)
                        End If
                    End If
                End If
            End If

            Return bHTML
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        Finally
            ' Return has already taken the value of bHTML before Finally runs, so clearing the
            ' locals here does not change the returned markup.
            bHTML = String.Empty
            bulletimg = String.Empty
        End Try
    End Function

End Class
