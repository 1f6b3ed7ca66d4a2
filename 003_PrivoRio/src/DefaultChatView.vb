' Builds the HTML, CSS and JavaScript strings that the default chat view renders. The style
' methods join CSS from shared helpers in a fixed order, and the small builders return markup for
' bullets, stars, seals and acknowledgement buttons. GetGalleryHistoryChat turns one history
' message into an HTML fragment, picking bullet, acknowledgement and header markup from the
' message flags. Successive calls share state through the ExtendsChatArgs object: its Gcolor map
' keeps each sender's colour, GalleryPrevDate decides whether a date header is emitted, and
' GalleryChatTime is set to the current message time.
Imports System.IO
Imports OM
Imports OM.Common

Partial Public Class DefaultChatView
    Implements IChatView

    Public Function GetStyles() As String Implements IChatView.GetStyles
        ' Sheets are joined in this order with newlines, so at equal specificity a rule from a
        ' later sheet overrides an earlier one; this class's own GetCommonCSS sits between the
        ' vote-poll and bubble-header sheets.
        Return BubbleChatViewCSS.GetResetCSS() & vbNewLine _
            & DefaultChatViewCSS.GetMainCSS() & vbNewLine _
            & DefaultChatViewCSS.GetFileCSS() & vbNewLine _
            & HtmlHelper.GetAnimationCSS() & vbNewLine _
            & BrowserHelper.GetCommonCSS() & vbNewLine _
            & DefaultChatViewCSS.GetGroupChatUserProfileCSS() & vbNewLine _
            & HtmlHelper.GetFileAlreadyExistsCSS() & vbNewLine _
            & BrowserHelper.GetReactMessageCSS() & vbNewLine _
            & OM.Common.HtmlHelper.GetPinMessageCSS() & vbNewLine _
            & HtmlHelper.GetCustomCheckboxCSS() & vbNewLine _
            & BrowserHelper.GetVotePollCSS() & vbNewLine _
            & GetCommonCSS() & vbNewLine _
            & BrowserHelper.GetNewBubbleHeaderCSS() & vbNewLine _
            & BrowserHelper.GetNewCompactFileAndStarCSS() & vbNewLine _
            & BrowserHelper.GetNewNotifyCardCSS() & vbNewLine _
            & BrowserHelper.GetMarkdownCSS()
    End Function

    Public Function GetViewlogStyles() As String Implements IChatView.GetViewlogStyles
        ' Starts from the reset sheet and the full GetStyles output, then appends the viewlog
        ' sheets, so viewlog rules come after the main rules and win at equal specificity.
        Return BubbleChatViewCSS.GetResetCSS() & vbNewLine _
            & GetStyles() & vbNewLine _
            & DefaultChatViewCSS.GetViewlogCSS() & vbNewLine _
            & BrowserHelper.GetCommonCSS() & vbNewLine _
            & HtmlHelper.GetCustomCheckboxCSS() & vbNewLine _
            & BrowserHelper.GetVotePollCSS() & vbNewLine _
            & HtmlHelper.GetFontCSSCompactViewforViewlog() & vbNewLine _
            & BrowserHelper.GetViewLogCommonCSS() & vbNewLine _
            & BrowserHelper.GetNewBubbleHeaderCSS() & vbNewLine _
            & BrowserHelper.GetNewCompactFileAndStarCSS() & vbNewLine _
            & BrowserHelper.GetNewNotifyCardCSS() & vbNewLine _
            & BrowserHelper.GetMarkdownCSS()
    End Function

    Public Function GetJS(Optional ByVal isViewLog As Boolean = False) As String Implements IChatView.GetJS
        ' Passes isViewLog straight through, so the same main script serves both the live chat and
        ' the viewlog.
        Return DefaultChatViewJS.GetMainJS(isViewLog)
    End Function

    Public Function GetCommonCSS() As String Implements IChatView.GetCommonCSS
        ' Returns the view's common CSS as one string, unchanged.
        Return String.Concat(DefaultChatViewCSS.GetCommonCSS())
    End Function

    Public Function GetDefaultFontColor() As String Implements IChatView.GetDefaultFontColor
        ' Converts the template's foreground colour into the string form the view uses.
        Return Modcommon.FromColor(OM.Common.Template.FORE_COLOR)
    End Function

    Public Function IsEditableFontStyle() As Boolean Implements IChatView.IsEditableFontStyle
        Return True
    End Function

    Public Function GetBulletImage(Optional ByVal title As String = "", Optional ByVal cssClass As String = "") As String Implements IChatView.GetBulletImage
        ' The bullet image is cached in the temp folder under a fixed name and written from
        ' resources only when missing, so later calls reuse the same file.
        Dim url As String = Path.Combine(Modcommon.TEMP_PATH, "bullets134.png")
        If Not File.Exists(url) Then
            My.Resources.bullets12_n3.Save(url)
        End If
        If Not String.IsNullOrEmpty(title) Then
            ' The title becomes a whole attribute with a leading space so it fits straight after
            ' the class attribute; for example "Read" becomes " title='Read'", and an empty title
            ' adds nothing.
            title = String.Format(" title='{0}'", title)
        End If
        ' With cssClass "read" and no title this yields an img tag pointing at the cached file
        ' with class='read'.
        Return String.Format("<img src=""{0}"" class='{1}'{2} />", url, cssClass, title)
    End Function

    Public Function GetStarredMessage(ByVal messageID As String, Optional ByVal cssClass As String = "") As String Implements IChatView.GetStarredMessage
        ' The span id "sr_" plus the message id identifies the star, and a click passes the same
        ' id to the host's RemoveStarredMessage.
        Return String.Format("<span id='sr_{2}' class='starred {1}' onclick=""window.external.RemoveStarredMessage('{2}')"" ><img src=""{0}"" title='Starred Message' /></span>", HtmlHelper.GetStarredImage(), cssClass, messageID)
    End Function

    Public Function GetAcknowledgementBulletImage(Optional ByVal cssClass As String = "") As String Implements IChatView.GetAcknowledgementBulletImage
        Return BrowserHelper.GetAckImg(cssClass)
    End Function

    Public Function GetAckButton(xArg As ExtendsChatArgs, messageID As String, tableName As String) As Object Implements IChatView.GetAckButton
        ' A missing xArg leaves the key empty instead of failing.
        Dim key As String = String.Empty
        If xArg IsNot Nothing Then
            key = xArg.Key
        End If
        ' The button id is "ab_" plus the message id, and sendacknowledgement receives the key,
        ' message id and table name in that order.
        Return String.Format("<button id='ab_{0}' class='btn btn-small btn-ack' onclick=""sendacknowledgement('{2}','{0}','{1}')"">Acknowledge</button>", messageID, tableName, key)
    End Function

    Public Function IsShowFontIconInChatToolbar() As Boolean Implements IChatView.IsShowFontIconInChatToolbar
        Return True
    End Function

    Public Function GetSealMessage(ByVal messageID As String) As String Implements IChatView.GetSealMessage
        ' The sealed placeholder shows only the seal image with a translated tooltip; a click
        ' calls removeseal with the element and the message id.
        Return String.Format("<div class='msg_body' title='{2}' style='cursor: pointer;' onclick='javascript:removeseal(this, ""{1}"");'><img src=""{0}"" /></div>", HtmlHelper.GetSealImage(), messageID, Modcommon.ChangeLanguageForText("Click here to see the message"))
    End Function

    Public Function GetSealedStyle(ByVal styles As String) As String Implements IChatView.GetSealedStyle
        ' Hides the real message body behind the seal, for example "color:red" becomes
        ' "color:red;display:none;".
        Return String.Format("{0};display:none;", styles)
    End Function

    Public Function GetGroupChatDefaultMessageStatus() As String Implements IChatView.GetGroupChatDefaultMessageStatus
        Return "read"
    End Function

    Public Function GetChatStyles(style) As String Implements IChatView.GetChatStyles
        Return style
    End Function

    Public Function GetGalleryHistoryChat(chatForm As ChatMaster, xArg As ExtendsChatArgs, ByVal sameUser As Boolean, ByVal chattime As Date, ByVal userID As Long, ByVal type As String, ByVal toName As String, ByVal fromName As String, Optional ByVal msg As String = "", Optional ByVal msgID As String = "", Optional ByVal filestr As String = "", Optional ByVal isUnread As Boolean = False, Optional ByVal isEdit As Boolean? = False, Optional ByVal isApiNotify As Boolean? = False, Optional ByVal apiColor As String = "", Optional ByVal apiTitle As String = "", Optional ByVal isDelivered As Boolean? = False, Optional ByVal isServerDelivered As Boolean? = False, Optional ByVal isVoicecall As Boolean? = False, Optional ByVal isGroupChatSubject As Boolean = False, Optional ByVal fileName As String = "", Optional ByVal isRightSideNotify As Boolean = False, Optional ByVal msgformat As String = "", Optional ByVal replyMessageID As String = "", Optional ByVal fileAttachedPath As String = "", Optional ByVal isAcknowledgement As Boolean? = False, Optional ByVal ackUsers As String = "", Optional ByVal isAcknowledged As Boolean? = False, Optional ByRef jMessage As OM.Common.JsonMessage = Nothing, Optional ByVal isPluginFile As Boolean = False, Optional ByVal fileDescription As String = "", Optional isHtml As Boolean = False, Optional ByVal remoteServerID As Long = 0, Optional votedUsers As String = "") As String Implements IChatView.GetGalleryHistoryChat
        Dim tmp As String = String.Empty
        Dim msgstr As String
        Dim isRTL As Boolean
        Dim iconStr As String = String.Empty
        Dim filebulletstr As String = String.Empty
        Dim filedimstr As String = String.Empty
        Dim starredMessageStr As String
        Dim bulletimg As String
        Dim isFavouriteMessage As Boolean
        Try
            Dim replyMessage As String = String.Empty
            Dim replyMessageString As String = String.Empty
            Dim acknowledgementImage As String = String.Empty
            If Not String.IsNullOrEmpty(replyMessageID) Then
                ' Reads xArg.Key and xArg.Gcolor directly, so a reply requires a non-null xArg.
                replyMessage = HtmlHelper.GetReplyMessage(xArg, jMessage, msg, userID, xArg.Key, replyMessageID, xArg.Gcolor, , chatForm, Nothing, type, fileAttachedPath, msgID, , , remoteServerID, fromName, toName, votedUsers)
                ' For reply ids "1", "5" and "7" the reply markup moves from before the message
                ' body to after it.
                Select Case replyMessageID
                    Case "1", "5", "7"
                        replyMessageString = replyMessage
                        replyMessage = String.Empty
                End Select
                ' When a JsonMessage is present, its Message text replaces msg for all later
                ' rendering.
                If jMessage IsNot Nothing Then
                    msg = jMessage.Message
                End If
            End If

            isFavouriteMessage = StarredMessagesHelper.CheckMessageExists(msgID)

            ' Null delivery flags are set to False so the bullet choice below treats unknown as
            ' not delivered.
            If Not isDelivered.HasValue Then
                isDelivered = False
            End If
            If Not isServerDelivered.HasValue Then
                isServerDelivered = False
            End If
            ' "read" is the default bullet; the unread and edit branches below may replace it.
            bulletimg = HtmlHelper.GetBulletImage(, "read")
            Dim acknowledgementClassPostfix As String
            ' A null isAcknowledged counts as not acknowledged.
            If isAcknowledgement Then
                ' A direct sender sees "s-inactive" or "s-active" and a receiver "r-inactive" or
                ' "r-active", depending on whether the message is acknowledged.
                If Not isAcknowledged.GetValueOrDefault() Then
                    If type.Equals("S") Then
                        acknowledgementClassPostfix = "s-inactive"
                    Else
                        acknowledgementClassPostfix = "r-inactive"
                    End If
                Else
                    If type.Equals("S") Then
                        acknowledgementClassPostfix = "s-active"
                    Else
                        acknowledgementClassPostfix = "r-active"
                    End If
                    If xArg.IsChatRoom Then
                        ' In a chat room the active state holds only if the current user appears
                        ' in ackUsers; for example "Ann||x;Bob||y" is wrapped to
                        ' ";Ann||x;Bob||y;", which contains ";Bob||" for user Bob.
                        If String.IsNullOrEmpty(ackUsers) OrElse Not String.Format(";{0};", ackUsers).Contains(String.Format(";{0}||", ExClient.Client().Displayname)) Then
                            acknowledgementClassPostfix = "r-inactive"
                        End If
                    End If
                End If
                ' In group chats and rooms the sender's state ignores the earlier result: active
                ' exactly when ackUsers is non-empty.
                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                    If type.Equals("S") Then
                        If String.IsNullOrEmpty(ackUsers) Then
                            acknowledgementClassPostfix = "s-inactive"
                        Else
                            acknowledgementClassPostfix = "s-active"
                        End If
                    End If
                End If
                ' The postfix becomes the image's CSS class, which is read back later to decide
                ' whether to show the Acknowledge button.
                acknowledgementImage = GetAcknowledgementBulletImage(acknowledgementClassPostfix)
            End If

            ' For unread messages the sender's bullet goes delivered, then server-delivered, then
            ' non-delivered in that priority, while a receiver always gets "unread".
            If isUnread Then
                If type.Equals("S") Then
                    If isDelivered Then
                        bulletimg = HtmlHelper.GetBulletImage(, "delivered")
                    Else
                        If isServerDelivered Then
                            bulletimg = HtmlHelper.GetBulletImage(, "server-delivered")
                        Else
                            bulletimg = HtmlHelper.GetBulletImage(, "non-delivered")
                        End If
                    End If
                Else
                    bulletimg = HtmlHelper.GetBulletImage(, "unread")
                End If
            End If

            Dim editstr As String = ""
            If Not isEdit.HasValue Then
                isEdit = False
            End If
            If apiColor Is Nothing Then
                apiColor = String.Empty
            End If
            ' An edited message with empty text renders nothing at all.
            If isEdit Then
                If String.IsNullOrEmpty(msg) Then
                    Return ""
                End If
                ' Edited messages use the edit bullet family, following the same delivered or
                ' server-delivered priority as the unread case.
                bulletimg = HtmlHelper.GetBulletImage(, "edit")
                If isUnread Then
                    If type.Equals("S") Then
                        If isDelivered Then
                            bulletimg = HtmlHelper.GetBulletImage(, "edit-delivered")
                        Else
                            If isServerDelivered Then
                                bulletimg = HtmlHelper.GetBulletImage(, "edit-server-delivered")
                            Else
                                bulletimg = HtmlHelper.GetBulletImage(, "edit-non-delivered")
                            End If
                        End If
                    Else
                        bulletimg = HtmlHelper.GetBulletImage(, "o_edit")
                    End If
                End If
                ' Adds the edit_bullet class to the bullet markup built later.
                editstr = " edit_bullet"
            End If

            xArg.GalleryChatTime = chattime

            ' Colours are assigned only to new senders. Count Mod 5 cycles a five-colour palette,
            ' so the sixth sender (Count 5) reuses colour index 0; below five both branches pick
            ' the same index.
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                If sameUser = False AndAlso Not xArg.Gcolor.ContainsKey(fromName) Then
                    If xArg.Gcolor.Count >= 5 Then
                        xArg.Gcolor.Add(fromName, OM.Common.Template.USER_COLORS(xArg.Gcolor.Count Mod 5))
                    Else
                        xArg.Gcolor.Add(fromName, OM.Common.Template.USER_COLORS(xArg.Gcolor.Count))
                    End If
                End If
            End If
            ' Year 1900 marks that there is no previous message. A new day resets sameUser so the
            ' name header repeats, and a date header box is added only when the classified header
            ' name changes.
            If xArg.GalleryPrevDate.Year = 1900 OrElse DateDiff(DateInterval.Day, xArg.GalleryPrevDate.Date, chattime.Date) <> 0 Then
                sameUser = False
                If xArg.GalleryPrevDate.Year = 1900 OrElse BrowserHelper.GetClassifyHeaderName(xArg.GalleryPrevDate) <> BrowserHelper.GetClassifyHeaderName(chattime) Then
                    tmp = tmp + BrowserHelper.GetClassifyDateHeaderBox(chattime)
                End If
            End If

            ' Keeps the raw text for the group subject before emoji and link conversion change
            ' msg.
            Dim subjectText As String = msg
            If isPluginFile Then
                msgstr = HtmlHelper.GetPluginFileHTML(msg)
            Else
                ' Voice call text is used as is; other messages are either converted text or
                ' prebuilt file markup.
                If Not isVoicecall.GetValueOrDefault() Then
                    If String.IsNullOrEmpty(filestr) Then
                        ' Emoji are replaced before the PRE conversion so the converted message
                        ' already contains the images.
                        msg = Modcommon.ReplaceEmojiSymbolToImage(msg)
                        msgstr = StringHelper.ReplaceToPRE(msg, , isRTL)
                        ' Ordinary messages get ampersand, currency, URL, local-path and plugin
                        ' conversions, and name links only in group chats and rooms. API
                        ' notifications use ConvertUrl and always get name links.
                        If Not isApiNotify Then
                            msgstr = StringHelper.ReplaceAMP(msgstr)
                            msgstr = StringHelper.ReplaceCurrencySign(msgstr)
                            msgstr = Pathing.ConvertUrlsToLinks(msgstr)
                            msgstr = Pathing.ConvertLocalPath(msgstr)
                            msgstr = PluginReplaceMessage.ReplaceMessage(msgstr)
                            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                                msgstr = Pathing.ConvertNameToLink(msgstr)
                            End If
                        Else
                            msgstr = Pathing.ConvertUrl(msgstr)
                            msgstr = Pathing.ConvertLocalPath(msgstr)
                            msgstr = Pathing.ConvertNameToLink(msgstr)
                        End If
                        msgstr = StringHelper.ReplaceRegisteredSign(msgstr)
                    Else
                        ' File messages use the prebuilt filestr and add the filebullet class and
                        ' a bottom separator.
                        msgstr = filestr
                        filebulletstr = " filebullet"
                        filedimstr = "<div class='bottom_sep'></div>"
                    End If
                Else
                    msgstr = msg
                End If
            End If

            ' Own messages use a different nickname class from other users' messages.
            Dim nickname As String = "nickname"
            If type.Equals("S") Then
                nickname = "currentusernickname"
            End If
            If isApiNotify Then
                ' An API notification without a title falls back to the sender name. fromName is
                ' then cleared, which affects only this call because it is passed ByVal.
                If String.IsNullOrEmpty(apiTitle) Then
                    apiTitle = fromName
                End If
                tmp = tmp & ApiNotification.GetNotificationMessage(apiTitle, chattime, msgstr, apiColor, String.Format("c_{0}", msgID), True, msgID)
                fromName = String.Empty
            Else
                If isRightSideNotify Then
                    tmp = tmp & BrowserHelper.GetRightSideHtml(msg, Modcommon.IsTaskMsg(msg), chattime, fromName)
                Else
                    If isGroupChatSubject Then
                        ' The subject assignment replaces tmp rather than appending, so any date
                        ' header built earlier is discarded. The text is HTML-encoded before
                        ' newlines become line breaks and URLs become links.
                        tmp = String.Format("<div id='subject_{1}' class='subject'>{0}</div>", OM.Common.Func.HttpHtmlEncode(subjectText), xArg.Key)
                        tmp = StringHelper.ReplaceNewlineToBR(tmp)
                        tmp = Pathing.ConvertUrl(tmp)
                        Dim fpath As String = Path.Combine(Modcommon.TEMP_PATH, fileName)
                        If File.Exists(fpath) Then
                            ' When the subject's image file exists in the temp folder, a task
                            ' named after the chat key is scheduled to update the tab title and
                            ' image.
                            ToDoIntervalTask.Add(String.Format("TitleImageChange_{0}", xArg.Key), AddressOf BrowserHelper.ChangeTabTitleAndImage, 1, New String() {xArg.Key, chatForm.Text, fpath})
                        End If
                    Else
                        If isVoicecall Then
                            tmp = tmp & "<div class=""msg_alertstatus_main""><div class='radius_box'>" & HtmlHelper.GetCallImage(msgstr) & "<span class=""msg_alertstatus"">" & msgstr & "</span></div><div id=""newmsg""  class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(chattime) & "</div></div><div class='sep'></div>"
                        Else
                            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                                Dim msgHeaderstr As String
                                ' The coloured name header appears only when the sender changes or
                                ' a new day starts; dt carries the time as "hh:mm tt" in invariant
                                ' culture.
                                If Not sameUser Then
                                    Dim user As LUser = UserCollection.GetUserByName(fromName)
                                    Dim profileHtmlStr As String = GetUserProfileHtml(user, fromName)
                                    msgHeaderstr = String.Format("<div class='name-container'>{5}<span class=""{0}"" dt='{1}' style='color:{2}'>{3} </span><span class=""msg_time"">{4}</span></div><div class='sep'></div>", nickname, chattime.ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture), xArg.Gcolor(fromName), OM.Common.Func.HttpHtmlEncode(fromName), Modcommon.ToFullDateTimeFormat(chattime), profileHtmlStr)
                                Else
                                    msgHeaderstr = String.Empty
                                End If
                                tmp = tmp & msgHeaderstr & filedimstr & GetBulletMessage(msgID, bulletimg, editstr & filebulletstr)
                            Else
                                ' IIf evaluates both branches, so the header string is always
                                ' built even when sameUser makes it unused.
                                tmp = tmp & IIf(Not sameUser, "<span class=""" & nickname & """ dt='" & chattime.ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture) & "' >" & OM.Common.Func.HttpHtmlEncode(fromName) & " </span><span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(chattime) & "</span><div class='sep'></div>", "") & filedimstr & GetBulletMessage(msgID, bulletimg, editstr & filebulletstr)
                            End If
                            starredMessageStr = String.Empty
                            If isFavouriteMessage Then
                                starredMessageStr = GetStarredMessage(msgID)
                            End If
                            If String.IsNullOrEmpty(filestr) Then
                                Dim acknowledgementStr As String = String.Empty
                                Dim acknowledgementButtonStr As String = String.Empty
                                If Not String.IsNullOrEmpty(acknowledgementImage) Then
                                    ' Acknowledgement markup applies only to text messages; the
                                    ' log table name is derived from the chat time.
                                    acknowledgementStr = GetAckBulletMessage(xArg, msgID, acknowledgementImage, Modcommon.OMLOGDB.CTableName(chattime), IIf(type.Equals("S"), "ack-s-status", ""), xArg.IsGroupChat OrElse xArg.IsChatRoom, fromName, ackUsers)
                                    ' The Acknowledge button is shown only for the "r-inactive"
                                    ' state, meaning a receiver who has not yet acknowledged.
                                    If StringHelper.GetClassnameFromHTML(acknowledgementImage) = "r-inactive" Then
                                        acknowledgementButtonStr = GetAckButton(xArg, msgID, Modcommon.OMLOGDB.CTableName(chattime))
                                    End If
                                End If
                                ' When acknowledgement markup is present, the body width is capped
                                ' at 70% to leave room for it. The body order is leading reply,
                                ' message, trailing reply, then file description.
                                tmp = tmp & "<div id='c_" & msgID & "' " & Modcommon.GetTmArg(chattime) & Modcommon.GetUnArg(fromName) & " class=""msg_body"" style='" & IIf(Not String.IsNullOrEmpty(acknowledgementStr), ";max-width:70%", "") & "'>" & replyMessage & msgstr & replyMessageString & GetFileDescriptionHtml(fileDescription) & "</div>" & starredMessageStr & acknowledgementButtonStr & acknowledgementStr
                            Else
                                ' File messages carry no reply or acknowledgement markup, only the
                                ' description and the star.
                                tmp = tmp & "<div id='c_" & msgID & "' class=""msg_body"">" & msgstr & GetFileDescriptionHtml(fileDescription) & "</div>" & starredMessageStr
                            End If
                            tmp = tmp & "<div class='sep'></div>"
                        End If
                    End If
                End If
            End If

            ' Returns the accumulated fragment; the Finally block clearing tmp afterwards does not
            ' change the value already returned.
            Return tmp
        Catch ex As Exception
            ' After logging, the function ends without a Return, so the caller gets Nothing
            ' instead of HTML.
            OM.Common.Func.LogData(ex)
        Finally
            tmp = String.Empty
            bulletimg = String.Empty
        End Try
    End Function
End Class
