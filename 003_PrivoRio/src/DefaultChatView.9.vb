Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports mshtml
Imports OM.Common
Imports OM.Common.ImageHelper
Imports OM.Common.Modcommon
Imports OM.Common.Template
Imports OM.File.Actions
Imports OM.File.Util
Imports OM.OMDB.DTO
Imports OM.Plugin
Imports OM.Plugin.Util
Imports OM.User

''' <summary>
''' Builds the HTML and CSS for the compact chat view: style and script bundles for the live chat
''' and the view-log window, markup for every kind of message row (history, live incoming and
''' outgoing, group, edited, deleted, call, notification and file-transfer rows) and the date
''' headers between them. Rows share one shape: an optional name and time header, a bullet span
''' 'b_&lt;id&gt;' inside 'be_&lt;id&gt;', and a 'msg_body' div 'c_&lt;id&gt;' carrying tm and un
''' attributes, followed by star, acknowledgement and reaction parts. The context-menu, edit, delete
''' and copy methods walk back from a clicked element to these ids and class names, so markup and
''' lookups must change together. History builders keep per-chat state on ExtendsChatArgs: the
''' previous row date decides when a date header appears, and Gcolor keeps the colour given to each
''' group sender.
''' </summary>
Public Class DefaultChatView
    Implements IChatView

    Public Function GetStyles() As String Implements IChatView.GetStyles
        ' Sheets are joined in a fixed order with a CRLF between them. Where two sheets set the
        ' same property with equal specificity, the later one wins, so moving an entry can change
        ' the look. The view's own common sheet, from GetCommonCSS, sits after the poll styles and
        ' before the new bubble header rules.
        Return BubbleChatViewCSS.GetResetCSS() + vbCrLf + DefaultChatViewCSS.GetMainCSS() + vbCrLf + DefaultChatViewCSS.GetFileCSS() + vbCrLf + HtmlHelper.GetAnimationCSS() + vbCrLf + BrowserHelper.GetCommonCSS() + vbCrLf + DefaultChatViewCSS.GetGroupChatUserProfileCSS() + vbCrLf + HtmlHelper.GetFileAlreadyExistsCSS() + vbCrLf + BrowserHelper.GetReactMessageCSS() + vbCrLf + OM.Common.HtmlHelper.GetPinMessageCSS() + vbCrLf + HtmlHelper.GetCustomCheckboxCSS() + vbCrLf + BrowserHelper.GetVotePollCSS() + vbCrLf + GetCommonCSS() + vbCrLf + BrowserHelper.GetNewBubbleHeaderCSS() + vbCrLf + BrowserHelper.GetNewCompactFileAndStarCSS() + vbCrLf + BrowserHelper.GetNewNotifyCardCSS() + vbCrLf + BrowserHelper.GetMarkdownCSS()
    End Function

    Public Function GetViewlogStyles() As String Implements IChatView.GetViewlogStyles
        ' Starts with the reset sheet and the whole live-chat bundle from GetStyles, then layers
        ' the view-log sheet on top. Several sheets (reset, common, checkbox, poll, header,
        ' compact file, notify card, markdown) therefore appear twice; the repeats come after the
        ' view-log sheet, so where they overlap with it, their rules win again.
        Return BubbleChatViewCSS.GetResetCSS() + vbCrLf + GetStyles() + vbCrLf + DefaultChatViewCSS.GetViewlogCSS() + vbCrLf + BrowserHelper.GetCommonCSS() + vbCrLf + HtmlHelper.GetCustomCheckboxCSS() + vbCrLf + BrowserHelper.GetVotePollCSS() + vbCrLf + HtmlHelper.GetFontCSSCompactViewforViewlog() + vbCrLf + BrowserHelper.GetViewLogCommonCSS() + vbCrLf + BrowserHelper.GetNewBubbleHeaderCSS() + vbCrLf + BrowserHelper.GetNewCompactFileAndStarCSS() + vbCrLf + BrowserHelper.GetNewNotifyCardCSS() + vbCrLf + BrowserHelper.GetMarkdownCSS()
    End Function

    Public Function GetJS(Optional isViewLog As Boolean = False) As String Implements IChatView.GetJS
        ' Live chat and view log share one script builder; isViewLog only selects which variant it
        ' returns.
        Return DefaultChatViewJS.GetMainJS(isViewLog)
    End Function

    Public Function GetCommonCSS() As String Implements IChatView.GetCommonCSS
        ' String.Concat with a single argument returns that text unchanged, and gives an empty
        ' string rather than Nothing when the sheet is missing.
        Return String.Concat(DefaultChatViewCSS.GetCommonCSS())
    End Function

    Public Function GetDefaultFontColor() As String Implements IChatView.GetDefaultFontColor
        ' The theme foreground colour, turned by FromColor into the colour string the markup uses.
        Return FromColor(FORE_COLOR)
    End Function

    Public Function IsEditableFontStyle() As Boolean Implements IChatView.IsEditableFontStyle
        ' Fixed True: this view lets the user edit font style.
        Return True
    End Function

    Public Function GetBulletImage(Optional title As String = "", Optional cssClass As String = "") As String Implements IChatView.GetBulletImage
        ' The bullet resource is written once into the temp folder under a fixed file name and
        ' that file is reused on later calls. Because only existence is checked, a file already at
        ' that path is never overwritten.
        Dim b12 As String = System.IO.Path.Combine(TEMP_PATH, "bullets134.png")
        If Not File.Exists(b12) Then
            My.Resources.bullets12_n3.Save(b12)
        End If
        ' The title attribute is only added when a title is given, so an empty title yields no
        ' attribute at all rather than an empty one.
        If Not String.IsNullOrEmpty(title) Then title = String.Format(" title='{0}'", title)
        ' The src is the local temp path; the class attribute is always emitted, even when
        ' cssClass is empty.
        Return String.Format("<img src=""{0}"" class='{1}'{2} />", b12, cssClass, title)
    End Function

    Public Function GetStarredMessage(messageID As String, Optional cssClass As String = "") As String
        ' Wraps the starred icon in span 'sr_<id>'; clicking it asks the host to remove the star
        ' for that message id. The history and view-log builders call this only when the message
        ' is found in the starred store.
        Return String.Format("<span id='sr_{2}' class='starred {1}' onclick=""window.external.RemoveStarredMessage('{2}')"" ><img src=""{0}"" title='Starred Message' /></span>", HtmlHelper.GetStarredImage(""), cssClass, messageID)
    End Function

    Public Function GetAcknowledgementBulletImage(Optional cssClass As String = "") As String Implements IChatView.GetAcknowledgementBulletImage
        ' Delegates to the shared helper. The class given here (s-active, s-inactive, r-active,
        ' r-inactive) ends up inside the image markup and is read back later by
        ' GetClassnameFromHTML to decide visibility and whether an Acknowledge button is shown.
        Return BrowserHelper.GetAckImg(cssClass)
    End Function

    Public Function GetAckButton(xArg As ExtendsChatArgs, messageID As String, tableName As String) As Object Implements IChatView.GetAckButton
        Dim e As String = String.Empty
        ' Without chat arguments the chat key handed to the script is an empty string.
        If xArg IsNot Nothing Then e = xArg.Key
        ' Button id is 'ab_<messageID>'; sendacknowledgement receives chat key, message id and log
        ' table name, in that order.
        Return String.Format("<button id='ab_{0}' class='btn btn-small btn-ack' onclick=""sendacknowledgement('{2}','{0}','{1}')"">Acknowledge</button>", messageID, tableName, e)
    End Function

    Public Function IsShowFontIconInChatToolbar() As Boolean Implements IChatView.IsShowFontIconInChatToolbar
        ' Fixed True: the font icon is shown in this view's chat toolbar.
        Return True
    End Function

    Public Function GetSealMessage(messageID As String) As String Implements IChatView.GetSealMessage
        ' Placeholder for a sealed message: the seal image sits in a clickable msg_body div whose
        ' click calls removeseal with the message id. The tooltip text goes through the language
        ' lookup first.
        Return String.Format("<div class='msg_body' title='{2}' style='cursor: pointer;' onclick='javascript:removeseal(this, ""{1}"");'><img src=""{0}"" /></div>", HtmlHelper.GetSealImage(), messageID, Modcommon.ChangeLanguageForText("Click here to see the message"))
    End Function

    Public Function GetSealedStyle(styles As String) As String Implements IChatView.GetSealedStyle
        ' Appends display:none so the real content stays hidden until the seal is removed.
        ' Example: 'color:red' becomes 'color:red;display:none;'.
        Return String.Format("{0};display:none;", styles)
    End Function

    Public Function GetGroupChatDefaultMessageStatus() As String Implements IChatView.GetGroupChatDefaultMessageStatus
        ' Group messages in this view start in the read state.
        Return "read"
    End Function

    Public Function GetChatStyles(style As Object) As String Implements IChatView.GetChatStyles
        ' The style object is returned as its string form, with no changes for this view.
        Return CStr(style)
    End Function

    ''' <summary>
    ''' Gets the galleryhistory chat.
    ''' </summary> 
    ''' <returns></returns>
    Public Function GetGalleryHistoryChat(chatForm As ChatMaster, xArg As ExtendsChatArgs, sameUser As Boolean, chattime As Date, userID As Long, type As String, toName As String, fromName As String, Optional msg As String = "", Optional msgID As String = "", Optional filestr As String = "", Optional isUnread As Boolean = False, Optional isEdit As Boolean? = False, Optional isApiNotify As Boolean? = False, Optional apiColor As String = "", Optional apiTitle As String = "", Optional isDelivered As Boolean? = False, Optional isServerDelivered As Boolean? = False, Optional isVoicecall As Boolean? = False, Optional isGroupChatSubject As Boolean = False, Optional fileName As String = "", Optional isRightSideNotify As Boolean = False, Optional msgformat As String = "", Optional replyMessageID As String = "", Optional fileAttachedPath As String = "", Optional isAcknowledgement As Boolean? = False, Optional ackUsers As String = "", Optional isAcknowledged As Boolean? = False, Optional ByRef jMessage As JsonMessage = Nothing, Optional isPluginFile As Boolean = False, Optional fileDescription As String = "", Optional isHtml As Boolean = False, Optional remoteServerID As Long = 0, Optional votedUsers As String = "") As String Implements IChatView.GetGalleryHistoryChat
        ' Builds one history row for the gallery. Steps: choose the bullet image, build optional
        ' acknowledgement markup, give the sender a colour, add a date header, convert the text,
        ' then pick one layout (API notification, right-side notice, group subject, call entry or
        ' normal message). State shared across rows lives on xArg: GalleryChatTime is written,
        ' GalleryPrevDate is only read, so the caller must advance it between rows or every row
        ' compares against the same date. Any exception is logged and the method returns Nothing
        ' instead of HTML.
        Dim sbHistorychat As String = String.Empty
        Dim filehtml As String
        Dim filedown As String = String.Empty
        Dim group_bullet_file As String = String.Empty
        Dim bulletImage As String
        Dim bulletClass As String = String.Empty
        Dim editbullet As String = String.Empty
        Dim isDArg As Boolean
        Dim replyMessage As String = String.Empty
        Dim forwardMessage As String = String.Empty
        Dim acknowledgementBulletImage As String = String.Empty
        Dim isStarred As Boolean = False

        Try
            ' A reply id turns on the quoted-message markup. Ids "1" and "5" move that markup into
            ' the forward slot, which is placed after the message text instead of before it.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                replyMessage = HtmlHelper.GetReplyMessage(xArg, jMessage, msg, userID, xArg.Key, replyMessageID, xArg.Gcolor, "", chatForm, Nothing, type, fileAttachedPath, msgID, False, False, remoteServerID, fromName, toName, votedUsers, False)
                Select Case replyMessageID
                    Case "1", "5"
                        forwardMessage = replyMessage
                        replyMessage = String.Empty
                End Select
                ' jMessage is passed ByRef to the reply helper; when it is set, its Message
                ' replaces msg for all steps below.
                If jMessage IsNot Nothing Then
                    msg = jMessage.Message
                End If
            End If
            ' Star state is looked up by message id; it only matters in the normal layout branch,
            ' where it adds the star icon.
            isStarred = StarredMessagesHelper.CheckMessageExists(msgID)
            ' The nullable flags are turned into False so the If tests below never meet Nothing.
            If isDelivered Is Nothing Then isDelivered = False
            If isServerDelivered Is Nothing Then isServerDelivered = False
            ' The default bullet is 'read'; the unread and edit checks below overwrite it.
            bulletImage = HtmlHelper.GetBulletImage(, "read")
            ' Acknowledgement class: own rows ('S') get s-*, others r-*, inactive until
            ' acknowledged. In a chat room an acknowledged row drops back to r-inactive unless
            ' ackUsers holds an entry for the current user. Example: 'alpha||t1;beta||t2' is
            ' wrapped to ';alpha||t1;beta||t2;', which contains ';beta||' only when the display
            ' name is beta; the wrapping makes the first and last entries match the same way.
            If isAcknowledgement = True Then

                If isAcknowledged <> True Then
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
                    If xArg.IsChatRoom Then
                        If String.IsNullOrEmpty(ackUsers) OrElse Not String.Format(";{0};", ackUsers).Contains(String.Format(";{0}||", ExClient.Client().Displayname)) Then bulletClass = "r-inactive"
                    End If
                End If
                ' In group chats and rooms an own row depends only on whether anyone has
                ' acknowledged: empty ackUsers gives s-inactive, otherwise s-active, overriding
                ' the flag-based choice above.
                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                    If type.Equals("S") Then
                        If String.IsNullOrEmpty(ackUsers) Then
                            bulletClass = "s-inactive"
                        Else
                            bulletClass = "s-active"
                        End If
                    End If
                End If
                ' The chosen class is carried inside the image markup and read back further down
                ' to decide whether the Acknowledge button appears.
                acknowledgementBulletImage = GetAcknowledgementBulletImage(bulletClass)
            End If
            ' Unread rows: own messages show delivery progress, checked in the order delivered,
            ' server-delivered, then non-delivered; incoming messages show 'unread'.
            If isUnread Then
                If type.Equals("S") Then
                    If isDelivered Then
                        bulletImage = HtmlHelper.GetBulletImage(, "delivered")
                    ElseIf isServerDelivered Then
                        bulletImage = HtmlHelper.GetBulletImage(, "server-delivered")
                    Else
                        bulletImage = HtmlHelper.GetBulletImage(, "non-delivered")
                    End If
                Else
                    bulletImage = HtmlHelper.GetBulletImage(, "unread")
                End If
            End If

            ' Nothing values become False and an empty colour so the tests and the notification
            ' call below get plain values.
            If isEdit Is Nothing Then
                isEdit = False
            End If
            If apiColor Is Nothing Then
                apiColor = String.Empty
            End If
            ' An edited row with no text is dropped by returning an empty string. Otherwise the
            ' edit bullets replace the status bullet, following the same delivery order with
            ' edit-* names, and 'o_edit' for incoming unread rows.
            If isEdit Then
                If String.IsNullOrEmpty(msg) Then
                    Return ""
                End If
                bulletImage = HtmlHelper.GetBulletImage(, "edit")
                If isUnread Then
                    If type.Equals("S") Then
                        If isDelivered Then
                            bulletImage = HtmlHelper.GetBulletImage(, "edit-delivered")
                        ElseIf isServerDelivered Then
                            bulletImage = HtmlHelper.GetBulletImage(, "edit-server-delivered")
                        Else
                            bulletImage = HtmlHelper.GetBulletImage(, "edit-non-delivered")
                        End If
                    Else
                        bulletImage = HtmlHelper.GetBulletImage(, "o_edit")
                    End If
                End If
                ' Leading space because this is joined onto the file bullet class when the bullet
                ' markup is built.
                editbullet = " edit_bullet"
            End If
            ' Stores this row's time on the shared chat state.
            xArg.GalleryChatTime = chattime
            ' Colours for group senders: a sender not yet in Gcolor, met at the start of a sender
            ' block, gets palette index Count Mod 5, so colours cycle every five senders. Example:
            ' with 7 senders known the next gets USER_COLORS(2); with 3 known it gets
            ' USER_COLORS(3).
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                If sameUser = False Then
                    If xArg.Gcolor.ContainsKey(fromName) = False Then
                        If (xArg.Gcolor.Count >= 5) Then
                            xArg.Gcolor.Add(fromName, USER_COLORS(xArg.Gcolor.Count Mod 5))
                        Else
                            xArg.Gcolor.Add(fromName, USER_COLORS(xArg.Gcolor.Count))
                        End If
                    End If
                End If
            End If

            ' Year 1900 means no previous row. A new day forces the sender header to show again,
            ' but the date header is added only when GetClassifyHeaderName gives different names
            ' for the two dates, so days that fall under the same name share one header.
            If (xArg.GalleryPrevDate.Year = "1900") OrElse (DateDiff(DateInterval.Day, xArg.GalleryPrevDate.Date, chattime.Date) <> 0) Then
                sameUser = False
                If xArg.GalleryPrevDate.Year = "1900" OrElse GetClassifyHeaderName(xArg.GalleryPrevDate) <> GetClassifyHeaderName(chattime) Then
                    sbHistorychat = sbHistorychat + GetClassifyDateHeaderBox(chattime)
                End If
            End If
            ' Body conversion: plugin files get their own HTML, call entries keep msg as it is,
            ' file rows use filestr unchanged and mark the bullet as a file bullet with a bottom
            ' separator, and plain text goes through the chain below.
            If isPluginFile Then
                filehtml = HtmlHelper.GetPluginFileHTML(msg, False)
            ElseIf isVoicecall <> True Then
                If String.IsNullOrEmpty(filestr) Then
                    ' Emoji become images before the text is wrapped; each later step works on the
                    ' output of the one before, so the order of the chain matters.
                    msg = ReplaceEmojiSymbolToImage(msg)
                    filehtml = ReplaceToPRE(msg, "", isDArg)
                    ' Normal messages get ampersand and currency handling, URL and local-path
                    ' links and plugin replacements, with name links only in group chats and
                    ' rooms. API notifications take a shorter chain that always links names.
                    If isApiNotify <> True Then
                        filehtml = ReplaceAMP(filehtml)
                        filehtml = ReplaceCurrencySign(filehtml)
                        filehtml = ConvertUrlsToLinks(filehtml)
                        filehtml = ConvertLocalPath(filehtml)
                        filehtml = PluginReplaceMessage.ReplaceMessage(filehtml)
                        If xArg.IsGroupChat OrElse xArg.IsChatRoom Then filehtml = ConvertNameToLink(filehtml)
                    Else
                        filehtml = ConvertUrl(filehtml)
                        filehtml = ConvertLocalPath(filehtml)
                        filehtml = ConvertNameToLink(filehtml)
                    End If
                    ' The registered sign is replaced on both paths, after all other conversions.
                    filehtml = ReplaceRegisteredSign(filehtml)
                Else
                    filehtml = filestr
                    group_bullet_file = " filebullet"
                    filedown = "<div class='bottom_sep'></div>"
                End If
            Else
                filehtml = msg
            End If

            ' CSS class for the sender name: 'currentusernickname' for own rows ('S'), 'nickname'
            ' otherwise.
            Dim Fromstram As String = "nickname"

            Dim fromstyle As String = String.Empty
            If type.Equals("S") Then Fromstram = "currentusernickname"
            ' The layout branches are exclusive and tested in this order, so an API notification
            ' flag wins over every other flag. An empty title falls back to the sender name.
            If isApiNotify = True Then
                If String.IsNullOrEmpty(apiTitle) Then apiTitle = fromName
                ' The notification gets id 'c_<msgID>', the same prefix message bodies use, so
                ' id-based lookups find it as well.
                sbHistorychat = sbHistorychat + ApiNotification.GetNotificationMessage(apiTitle, chattime, filehtml, apiColor, String.Format("c_{0}", msgID), True, msgID, "", "", "", "", False)
                fromName = String.Empty
            ElseIf isRightSideNotify Then
                sbHistorychat = sbHistorychat + GetRightSideHtml(msg, IsTaskMsg(msg), chattime, fromName, "")
            ElseIf isGroupChatSubject Then
                ' The subject branch assigns rather than appends, so a date header built above is
                ' not part of its result. The text is HTML-encoded before newlines become <br>
                ' tags, so the inserted tags are not escaped themselves.
                sbHistorychat = "<div id='subject_" & xArg.Key & "' class='subject'>" & Func.HttpHtmlEncode(filehtml) & "</div>"
                sbHistorychat = ReplaceNewlineToBR(sbHistorychat)
                sbHistorychat = ConvertUrl(sbHistorychat)
                ' When the subject's image exists in the temp folder, a deferred task updates the
                ' tab title and image; its key includes the chat key.
                Dim filePth As String = System.IO.Path.Combine(TEMP_PATH, fileName)
                If (File.Exists(filePth)) Then
                    ToDoIntervalTask.Add("TitleImageChange_" & xArg.Key, AddressOf BrowserHelper.ChangeTabTitleAndImage, 1, xArg.Key, chatForm.Text, filePth)
                End If
            ElseIf isVoicecall = True Then
                ' Call entry: icon from GetCallImage, the text itself, and the full date and time
                ' beneath it.
                sbHistorychat = sbHistorychat & "<div class=""msg_alertstatus_main""><div class='radius_box'>" & GetCallImage(filehtml) & "<span class=""msg_alertstatus"">" & filehtml & "</span></div><div id=""newmsg""  class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(chattime) & "</div></div><div class='sep'></div>"

            Else
                ' Group and room rows show avatar, coloured name and full time only at the start
                ' of a sender block; the colour is the Gcolor entry made above.
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    Dim name As String = String.Empty
                    If Not sameUser Then

                        Dim user As LUser = UserCollection.GetUserByName(fromName)
                        Dim userProfileHtml As String = GetUserProfileHtml(user, fromName)
                        ' dt holds the time as hh:mm tt in the invariant culture, so it reads the
                        ' same whatever the machine locale.
                        name = String.Format("<div class='name-container'>{5}<span class=""{0}"" dt='{1}' style='color:{2}'>{3} </span><span class=""msg_time"">{4}</span></div><div class='sep'></div>", Fromstram, chattime.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture), xArg.Gcolor(fromName), EncodeText(fromName), Modcommon.ToFullDateTimeFormat(chattime), userProfileHtml)
                    End If
                    sbHistorychat = (sbHistorychat & name & filedown & GetBulletMessage(msgID, bulletImage, editbullet & group_bullet_file))
                Else
                    ' One-to-one rows show plain name and time only at the start of a sender
                    ' block; the bullet always follows.
                    sbHistorychat = (sbHistorychat & CStr(IIf(sameUser = False, ("<span class=""" & Fromstram & """ dt='" & chattime.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' >" & EncodeText(fromName) & " </span><span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(chattime) & "</span><div class='sep'></div>"), "")) & filedown & GetBulletMessage(msgID, bulletImage, editbullet & group_bullet_file))
                End If

                'Star Message Code
                Dim starMSGString As String = String.Empty
                ' Star icon only for messages found in the starred store.
                If isStarred Then
                    starMSGString = GetStarredMessage(msgID)
                End If
                'End of Star Message Code
                If String.IsNullOrEmpty(filestr) Then
                    Dim acknowledgementHtml As String = String.Empty
                    Dim acknowledgeButtonHtml As String = String.Empty
                    If Not String.IsNullOrEmpty(acknowledgementBulletImage) Then
                        acknowledgementHtml = GetAckBulletMessage(xArg, msgID, acknowledgementBulletImage, Modcommon.OMLOGDB.CTableName(chattime), IIf(type.Equals("S"), "ack-s-status", ""), xArg.IsGroupChat OrElse xArg.IsChatRoom, fromName, ackUsers)
                        If GetClassnameFromHTML(acknowledgementBulletImage) = "r-inactive" Then
                            acknowledgeButtonHtml = GetAckButton(xArg, msgID, Modcommon.OMLOGDB.CTableName(chattime))
                        End If
                    End If
                    ' Body order is quoted reply, message, forwarded content, file description;
                    ' star, button and acknowledgement follow the div. A max-width of 70% leaves
                    ' room beside the body when acknowledgement markup is present.
                    sbHistorychat = (sbHistorychat & "<div id='c_" & msgID & "' " & GetTmArg(chattime) & GetUnArg(fromName) & " class=""msg_body"" style='" & IIf(Not String.IsNullOrEmpty(acknowledgementHtml), ";max-width:70%", "") & "'>" & replyMessage & filehtml & forwardMessage & GetFileDescriptionHtml(fileDescription) & "</div>" & starMSGString & acknowledgeButtonHtml & acknowledgementHtml)

                Else
                    ' File rows skip acknowledgement markup and the reply and forward slots.
                    sbHistorychat = (sbHistorychat & "<div id='c_" & msgID & "' class=""msg_body"">" & filehtml & GetFileDescriptionHtml(fileDescription) & "</div>" & starMSGString)
                End If

                ' Separator closes every normal row so the next row starts on a fresh line.
                sbHistorychat = (sbHistorychat & "<div class='sep'></div>")

            End If
            ' The Finally block runs after this value has been taken, so clearing the locals there
            ' does not change what the caller receives.
            Return sbHistorychat
        Catch ex As Exception
            Func.LogData(ex)
        Finally

            sbHistorychat = String.Empty
            bulletImage = String.Empty

        End Try
        ' Reached only after an exception was logged, so callers get Nothing rather than partial
        ' HTML.
        Return Nothing

    End Function

    Public Function GetHistoryChat(chatForm As ChatMaster, xArg As ExtendsChatArgs, sameUser As Boolean, chattime As Date, userID As Long, type As String, toName As String, fromName As String, Optional msg As String = "", Optional msgID As String = "", Optional filestr As String = "", Optional isUnread As Boolean = False, Optional isEdit As Boolean? = False, Optional isApiNotify As Boolean? = False, Optional apiColor As String = "", Optional apiTitle As String = "", Optional isDelivered As Boolean? = False, Optional isServerDelivered As Boolean? = False, Optional isVoicecall As Boolean? = False, Optional isGroupChatSubject As Boolean = False, Optional fileName As String = "", Optional isRightSideNotify As Boolean = False, Optional msgformat As String = "", Optional replyMessageID As String = "", Optional fileAttachedPath As String = "", Optional isAcknowledgement As Boolean? = False, Optional ackUsers As String = "", Optional isAcknowledged As Boolean? = False, Optional ByRef jMessage As JsonMessage = Nothing, Optional isPluginFile As Boolean = False, Optional fileDescription As String = "", Optional isHtml As Boolean = False, Optional fileMode As String = "", Optional remoteServerID As Long = 0, Optional reactedUsers As String = "", Optional votedUsers As String = "") As String Implements IChatView.GetHistoryChat
        ' Live-chat counterpart of the gallery builder with the same steps plus offline-file
        ' errors, reactions, multi-selection markup and important-message styling. Acknowledgement
        ' markup is built before the layout choice so API notifications can carry it too. It
        ' writes xArg.ChatTime and reads xArg.PreviousDate and xArg.TodayLogClick to decide the
        ' date header. Exceptions are logged and yield Nothing.
        Dim sbHistorychat As String = String.Empty
        Dim filehtml As String
        Dim filedown As String = String.Empty
        Dim group_bullet_file As String = String.Empty
        Dim bulletImage As String
        Dim bulletClass As String = String.Empty
        Dim editbullet As String = String.Empty
        Dim isDArg As Boolean
        Dim isNewBackup As Boolean
        Dim isPluginBackup As Boolean
        Dim replyMessage As String = String.Empty
        Dim forwardMessage As String = String.Empty
        Dim acknowledgementBulletImage As String = String.Empty
        Dim isStarred As Boolean = False
        Dim isOfflineFile As Boolean = False


        Try
            ' Ids "1" and "5" move the quoted markup into the forward slot; id "4" sets
            ' isNewBackup, which later skips local-path conversion and the multi-selection markup.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                replyMessage = HtmlHelper.GetReplyMessage(xArg, jMessage, msg, userID, xArg.Key, replyMessageID, xArg.Gcolor, "", chatForm, Nothing, type, fileAttachedPath, msgID, False, False, remoteServerID, fromName, toName, votedUsers, False)
                Select Case replyMessageID
                    Case "1", "5"
                        forwardMessage = replyMessage
                        replyMessage = String.Empty
                    Case "4"
                        isNewBackup = True
                End Select
                If jMessage IsNot Nothing Then
                    msg = jMessage.Message
                End If

            End If
            ' Star state by message id, used only in the normal layout branch.
            isStarred = StarredMessagesHelper.CheckMessageExists(msgID)
            If isDelivered Is Nothing Then isDelivered = False
            If isServerDelivered Is Nothing Then isServerDelivered = False
            ' A file row whose mode is 'larger file size' counts as an offline failure: the bullet
            ' gets error_bullet and the 'error' image, and the unread and edit bullets below are
            ' skipped so the error stays visible.
            If Not String.IsNullOrEmpty(filestr) Then
                If fileMode = "larger file size" Then isOfflineFile = True
            End If
            If isOfflineFile Then
                editbullet = " error_bullet"
            End If
            bulletImage = HtmlHelper.GetBulletImage(, IIf(isOfflineFile, "error", "read"))
            ' Same acknowledgement rules as the gallery builder: s-* for own rows, r-* for others,
            ' room rows stay r-inactive unless ackUsers lists the current user, and in groups or
            ' rooms own rows follow whether ackUsers is empty.
            If isAcknowledgement = True Then

                If isAcknowledged <> True Then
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
                    If xArg.IsChatRoom Then
                        If String.IsNullOrEmpty(ackUsers) OrElse Not String.Format(";{0};", ackUsers).Contains(String.Format(";{0}||", ExClient.Client().Displayname)) Then bulletClass = "r-inactive"
                    End If

                End If
                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                    If type.Equals("S") Then
                        If String.IsNullOrEmpty(ackUsers) Then
                            bulletClass = "s-inactive"
                        Else
                            bulletClass = "s-active"
                        End If
                    End If
                End If
                ' The class is read back from this markup further down to decide the Acknowledge
                ' button.
                acknowledgementBulletImage = GetAcknowledgementBulletImage(bulletClass)

            End If
            ' Delivery and edit bullets apply only when the row is not an offline failure.
            If Not isOfflineFile Then
                If isUnread Then
                    If type.Equals("S") Then
                        If isDelivered Then
                            bulletImage = HtmlHelper.GetBulletImage(, "delivered")
                        ElseIf isServerDelivered Then
                            bulletImage = HtmlHelper.GetBulletImage(, "server-delivered")
                        Else
                            bulletImage = HtmlHelper.GetBulletImage(, "non-delivered")
                        End If
                    Else
                        bulletImage = HtmlHelper.GetBulletImage(, "unread")
                    End If
                End If
                If isEdit Is Nothing Then
                    isEdit = False
                End If
                If apiColor Is Nothing Then
                    apiColor = String.Empty
                End If
                If isEdit Then
                    ' An edited row is dropped only when both text and file description are empty,
                    ' so an edited file caption still renders.
                    If String.IsNullOrEmpty(msg) AndAlso String.IsNullOrEmpty(fileDescription) Then
                        Return String.Empty
                    End If

                    bulletImage = HtmlHelper.GetBulletImage(, "edit")
                    If isUnread Then
                        If type.Equals("S") Then
                            If isDelivered Then
                                bulletImage = HtmlHelper.GetBulletImage(, "edit-delivered")
                            ElseIf isServerDelivered Then
                                bulletImage = HtmlHelper.GetBulletImage(, "edit-server-delivered")
                            Else
                                bulletImage = HtmlHelper.GetBulletImage(, "edit-non-delivered")
                            End If
                        Else
                            bulletImage = HtmlHelper.GetBulletImage(, "o_edit")
                        End If
                    End If
                    editbullet = " edit_bullet"
                End If
            End If
            ' Stores this row's time on the shared chat state.
            xArg.ChatTime = chattime
            ' Same colour rule as the gallery: palette index Count Mod 5 for a sender first met at
            ' a new block, so the sixth sender reuses the first colour.
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                If sameUser = False Then
                    If xArg.Gcolor.ContainsKey(fromName) = False Then
                        If (xArg.Gcolor.Count >= 5) Then
                            xArg.Gcolor.Add(fromName, USER_COLORS(xArg.Gcolor.Count Mod 5))
                        Else
                            xArg.Gcolor.Add(fromName, USER_COLORS(xArg.Gcolor.Count))
                        End If
                    End If
                End If
            End If

            ' No header when the previous date is set, falls on the same day and TodayLogClick is
            ' False. Otherwise, when TodayLogClick is False, the sender block restarts and a
            ' header is added, except for a row dated today in a group chat with no previous date.
            ' With TodayLogClick True nothing is added here.
            If (xArg.PreviousDate.Year <> "1900") AndAlso (DateDiff(DateInterval.Day, xArg.PreviousDate.Date, chattime.Date) = 0) AndAlso xArg.TodayLogClick = False Then

            Else
                If xArg.TodayLogClick = False Then
                    sameUser = False
                    If chattime.Date.Equals(Now.Date) Then
                        If xArg.IsGroupChat AndAlso xArg.PreviousDate.Year = "1900" Then
                        Else
                            sbHistorychat = sbHistorychat & GetDateHeaderBox(chattime)
                        End If
                    Else
                        sbHistorychat = sbHistorychat & GetDateHeaderBox(chattime)
                    End If
                End If
            End If

            ' Body conversion follows the gallery builder: plugin files, call text kept as is,
            ' file rows from filestr, and the text chain for plain messages.
            If isPluginFile Then

                filehtml = HtmlHelper.GetPluginFileHTML(msg, False)
            ElseIf isVoicecall <> True Then
                If String.IsNullOrEmpty(filestr) Then
                    msg = ReplaceEmojiSymbolToImage(msg)
                    filehtml = ReplaceToPRE(msg, "", isPluginBackup)
                    If isApiNotify <> True Then

                        filehtml = ReplaceAMP(filehtml)
                        filehtml = ReplaceCurrencySign(filehtml)
                        filehtml = ConvertUrlsToLinks(filehtml)
                        ' Rows flagged by reply id "4" keep local paths as plain text.
                        If isNewBackup <> True Then
                            filehtml = ConvertLocalPath(filehtml)
                        End If
                        filehtml = PluginReplaceMessage.ReplaceMessage(filehtml)
                        If xArg.IsGroupChat OrElse xArg.IsChatRoom Then filehtml = ConvertNameToLink(filehtml)
                    Else
                        filehtml = ConvertUrl(filehtml)
                        filehtml = ConvertLocalPath(filehtml)
                        filehtml = ConvertNameToLink(filehtml)
                    End If
                    filehtml = ReplaceRegisteredSign(filehtml)
                Else
                    filehtml = filestr
                    group_bullet_file = " filebullet"
                    filedown = "<div class='bottom_sep'></div>"
                End If
            Else
                filehtml = msg
            End If

            Dim Fromstram As String = "nickname"

            Dim fromstyle As String = String.Empty
            ' isDArg marks own rows; it is passed to the reacted-emoji builder below.
            If type.Equals("S") Then
                Fromstram = "currentusernickname"
                isDArg = True
            End If
            ' Built before the layout choice so the API notification branch can embed the
            ' acknowledgement markup and button as well.
            Dim acknowledgementHtml As String = String.Empty
            Dim acknowledgeButtonHtml As String = String.Empty
            If Not String.IsNullOrEmpty(acknowledgementBulletImage) Then
                acknowledgementHtml = GetAckBulletMessage(xArg, msgID, acknowledgementBulletImage, Modcommon.OMLOGDB.CTableName(chattime), IIf(type.Equals("S"), "ack-s-status", ""), xArg.IsGroupChat OrElse xArg.IsChatRoom, fromName, ackUsers)
                If GetClassnameFromHTML(acknowledgementBulletImage) = "r-inactive" Then
                    acknowledgeButtonHtml = GetAckButton(xArg, msgID, Modcommon.OMLOGDB.CTableName(chattime))
                End If
            End If

            If isApiNotify = True Then
                If String.IsNullOrEmpty(apiTitle) Then apiTitle = fromName
                ' The notification carries acknowledgement markup, button, reacted users and chat
                ' key, and uses id 'c_<msgID>' like message bodies.
                sbHistorychat = sbHistorychat + ApiNotification.GetNotificationMessage(apiTitle, chattime, filehtml, apiColor, String.Format("c_{0}", msgID), True, msgID, acknowledgementHtml, acknowledgeButtonHtml, reactedUsers, xArg.Key, False)
                fromName = String.Empty
            ElseIf isRightSideNotify Then
                sbHistorychat = sbHistorychat + GetRightSideHtml(msg, IsTaskMsg(msg), chattime, fromName, "")
            ElseIf isGroupChatSubject Then
                ' Assigns rather than appends, so any date header is not part of the subject row;
                ' the text is encoded before newlines become <br>.
                sbHistorychat = "<div id='subject_" & xArg.Key & "' class='subject'>" & Func.HttpHtmlEncode(filehtml) & "</div>"
                sbHistorychat = ReplaceNewlineToBR(sbHistorychat)
                sbHistorychat = ConvertUrl(sbHistorychat)
                Dim filePth As String = System.IO.Path.Combine(TEMP_PATH, fileName)
                If (File.Exists(filePth)) Then
                    ToDoIntervalTask.Add("TitleImageChange_" & xArg.Key, AddressOf BrowserHelper.ChangeTabTitleAndImage, 1, xArg.Key, chatForm.Text, filePth)
                End If
            ElseIf isVoicecall = True Then
                sbHistorychat = sbHistorychat & "<div class=""msg_alertstatus_main""><div class='radius_box'>" & GetCallImage(filehtml) & "<span class=""msg_alertstatus"">" & filehtml & "</span></div><div id=""newmsg""  class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(chattime) & "</div></div><div class='sep'></div>"

            Else
                ' Group and room rows show avatar, coloured name and time only at the start of a
                ' sender block.
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    Dim name As String = String.Empty
                    If Not sameUser Then

                        Dim user As LUser = UserCollection.GetUserByName(fromName)
                        Dim userProfileHtml As String = GetUserProfileHtml(user, fromName)
                        name = String.Format("<div class='name-container'>{5}<span class=""{0}"" dt='{1}' style='color:{2}'>{3} </span><span class=""msg_time"">{4}</span></div><div class='sep'></div>", Fromstram, chattime.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture), xArg.Gcolor(fromName), EncodeText(fromName), Modcommon.ToFullDateTimeFormat(chattime), userProfileHtml)
                    End If
                    ' The bullet gets room flag, time, chat key and sender name so
                    ' GetBulletMessage can add the seen-users click on own rows.
                    sbHistorychat = (sbHistorychat & name & filedown & GetBulletMessage(msgID, bulletImage, editbullet & group_bullet_file, , xArg.IsChatRoom, chattime, xArg.Key, fromName, xArg.IsGroupChat))
                Else
                    ' One-to-one rows: plain name and time at the start of a sender block, then
                    ' the bullet with the same extra arguments.
                    sbHistorychat = (sbHistorychat & CStr(IIf(sameUser = False, ("<span class=""" & Fromstram & """ dt='" & chattime.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' >" & EncodeText(fromName) & " </span><span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(chattime) & "</span><div class='sep'></div>"), "")) & filedown & GetBulletMessage(msgID, bulletImage, editbullet & group_bullet_file, , xArg.IsChatRoom, chattime, xArg.Key, fromName, xArg.IsGroupChat))
                End If


                'Star Message Code
                Dim starMSGString As String = String.Empty
                If isStarred Then
                    starMSGString = GetStarredMessage(msgID)
                End If
                'End of Star Message Code
                Dim reactionEmojiHtml As String = BrowserHelper.GetReactEmojiHtml(xArg.Key)
                ' Reacted emoji use the reacted-users list stored with the row and isDArg to tell
                ' own rows apart.
                Dim reactedEmojiHtml As String = BrowserHelper.GetReactedEmojiHtml(msgID, isDArg, reactedUsers, False)
                Dim extraMsgHtml As String = BrowserHelper.GetExtraMessageHtml(xArg, msgID)
                ' Multi-selection markup goes before the body; it is left out for reply id "4".
                If Not isNewBackup Then
                    sbHistorychat = sbHistorychat & BrowserHelper.GetMultiSelectionMessageHtml(xArg, msgID)
                End If
                ' The important icon and the CSS suffix from GetImportantCss both key off
                ' replyMessageID, so the two stay in step.
                filehtml = HtmlHelper.InjectImportantIcon(filehtml, replyMessageID)
                If String.IsNullOrEmpty(filestr) Then
                    ' Text rows: reply, message, forward, description, reaction picker and extra
                    ' markup inside the body; star, Acknowledge button, acknowledgement and
                    ' reacted emoji after it. The 70% width applies only when acknowledgement
                    ' markup exists.
                    sbHistorychat = (sbHistorychat & "<div id='c_" & msgID & "' " & GetTmArg(chattime) & GetUnArg(fromName) & " class=""msg_body" & HtmlHelper.GetImportantCss(replyMessageID) & """ style='" & IIf(Not String.IsNullOrEmpty(acknowledgementHtml), ";max-width:70%", "") & "'>" & replyMessage & filehtml & forwardMessage & GetFileDescriptionHtml(fileDescription) & reactionEmojiHtml & extraMsgHtml & "</div>" & starMSGString & acknowledgeButtonHtml & acknowledgementHtml & reactedEmojiHtml)

                Else
                    ' File rows keep the reply slot and reactions but have no forward slot or
                    ' acknowledgement markup.
                    sbHistorychat = (sbHistorychat & "<div id='c_" & msgID & "' " & GetTmArg(chattime) & GetUnArg(fromName) & " class=""msg_body" & HtmlHelper.GetImportantCss(replyMessageID) & """>" & replyMessage & filehtml & GetFileDescriptionHtml(fileDescription) & reactionEmojiHtml & extraMsgHtml & "</div>" & starMSGString & reactedEmojiHtml)
                End If

                ' Separator closes every normal row.
                sbHistorychat = (sbHistorychat & "<div class='sep'></div>")

            End If


            ' The Finally block runs after this value has been taken, so clearing the locals does
            ' not alter the result.
            Return sbHistorychat
        Catch ex As Exception
            Func.LogData(ex)
        Finally

            sbHistorychat = String.Empty
            bulletImage = String.Empty

        End Try
        ' Reached only after a logged exception.
        Return Nothing

    End Function

    ''' <summary>
    ''' Gets the compact incoming message.
    ''' </summary> 
    ''' <returns></returns>
    Public Function GetIncomingMessage(xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, receivedDate As Date, bulletClass As String, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional forwardMessage As String = "", Optional sealMsg As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "", Optional replyMessageID As String = "") As String
        ' Live incoming row for one-to-one chats. The dt attribute holds the short time and
        ' dtstr_t the full time under the name. Parameters such as isRTLLanguage and customCss are
        ' accepted for the shared call shape of the other views.
        Dim dtstr_a As String = " dt='" & receivedDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' "
        Dim dtstr_t As String = "<span class=""msg_time"" >" & Modcommon.ToFullDateTimeFormat(receivedDate) & "</span>"
        Dim reactionEmojiHtml As String = String.Empty
        ' Nothing becomes an empty string so the Select Case below compares against text.
        If replyMessageID Is Nothing Then replyMessageID = String.Empty
        ' Reply id "4" skips the multi-selection markup; any other id places it between the bullet
        ' and the body.
        Select Case replyMessageID
            Case "4"
            Case Else
                reactionEmojiHtml = BrowserHelper.GetMultiSelectionMessageHtml(xArg, messageID)
        End Select
        Dim acknowledgementHtml As String = String.Empty
        Dim acknowledgeButtonHtml As String = String.Empty
        ' Acknowledgement markup gets the ack-s-status class when the sender is the current
        ' client; an r-inactive image also adds the Acknowledge button.
        If Not String.IsNullOrEmpty(ackMessage) Then
            acknowledgementHtml = GetAckBulletMessage(xArg, messageID, ackMessage, Modcommon.OMLOGDB.CTableName(receivedDate), IIf(displayName = ExClient.Client.Displayname, "ack-s-status", ""))
            If GetClassnameFromHTML(ackMessage) = "r-inactive" Then
                acknowledgeButtonHtml = GetAckButton(xArg, messageID, Modcommon.OMLOGDB.CTableName(receivedDate))
            End If
        End If
        Dim reactionHtml As String = BrowserHelper.GetReactEmojiHtml(xArg.Key)
        Dim reactedEmojiHtml As String = BrowserHelper.GetReactedEmojiHtml(messageID, sameUser, "", False)
        Dim extraMsgHtml As String = BrowserHelper.GetExtraMessageHtml(xArg, messageID)
        ' The important icon is injected into the content before the body is assembled.
        content = HtmlHelper.InjectImportantIcon(content, replyMessageID)
        ' The name header appears only at the start of a sender block. The body holds reply,
        ' content, forward, description, reaction picker and extra markup; button,
        ' acknowledgement, seal placeholder and reacted emoji follow. A 70% max-width is added
        ' when acknowledgement markup exists.
        Return (CStr(IIf(sameUser = False, ("<span class=""nickname"" " & dtstr_a & ">" & EncodeText(displayName) & " </span>" & dtstr_t & "<div class='sep'></div>"), "")) & GetBulletMessage(messageID, readImg, bulletClass, bulletStyle, xArg.IsChatRoom, receivedDate, xArg.Key, displayName, xArg.IsGroupChat) & reactionEmojiHtml & "<div id='c_" & messageID & "' class='msg_body" & HtmlHelper.GetImportantCss(replyMessageID) & "' " & GetTmArg(receivedDate) & GetUnArg(displayName) & " style='" & textStyle & IIf(Not String.IsNullOrEmpty(acknowledgementHtml), ";max-width:70%", "") & "'>" & replyMessage & content & forwardMessage & GetFileDescriptionHtml(fileDescription) & reactionHtml & extraMsgHtml & "</div>" & acknowledgeButtonHtml & acknowledgementHtml & sealMsg & reactedEmojiHtml & "<div class='sep'></div>")

    End Function

    ''' <summary>
    ''' Gets the compact outgoing message.
    ''' </summary> 
    ''' <returns></returns>
    Public Function GetOutgoingMessage(xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, sentDate As Date, bulletClass As String, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional forwardMessage As String = "", Optional sealMsg As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "", Optional replyMessageID As String = "") As String
        ' Live outgoing row for one-to-one chats, built like the incoming row but with the
        ' own-name class and without an Acknowledge button.
        Dim dtstr_a As String = " dt='" & sentDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' "
        Dim dtstr_t As String = String.Concat("<span class=""msg_time"" >", Modcommon.ToFullDateTimeFormat(sentDate), "</span>")
        Dim acknowledgementHtml As String = String.Empty
        Dim reactionEmojiHtml As String = String.Empty
        ' Nothing becomes an empty string so reply id "4" can be matched; that id skips the
        ' multi-selection markup.
        If replyMessageID Is Nothing Then replyMessageID = String.Empty
        Select Case replyMessageID
            Case "4"
            Case Else
                reactionEmojiHtml = BrowserHelper.GetMultiSelectionMessageHtml(xArg, messageID)
        End Select
        ' Own messages get acknowledgement status markup but never the button, since the sender
        ' cannot acknowledge their own request.
        If Not String.IsNullOrEmpty(ackMessage) Then
            acknowledgementHtml = GetAckBulletMessage(xArg, messageID, ackMessage, Modcommon.OMLOGDB.CTableName(sentDate))
        End If
        ' The width limit is appended to textStyle, so it lands in the same style attribute as the
        ' caller's styles.
        If Not String.IsNullOrEmpty(acknowledgementHtml) Then
            textStyle = textStyle & ";max-width:70%"
        End If
        Dim reactionHtml As String = BrowserHelper.GetReactEmojiHtml(xArg.Key)
        Dim reactedEmojiHtml As String = BrowserHelper.GetReactedEmojiHtml(messageID, sameUser, "", False)
        Dim extraMsgHtml As String = BrowserHelper.GetExtraMessageHtml(xArg, messageID)
        content = HtmlHelper.InjectImportantIcon(content, replyMessageID)
        ' Order: name header at the start of a block, bullet, multi-selection markup, body,
        ' acknowledgement, reacted emoji and a separator.
        Return (CStr(IIf(sameUser = False, ("<span  class=""currentusernickname""  " & dtstr_a & " >" & EncodeText(displayName) & " </span><span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(sentDate) & "</span><div class='sep'></div>"), "")) & GetBulletMessage(messageID, readImg, bulletClass, bulletStyle, xArg.IsChatRoom, sentDate, xArg.Key, displayName, xArg.IsGroupChat) & reactionEmojiHtml & "<div id='c_" & messageID & "' " & GetTmArg(sentDate) & GetUnArg(displayName) & "  class='msg_body" & HtmlHelper.GetImportantCss(replyMessageID) & "' style='" & textStyle & "'>" & replyMessage & content & forwardMessage & GetFileDescriptionHtml(fileDescription) & reactionHtml & extraMsgHtml & "</div>" & acknowledgementHtml & reactedEmojiHtml & "<div class='sep'></div>")

    End Function

    Public Function GetGroupchatIncomingMessage(chatForm As ChatMaster, xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, receivedDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional forwardMessage As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "", Optional replyMessageID As String = "") As String Implements IChatView.GetGroupchatIncomingMessage
        ' Live incoming row for group chats. Acknowledgement uses the group variant with the
        ' sender name, so the hover list of acknowledging users is built.
        Dim acknowledgementHtml As String = String.Empty
        Dim acknowledgeButtonHtml As String = String.Empty
        Dim reactionEmojiHtml As String = String.Empty
        ' Nothing becomes an empty string; reply id "4" skips the multi-selection markup.
        If replyMessageID Is Nothing Then replyMessageID = String.Empty
        Select Case replyMessageID
            Case "4"
            Case Else
                reactionEmojiHtml = BrowserHelper.GetMultiSelectionMessageHtml(xArg, messageID)
        End Select
        If Not String.IsNullOrEmpty(ackMessage) Then
            ' ack-s-status is added when the sender is the current client; an r-inactive image
            ' also adds the Acknowledge button.
            acknowledgementHtml = GetAckBulletMessage(xArg, messageID, ackMessage, Modcommon.OMLOGDB.CTableName(receivedDate), IIf(displayName = ExClient.Client.Displayname, "ack-s-status", ""), True, displayName)
            If GetClassnameFromHTML(ackMessage) = "r-inactive" Then
                acknowledgeButtonHtml = GetAckButton(xArg, messageID, Modcommon.OMLOGDB.CTableName(receivedDate))
            End If
        End If
        Dim name As String = String.Empty
        ' Avatar, coloured name and time appear only at the start of a sender block; the colour is
        ' read from xArg.Gcolor, filled by the history builders.
        If Not sameUser Then
            Dim user As LUser = UserCollection.GetUserByName(displayName)
            Dim userProfileHtml As String = GetUserProfileHtml(user, displayName)
            name = String.Format("<div class='name-container'>{3}<span class=""nickname"" style='color:{0}'>{1} </span><span class=""msg_time"">{2}</span></div><div class='sep'></div>", xArg.Gcolor(displayName), EncodeText(displayName), Modcommon.ToFullDateTimeFormat(receivedDate), userProfileHtml)
        End If
        Dim reactionHtml As String = BrowserHelper.GetReactEmojiHtml(xArg.Key)
        Dim reactedEmojiHtml As String = BrowserHelper.GetReactedEmojiHtml(messageID, sameUser, "", False)
        Dim extraMsgHtml As String = BrowserHelper.GetExtraMessageHtml(xArg, messageID)
        ' The important icon is injected into the content before assembly.
        content = HtmlHelper.InjectImportantIcon(content, replyMessageID)
        ' The bullet gets an empty class; body layout matches the one-to-one incoming row, with a
        ' 70% width when acknowledgement markup exists.
        Return (name & GetBulletMessage(messageID, readImg, "", bulletStyle, xArg.IsChatRoom, receivedDate, xArg.Key, displayName, xArg.IsGroupChat) & reactionEmojiHtml & "<div id='c_" & messageID & "' " & GetTmArg(receivedDate) & GetUnArg(displayName) & " class='msg_body" & HtmlHelper.GetImportantCss(replyMessageID) & "' style='" & textStyle & IIf(Not String.IsNullOrEmpty(acknowledgementHtml), ";max-width:70%", "") & "'>" & replyMessage & content & forwardMessage & GetFileDescriptionHtml(fileDescription) & reactionHtml & extraMsgHtml & "</div>" & acknowledgeButtonHtml & acknowledgementHtml & reactedEmojiHtml & "<div class='sep'></div>")
    End Function

    Public Function GetGroupchatOutgoingMessage(chatForm As ChatMaster, xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, sentDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "", Optional replyMessageID As String = "") As String Implements IChatView.GetGroupchatOutgoingMessage
        ' Live outgoing row for group chats: own-name class with the short time in dt, no
        ' acknowledgement markup and no forward slot.
        Dim dtstr_a As String = " dt='" & sentDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' "

        Dim name As String = String.Empty
        Dim reactionEmojiHtml As String = String.Empty
        ' Nothing becomes an empty string; reply id "4" skips the multi-selection markup.
        If replyMessageID Is Nothing Then replyMessageID = String.Empty
        Select Case replyMessageID
            Case "4"
            Case Else
                reactionEmojiHtml = BrowserHelper.GetMultiSelectionMessageHtml(xArg, messageID)
        End Select
        ' Avatar, coloured name and full time only at the start of a sender block.
        If Not sameUser Then
            Dim user As LUser = UserCollection.GetUserByName(displayName)
            Dim userProfileHtml As String = GetUserProfileHtml(user, displayName)
            name = String.Format("<div class='name-container'>{4}<span class=""currentusernickname"" {0} style='color:{1}' >{2} </span><span class=""msg_time"">{3}</span></div><div class='sep'></div>", dtstr_a, xArg.Gcolor(displayName), EncodeText(displayName), Modcommon.ToFullDateTimeFormat(sentDate), userProfileHtml)
        End If
        Dim reactionHtml As String = BrowserHelper.GetReactEmojiHtml(xArg.Key)
        Dim reactedEmojiHtml As String = BrowserHelper.GetReactedEmojiHtml(messageID, sameUser, "", False)
        Dim extraMsgHtml As String = BrowserHelper.GetExtraMessageHtml(xArg, messageID)
        ' The important icon is injected into the content before assembly.
        content = HtmlHelper.InjectImportantIcon(content, replyMessageID)
        ' Order: name header, bullet, multi-selection markup, body with reply, content,
        ' description, reaction picker and extra markup, then reacted emoji and a separator.
        Return name & GetBulletMessage(messageID, readImg, "", bulletStyle, xArg.IsChatRoom, sentDate, xArg.Key, displayName, xArg.IsGroupChat) & reactionEmojiHtml & "<div id='c_" & messageID & "' " & GetTmArg(sentDate) & GetUnArg(displayName) & " class='msg_body" & HtmlHelper.GetImportantCss(replyMessageID) & "' style='" & textStyle & "'>" & replyMessage & content & GetFileDescriptionHtml(fileDescription) & reactionHtml & extraMsgHtml & "</div>" & reactedEmojiHtml & "<div class='sep'></div>"
    End Function

    Public Function GetEditMessage(messageID As String, displayName As String, sentDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional isChatRoom As Boolean = False, Optional chatKey As String = "") As String Implements IChatView.GetEditMessage
        ' Replacement row for an edited message: the name header is always shown, the bullet gets
        ' edit_bullet, and the row ends with <br /> instead of a separator div.
        Dim dtstr_a As String = " dt='" & sentDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' "
        Return ("<span class=""nickname"" " & dtstr_a & ">" & EncodeText(displayName) & " </span><span id=""newmsg"" class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(sentDate) & "</span><div class='sep'></div>" & GetBulletMessage(messageID, readImg, "edit_bullet", bulletStyle, isChatRoom, sentDate, chatKey, displayName) & "<div id=""c_" & messageID & """class=""msg_body"" style='" & textStyle & "'>" & replyMessage & content & "</div><br />")
    End Function

    Public Function GetDeleteMessage(messageID As String, displayName As String, sentDate As Date) As String Implements IChatView.GetDeleteMessage
        ' The removed-message text here must stay exactly 'This message has been removed':
        ' ShowCURDMenu, ShowViewLogCURDMenu, EditLastMessage and DeleteMessage compare against
        ' that same text.
        Dim dtstr_a As String = " dt='" & sentDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' "
        ' The bullet uses the 'delete' image with a fixed 12pt height; the body is grey and small.
        Return ("<span class=""nickname"" " & dtstr_a & ">" & EncodeText(displayName) & " </span><span id=""newmsg"" class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(sentDate) & "</span><div class='sep'></div>" & GetBulletMessage(messageID, HtmlHelper.GetBulletImage("", "delete"), "edit_bullet", "height:12pt") & "<div id=""c_" & messageID & """class=""msg_body"" style='margin-top:4px; color: grey;font-size:8pt;'>This message has been removed</div><div class='sep'></div>")
    End Function

    Public Function GetVoiceMessage(content As String, receivedDate As Date) As String Implements IChatView.GetVoiceMessage
        ' Same call-entry markup the history builders produce; the icon comes from GetCallImage
        ' given the content text.
        Return ("<div class=""msg_alertstatus_main""><div class='radius_box'>" & GetCallImage(content) & "<span class=""msg_alertstatus"">" & content & "</span></div><div id=""newmsg""  class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(receivedDate) & "</div></div><div class='sep'></div>")
    End Function

    Public Function GetNotificationMessage(bgID As String, content As String, receivedDate As Date) As String Implements IChatView.GetNotificationMessage
        ' The id attribute is only emitted when bgID is given, so an empty bgID leaves the div
        ' without an id.
        If Not String.IsNullOrEmpty(bgID) Then bgID = String.Format("id='{0}'", bgID)
        ' Placeholders: {0} content, {1} full date and time, {2} optional id attribute.
        Return String.Format("<div {2} class='msg_alertstatus_main'><div class='radius_box'><span class='msg_alertstatus'>{0}</span></div><div class='msg_time'>{1}</div></div><div class='sep'></div>", content, Modcommon.ToFullDateTimeFormat(receivedDate), bgID)
    End Function

    Public Function GetFileLogHtml(chatForm As ChatMaster, xArg As ExtendsChatArgs, createdTime As Date, fileName As String, filePath As String, fileMode As String, fromName As String, fileHash As String, Optional imageWidth As Long = 0, Optional imageHeight As Long = 0, Optional userID As Long = 0, Optional fileType As String = "", Optional messageID As String = "", Optional fileID As String = "", Optional parentKey As String = "", Optional alwaysFileDownload As Boolean = False, Optional errorMessage As String = "") As String Implements IChatView.GetFileLogHtml
        ' Builds a file row for the live chat from a transfer record. fileMode is lower-cased and
        ' chooses the layout; fileType "S" uses one set of layouts, any other value another. Image
        ' and audio detection, the local existence check and the pending-transfer lookup decide
        ' between preview, Open, Download, Retry and progress-meter markup. Unless the file was
        ' refused for size, a quick-forward bar follows. Exceptions are logged and yield Nothing.
        Dim sbDefault As New Text.StringBuilder
        Dim pendingFile As OM.File.FileTransfer = Nothing
        Dim isPendingFile As Boolean = False
        Dim isLargerFileSize As Boolean
        Try
            ' Makes the open-file image available at its embedded source path before any markup
            ' refers to it.
            OM.Common.HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")
            Dim maxWidth As Integer = IMAGE_MAX_SIZE
            Dim maxHeight As Integer = IMAGE_MAX_SIZE
            Dim originalFilePath As String = String.Empty
            Dim isOpen As Boolean = True
            ' Chat key comes from xArg when present, otherwise from the form.
            Dim chatKey As String = chatForm.Key
            If xArg IsNot Nothing Then
                chatKey = xArg.Key
            End If
            ' Nothing becomes an empty string so the string calls below cannot fail on a missing
            ' path or name.
            If filePath Is Nothing Then filePath = String.Empty
            If fileName Is Nothing Then fileName = String.Empty
            ' With no usable path (empty, or no directory part) the file may be in the offline
            ' store under its hash: the first stored path is taken, the name is taken from it, and
            ' the offline record for that hash is removed.
            If String.IsNullOrEmpty(filePath) OrElse String.IsNullOrEmpty(System.IO.Path.GetDirectoryName(filePath)) Then
                If OM.File.OfflineFileActions.CheckOfflineFileExists(fileHash) Then
                    Dim p As String = OM.File.OfflineFileActions.GetOfflineFirstFilePath(fileHash)
                    If Not String.IsNullOrEmpty(p) Then
                        filePath = p
                        fileName = System.IO.Path.GetFileName(filePath)
                        OM.File.OfflineFileActions.RemoveOfflineFile(fileHash)
                    End If
                End If
            End If

            Dim sImage As Boolean
            Dim isvideo As Boolean
            Dim filepath_full As String = String.Empty
            Dim client_img As String
            Dim filenameOnly As String
            Dim txtsize As SizeF
            Dim extentionImage As String
            Dim extensionImgFileName As String

            ' Only rooted paths become file URIs for links and the image src; a relative path
            ' leaves filepath_full empty. Images are detected by extension, and audio is only
            ' tested for non-images.
            If Not String.IsNullOrEmpty(filePath) Then
                If IO.Path.IsPathRooted(filePath) Then
                    filepath_full = New Uri(filePath, True).AbsoluteUri
                    client_img = New Uri(filePath, True).AbsoluteUri
                End If
                sImage = ImageHandler.IsValidImageExtension(filePath)
                If Not sImage Then
                    isvideo = ImageHandler.IsAudioFile(filePath)
                End If
            End If

            ' Apostrophes would break the single-quoted script arguments: straight ones are
            ' backslash-escaped, curly ones (raw or URL-encoded) become &#8217;, and the image src
            ' is converted separately by ConvertCharacterToHTML.
            If filepath_full IsNot Nothing Then
                If filepath_full.Contains("'") OrElse filepath_full.Contains("%E2%80%99") OrElse filepath_full.Contains("’") Then
                    client_img = Func.ConvertCharacterToHTML(client_img)
                    filepath_full = filepath_full.Replace("'", "\'")
                    filepath_full = filepath_full.Replace("’", "&#8217;")
                    filepath_full = filepath_full.Replace("%E2%80%99", "&#8217;")
                End If
            End If
            ' The display name prefers fileName and falls back to the last part of the path.
            If Not String.IsNullOrEmpty(fileName) Then
                filenameOnly = System.IO.Path.GetFileName(fileName)
            ElseIf Not String.IsNullOrEmpty(filePath) Then
                filenameOnly = System.IO.Path.GetFileName(filePath)
            End If
            ' Width of the name text, used by the pending-send layout to size its block.
            txtsize = GetTextSize(filenameOnly)
            ' maxWidth and maxHeight start at IMAGE_MAX_SIZE and go to GetAvgSize together with
            ' the stored dimensions when both are positive, otherwise with the file itself.
            If sImage Then
                If imageWidth > 0 AndAlso imageHeight > 0 Then
                    ImageHelper.GetAvgSize(imageWidth, imageHeight, maxWidth, maxHeight)
                Else
                    ImageHelper.GetAvgSize(filePath, maxWidth, maxHeight)
                End If
            End If

            Try
                ' originalFilePath undoes the &#39; and &#8217; entities so the existence check
                ' sees the real path; any such entity also turns off the inline image preview.
                If filePath.Contains("&#39;") Then
                    originalFilePath = filePath.Replace("&#39;", "'")
                    sImage = False

                Else
                    originalFilePath = filePath
                End If
                If filePath.Contains("&#8217;") Then
                    originalFilePath = originalFilePath.Replace("&#8217;", "’")
                    sImage = False

                Else
                    originalFilePath = filePath.Replace("&#39;", "'")
                End If
                ' An empty path falls back to the display name so the extension icon lookup still
                ' sees an extension.
                If String.IsNullOrEmpty(filePath) Then filePath = filenameOnly

                extentionImage = ImageHandler.GetExtensionImgString(filePath)

                extensionImgFileName = System.IO.Path.GetFileName(extentionImage)
                ' A missing local file, or a forced download, turns off preview, audio player and
                ' the Open links; layouts then offer Download where SAVE_FILE_ON_SERVER allows it.
                If Not File.Exists(originalFilePath) OrElse alwaysFileDownload Then
                    sImage = False
                    isOpen = False
                    isvideo = False

                End If
            Catch ex As Exception
                ' A failure in this block is logged and rendering continues with whatever flags
                ' were already set.
                Func.LogData(ex)
            End Try

            ' The name is HTML-encoded once and reused in every layout.
            Dim filenameHtml As String = EncodeText(filenameOnly)
            ' Lower-cased so the Select Case labels below match regardless of how the mode was
            ' stored.
            fileMode = fileMode.ToLower
            ' A pending row needs its live transfer: first by hash key in FileForms, then by
            ' scanning for a matching SaveHash. If neither is found the row is shown as 'failed',
            ' so the pending layouts below only run with pendingFile set.
            If fileMode = "pending" Then
                If OM.File.Util.FileForms.ContainsKey(fileHash) Then
                    pendingFile = OM.File.Util.FileForms(fileHash)
                    isPendingFile = True
                Else
                    If OM.File.Util.FileForms.Count > 0 Then
                        For Each fhash As String In OM.File.Util.FileForms.Keys
                            pendingFile = OM.File.Util.FileForms(fhash)
                            If pendingFile IsNot Nothing AndAlso pendingFile.SaveHash = fileHash Then
                                isPendingFile = True
                                Exit For
                            End If
                        Next
                    End If
                End If
                If Not isPendingFile Then
                    fileMode = "failed"
                End If
            End If
            ' fileType "S" rows; every other value uses the second set of layouts further down.
            If fileType = "S" Then
                Select Case fileMode
                    Case "file sent", "offline"

                        ' Container id is the file hash; hovering shows the name, and image or
                        ' audio rows get the s_file_container class.
                        sbDefault.AppendFormat("<div id='{0}' class='file_container {3}' onmouseover='showfilename(this)' onmouseout='hidefilename(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime), IIf(sImage OrElse isvideo, "s_file_container", "")).Append(vbCrLf)
                        If sImage Then
                            ' Image preview at the computed size; a load error swaps in the
                            ' extension icon, and a click opens the file through the host.
                            sbDefault.Append("<div class='small_file' style='display:inline;'><img src=""" & client_img & """ onerror=""javascript:errorimage(this, '" & extensionImgFileName & "')"" width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenReceivedFile('" & filepath_full & "')"" />").Append("</div>")
                        ElseIf isvideo Then
                            sbDefault.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(client_img))
                            sbDefault.Append("</div>")
                        Else
                            ' OpenOrDownloadFile gets path, chat key, standard date, hash, encoded
                            ' name, encoded sender, an empty slot, message id, file id, parent key
                            ' and mode, in that order.
                            sbDefault.Append("<div class='file_format'><img src=""" & extentionImage & """ onclick=""window.external.OpenOrDownloadFile('" & filepath_full & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" /></div>")
                        End If

                        ' For images and audio the name sits in a size block and is hidden; the
                        ' preview stands in for it.
                        If sImage OrElse isvideo Then sbDefault.Append("<div class='s_file_block_size'>")
                        sbDefault.AppendFormat("<div class='filename' style='{0}'>", IIf(sImage OrElse isvideo, "display:none;", "")).Append(filenameHtml).Append(vbCrLf)
                        sbDefault.Append("</div>").Append(vbCrLf)
                        If sImage OrElse isvideo Then sbDefault.Append("</div>")
                        ' Download link only when the local file is missing and files are kept on
                        ' the server.
                        If Not isOpen AndAlso SAVE_FILE_ON_SERVER Then
                            sbDefault.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            sbDefault.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & Func.ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            sbDefault.Append("<div class='status'></div>")
                            sbDefault.Append("</div>").Append(vbCrLf)
                        End If

                        sbDefault.Append("</div>")
                    ' Failure modes show the file with a status line; the mapping below chooses
                    ' its text and style.
                    Case "cancelled sent", "timeout", "failed", "nodevices", "larger file size", "cancelled received"
                        sbDefault.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)

                        If sImage Then
                            sbDefault.Append("<div class='small_file' style='display:inline;'><img src=""" & client_img & """  onerror=""javascript:errorimage(this, '" & extensionImgFileName & "')""  width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenOrDownloadFile('" & filepath_full & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" />").Append("</div>")
                        Else
                            sbDefault.Append("<div class='file_format'><img src=""" & extentionImage & """ onclick=""window.external.OpenReceivedFile('" & filepath_full & "')"" /></div>")
                        End If

                        ' 'nodevices' with an error message shows that message as an alert,
                        ' otherwise 'No Device Found'. 'larger file size' always uses the alert
                        ' style and, with no error message, 'Denied: Larger File Size'. 'cancelled
                        ' sent' and 'cancelled received' both fall to 'Cancelled'.
                        Dim cssClass As String = String.Empty
                        Dim message As String
                        Select Case fileMode
                            Case "timeout"
                                message = "Timeout"
                            Case "nodevices"
                                If Not String.IsNullOrEmpty(errorMessage) Then
                                    message = errorMessage
                                    cssClass = " status-alert"
                                Else
                                    message = "No Device Found"
                                End If
                            Case "larger file size"
                                isLargerFileSize = True
                                If Not String.IsNullOrEmpty(errorMessage) Then
                                    message = errorMessage
                                Else
                                    message = "Denied: Larger File Size"
                                End If
                                cssClass = " status-alert"
                            Case "failed"
                                message = "Failed"
                            Case Else
                                message = "Cancelled"
                        End Select

                        sbDefault.Append("<div class='filename'>").Append(filenameHtml)
                        sbDefault.AppendFormat("<div class='status{1}'>{0}</div>", Func.ChangeLanguageForText(message), cssClass)
                        sbDefault.Append("</div>")
                        ' Below the status: Download when the file is missing and the server keeps
                        ' files, otherwise Retry; refused oversized files get neither.
                        If Not isOpen AndAlso SAVE_FILE_ON_SERVER AndAlso Not isLargerFileSize Then
                            sbDefault.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            sbDefault.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & Func.ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            sbDefault.Append("<div class='status'></div>")
                            sbDefault.Append("</div>").Append(vbCrLf)
                        ElseIf Not isLargerFileSize Then
                            sbDefault.Append("<div class='retryfile' style='display:inline;'>")
                            ' Retry passes chat key, date, hash and path; single quotes in the
                            ' path become &#39; because the handler attribute is single-quoted.
                            sbDefault.Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='clickretry(this, """ & chatKey & """,""" & ToStandardDateString(createdTime) & """, """ & fileHash & """, """ & filepath_full.Replace("'", "&#39;") & """) '>" & Func.ChangeLanguageForText("Retry") & "</span>")
                            sbDefault.Append("</div>")
                        End If

                        sbDefault.Append("</div>")
                    ' Pending send: the outer div 'c_<fileHash>' wraps a container whose id is the
                    ' live transfer's hash. The meter 'meter-ex_<hash>' starts at 0%, and the
                    ' cancel image calls both the page script and the host.
                    Case "pending"
                        Dim pendingReceivedFile As New FileWorker(chatForm, xArg, pendingFile, "", True, New Date(1900, 1, 1))
                        Dim cancelHTML As String = OM.Common.HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
                        sbDefault.AppendFormat("<div id='c_{0}' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                        sbDefault.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", pendingFile.Hash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                        If sImage Then
                            sbDefault.Append("<div class='small_file' style='display:inline;'><img id='s_" & pendingFile.Hash & "' src=""" & client_img & """  onerror=""javascript:errorimage(this, '" & extensionImgFileName & "')""  width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenReceivedFile('" & filepath_full & "')"" />").Append("</div>")
                        Else
                            sbDefault.Append("<div class='file_format'><img src=""" & extentionImage & """ onclick=""window.external.OpenReceivedFile('" & filepath_full & "')"" /></div>")
                        End If
                        Dim blockSize As String = String.Empty
                        ' Media rows record a minimum block width of 185 for the page script.
                        ' Example: a name measuring 120 gives w='185'; one measuring 240 gives
                        ' w='240'.
                        If sImage OrElse isvideo Then blockSize = String.Format(" w='{0}' ", IIf(txtsize.Width < 185, 185, txtsize.Width))
                        sbDefault.AppendFormat("<div class='single_inline_block' {0}>", blockSize)
                        sbDefault.Append("<div class='filename'>").Append(filenameHtml).Append("</div>").Append(vbCrLf)
                        sbDefault.Append("<div class='status'>" & Func.ChangeLanguageForText("Sending...") & "</div><br />").Append(vbCrLf)
                        sbDefault.Append("<div class='sending'>")
                        sbDefault.Append("<div class='meter-container'>").Append(vbCrLf)
                        sbDefault.Append("<div class='meter-wrap' id='meter-ex_" & pendingFile.Hash & "' >").Append(vbCrLf)
                        sbDefault.Append("<div class='meter-value'>").Append(vbCrLf)
                        sbDefault.Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                        sbDefault.Append("</div>").Append(vbCrLf)
                        sbDefault.Append("</div>").Append(vbCrLf)
                        sbDefault.Append("</div>").Append(vbCrLf)
                        sbDefault.Append("<div class='cancel_file' >").Append(vbCrLf)
                        sbDefault.Append("<img src=""" & cancelHTML & """  onclick=""javascript:cancelsendingfile('" + pendingFile.Hash + "');window.external.CancelSendingFile('" + pendingFile.Hash + "')"" style=""width:46px;height:16px"" align=""left"" border=""0"" />").Append(vbCrLf)
                        sbDefault.Append("</div>").Append(vbCrLf)
                        sbDefault.Append("</div>")
                        sbDefault.Append("<div class='retryfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                        ' The Retry link is hidden at first; it uses the transfer's SaveHash
                        ' rather than its Hash.
                        sbDefault.Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='clickretry(this, """ & chatKey & """,""" & ToStandardDateString(createdTime) & """, """ & pendingFile.SaveHash & """, """ & filepath_full.Replace("'", "&#39;") & """) '>" & Func.ChangeLanguageForText("Retry") & "</span>").Append(vbCrLf)

                        sbDefault.Append("</div>")
                        sbDefault.Append("</div>")
                        sbDefault.Append("</div>").Append(vbCrLf)
                        sbDefault.Append("</div>").Append(vbCrLf)

                    ' Received file: preview or audio player when possible, otherwise the
                    ' extension icon; hovering shows the folder links.
                    Case "file received"
                        sbDefault.AppendFormat("<div id='{0}' class='file_container {3}' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime), IIf(sImage OrElse isvideo, "r_file_container", "")).Append(vbCrLf)
                        If sImage Then
                            sbDefault.Append("<div class='small_file' style='display:inline;'><img src=""" & client_img & """  onerror=""javascript:errorimage(this, '" & extensionImgFileName & "')""  width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenOrDownloadFile('" & filepath_full & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" />").Append("</div>")

                        ElseIf isvideo Then
                            sbDefault.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(client_img))
                            sbDefault.Append("</div>")
                        Else
                            sbDefault.Append("<div class='file_format'><img src=""" & extentionImage & """ onclick=""window.external.OpenOrDownloadFile('" & filepath_full & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" /></div>")
                        End If
                        Dim blockSize As String = String.Empty

                        If Not sImage Then
                        End If
                        sbDefault.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(sImage OrElse isvideo, "r_single_inline_block", ""), blockSize)

                        sbDefault.AppendFormat("<div class='filename' style='{0}'>", IIf(sImage OrElse isvideo, "display:none;", "")).Append(filenameHtml).Append("</div><br />")
                        ' Open, Open Folder and Move when the local file exists; otherwise a
                        ' Download link with an empty status line.
                        If isOpen Then

                            sbDefault.AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0}'>", IIf(sImage OrElse isvideo, "", "display:block;"))

                            sbDefault.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenOrDownloadFile('" & filepath_full & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"">" & Func.ChangeLanguageForText("Open") & "</span>")
                            sbDefault.Append("<span class='fsep'>.</span>")
                            sbDefault.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & filepath_full & "')"">" & Func.ChangeLanguageForText("Open Folder") & "</span>")
                            sbDefault.Append("<span class='fsep'>.</span>")
                            sbDefault.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & filepath_full & "')"">" & Func.ChangeLanguageForText("Move") & "</span>")
                            sbDefault.Append("</div>")
                        Else
                            sbDefault.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            sbDefault.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & Func.ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            sbDefault.Append("<div class='status'></div>")
                            sbDefault.Append("</div>").Append(vbCrLf)
                        End If

                        sbDefault.Append("</div>")
                        sbDefault.Append("</div>")
                End Select
            Else
                ' Other file types: failure modes show status and Download (not for refused
                ' oversized files), pending shows a receiving meter, and 'file received' matches
                ' the layout above. Modes not listed here, such as 'nodevices' or 'cancelled
                ' sent', produce no container.
                Select Case fileMode
                    Case "cancelled received", "timeout", "failed", "larger file size"
                        Dim cssClass As String = String.Empty

                        sbDefault.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime))
                        sbDefault.Append("<div class='file_format'><img src=""" & extentionImage & """ /></div>")
                        sbDefault.Append("<div class='filename'>").Append(filenameHtml)
                        Dim message As String

                        ' Same text mapping as above without the 'nodevices' case; 'cancelled
                        ' received' falls to 'Cancelled'.
                        Select Case fileMode
                            Case "timeout"
                                message = "Timeout"
                            Case "larger file size"
                                isLargerFileSize = True
                                If Not String.IsNullOrEmpty(errorMessage) Then
                                    message = errorMessage
                                Else
                                    message = "Denied: Larger File Size"
                                End If
                                cssClass = " status-alert"
                            Case "failed"
                                message = "Failed"
                            Case Else
                                message = "Cancelled"
                        End Select
                        sbDefault.AppendFormat("<div class='status{1}'>{0}</div>", Func.ChangeLanguageForText(message), cssClass)
                        sbDefault.Append("</div>")
                        ' Refused oversized files get no Download link.
                        If Not isLargerFileSize Then
                            sbDefault.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>")
                            sbDefault.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & Func.ChangeLanguageForText("Download") & "</span>")
                            sbDefault.Append("</div>").Append(vbCrLf)
                        End If
                        sbDefault.Append("</div>")
                    ' Pending receive: the container id is the live transfer's hash and the meter
                    ' 'meter-ex_<hash>' starts at 0%. The hidden received, open, cancelled and
                    ' download sections are there for the page script to reveal as the transfer
                    ' ends.
                    Case "pending"
                        Dim pendingReceivedFile As New FileWorker(chatForm, xArg, pendingFile, "", True, New Date(1900, 1, 1))
                        Dim cancelHTML As String = OM.Common.HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
                        sbDefault.AppendFormat("<div id='c_{0}' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                        sbDefault.AppendFormat("<div id='{0}' class='file_container {3}' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", pendingFile.Hash, GetUnArg(fromName), GetTmArg(createdTime), IIf(sImage OrElse isvideo, "r_file_container", "")).Append(vbCrLf)
                        sbDefault.Append("<div class='file_format'><img src=""" & extentionImage & """ onclick='window.external.OpenReceivedFile(""" + filepath_full.Replace("'", "&#39;") + """)' /></div>")
                        sbDefault.Append("<div class='small_file'><img id='s_" & pendingFile.Hash & "' onerror=""javascript:errorimage(this, '" & extensionImgFileName & "')"" onclick='window.external.OpenReceivedFile(""" + filepath_full.Replace("'", "&#39;") + """)' />").Append("</div>")
                        sbDefault.AppendFormat("<div class='single_inline_block {0}'>", IIf(sImage OrElse isvideo, "r_file_block_size", ""))
                        sbDefault.Append("<div class='filename'>").Append(filenameHtml & "</div>").Append(vbCrLf)
                        sbDefault.Append("<div class='status'>Receiving...</div><br />").Append(vbCrLf)
                        sbDefault.Append("<div class='receiving'>")
                        sbDefault.Append("<div class='meter-container'>").Append(vbCrLf)
                        sbDefault.Append("<div class='meter-wrap' id='meter-ex_" & pendingFile.Hash & "'>").Append(vbCrLf)
                        sbDefault.Append("<div class='meter-value'>").Append(vbCrLf)
                        sbDefault.Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                        sbDefault.Append("</div>").Append(vbCrLf)
                        sbDefault.Append("</div>").Append(vbCrLf)
                        sbDefault.Append("</div>").Append(vbCrLf)
                        sbDefault.Append("<div class='cancel_file'>").Append(vbCrLf)
                        ' Cancel calls both the page script and the host with the transfer hash.
                        sbDefault.Append("<img src=""" & cancelHTML & """ onclick=""javascript:cancelreceivingfile('" + pendingFile.Hash + "');window.external.CancelReceivingFile('" + pendingFile.Hash + "')"" align=""left"" border=""0"" />").Append(vbCrLf)
                        sbDefault.Append("</div>")
                        sbDefault.Append("</div>")
                        sbDefault.Append("<div class='received' style='display:none;white-space: nowrap;overflow: visible'>")
                        sbDefault.Append("<div class='r_status'>File received.</div></div>").Append(vbCrLf)
                        sbDefault.Append("<div class='openfile' style='display:none;white-space: nowrap;overflow: visible'>")
                        sbDefault.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenReceivedFile('" & filepath_full & "')"">" & Func.ChangeLanguageForText("Open") & "</span>")
                        sbDefault.Append("<span class='fsep'>.</span>")
                        sbDefault.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & filepath_full & "')"">" & Func.ChangeLanguageForText("Open Folder") & "</span>")
                        sbDefault.Append("<span class='fsep'>.</span>")
                        sbDefault.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & filepath_full & "')"">" & Func.ChangeLanguageForText("Move") & "</span>")
                        sbDefault.Append("</div>")
                        sbDefault.Append("<div class='cancelled' style='display:none'>").Append(vbCrLf)
                        sbDefault.Append("<div class='rc_status'>" & Func.ChangeLanguageForText("Cancelled") & "</div>").Append(vbCrLf)
                        sbDefault.Append("</div>").Append(vbCrLf)
                        sbDefault.Append("<div class='downloadfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                        ' This Download link passes the bare file name and the pending transfer's
                        ' session id, with empty message, file and parent slots.
                        sbDefault.Append("<span class='downloadfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(filenameOnly)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "', '" & StringHelper.EscapeSingleQuotes(pendingFile.SessionID) & "','','','') "">" & Func.ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                        sbDefault.Append("</div>")
                        sbDefault.Append("</div>")
                        sbDefault.Append("</div>").Append(vbCrLf)
                        sbDefault.Append("</div>").Append(vbCrLf)
                    ' Received file for other types: same preview, Open and Download rules as the
                    ' first set of layouts.
                    Case "file received"
                        sbDefault.AppendFormat("<div id='{0}' class='file_container {3}' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime), IIf(sImage OrElse isvideo, "r_file_container", "")).Append(vbCrLf)
                        If sImage Then
                            sbDefault.Append("<div class='small_file' style='display:inline;'><img src=""" & client_img & """  onerror=""javascript:errorimage(this, '" & extensionImgFileName & "')""  width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenOrDownloadFile('" & filepath_full & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" />").Append("</div>")

                        ElseIf isvideo Then
                            sbDefault.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(client_img))
                            sbDefault.Append("</div>")
                        Else
                            sbDefault.Append("<div class='file_format'><img src=""" & extentionImage & """ onclick=""window.external.OpenOrDownloadFile('" & filepath_full & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" /></div>")
                        End If
                        Dim blockSize As String = String.Empty
                        If Not sImage Then
                        End If
                        sbDefault.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(sImage OrElse isvideo, "r_file_block_size", ""), blockSize)
                        sbDefault.AppendFormat("<div class='filename' style='{0}'>", IIf(sImage OrElse isvideo, "display:none;", "")).Append(filenameHtml).Append("</div><br />")
                        If isOpen Then
                            sbDefault.AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0}'>", IIf(sImage OrElse isvideo, "", "display:block;"))

                            sbDefault.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenOrDownloadFile('" & filepath_full & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"">" & Func.ChangeLanguageForText("Open") & "</span>")
                            sbDefault.Append("<span class='fsep'>.</span>")
                            sbDefault.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & filepath_full & "')"">" & Func.ChangeLanguageForText("Open Folder") & "</span>")
                            sbDefault.Append("<span class='fsep'>.</span>")
                            sbDefault.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & filepath_full & "')"">" & Func.ChangeLanguageForText("Move") & "</span>")
                            sbDefault.Append("</div>")
                        Else
                            sbDefault.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)

                            sbDefault.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & Func.ChangeLanguageForText("Download") & "</span>")
                            sbDefault.Append("<div class='status'></div>")
                            sbDefault.Append("</div>").Append(vbCrLf)
                        End If
                        sbDefault.Append("</div>")
                        sbDefault.Append("</div>")
                End Select

            End If

            ' Every row except a refused oversized one ends with the quick-forward bar; the star
            ' state is looked up by file hash.
            If Not isLargerFileSize Then
                sbDefault.Append(HtmlHelper.GetQuickForwardHtml(fileHash, StarredMessagesHelper.CheckMessageExists(fileHash), isOpen, messageID))
            End If

            ' The string is produced before the Finally block clears the builder.
            Return sbDefault.ToString
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        Finally
            sbDefault.Clear()
        End Try
        ' Reached only after a logged exception.
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the date header box.
    ''' </summary> 
    ''' <returns></returns>
    Public Function GetDateHeaderBox(dt As Date) As String Implements IChatView.GetDateHeaderBox
        ' Every header carries FormatDate(dt) in its dt attribute. DateDiff counts calendar days
        ' from dt to now: 0 gives the Today box, 1 the Yesterday box, and anything else, older or
        ' a future date giving a negative count, the two-digit day above the month text.
        Dim dateString As String = FormatDate(dt)
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0 'Today
                Return String.Format("<div class=""dashedline"" dt='{0}'><div class=""todaydateheader""><div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div></div></div><div class='sep'></div>", dateString)
            Case 1 'Yesterday
                Return String.Format("<div class=""dashedline"" dt='{0}'><div class=""dateheader""><div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div></div></div><div class='sep'></div>", dateString)
        End Select
        Return String.Format("<div class=""dashedline"" dt='{2}'><div class=""dateheader""><div class=""datebox""><span class=""datefont"">{0}<br></span><span class=""monthfont"">{1}</span></div></div></div><div class='sep'></div>", dt.ToString("dd"), ToDateHeaderFormat(dt), dateString)

    End Function

    ''' <summary>
    ''' Gets the (from) displayname html.
    ''' </summary> 
    ''' <returns></returns>
    Public Function GetDisplaynameHTML(displayName As String, dt As Date, Optional userColor As String = "") As String Implements IChatView.GetDisplaynameHTML
        ' Own-name line: name class for the current user, short time in invariant culture in dt,
        ' full time beside it.
        Return "<span  class=""currentusernickname""  dt='" & dt.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' >" & EncodeText(displayName) & " </span><span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(dt) & "</span><div class='sep'></div>"
    End Function

    ''' <summary>
    ''' Gets the (to) displayname html.
    ''' </summary> 
    ''' <returns></returns>
    Public Function GetToUserDisplaynameHTML(displayName As String, dt As Date, Optional userColor As String = "") As String Implements IChatView.GetToUserDisplaynameHTML
        ' Same line with the 'nickname' class, for the other party.
        Return "<span  class=""nickname""  dt='" & dt.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' >" & EncodeText(displayName) & " </span><span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(dt) & "</span><div class='sep'></div>"
    End Function

    ''' <summary>
    ''' Gets the (to) displayname html.
    ''' </summary> 
    ''' <returns></returns>
    Public Function GetToUserDisplaynameHTML(myName As String, displayName As String, dt As Date, Optional userColor As String = "") As String Implements IChatView.GetToUserDisplaynameHTML
        ' Forwards to the overload above with the same name, time and colour.
        Return GetToUserDisplaynameHTML(displayName, dt, userColor)
    End Function

    ''' <summary>
    ''' Appends the file.
    ''' </summary> 
    ''' <returns></returns>
    Public Function AppendFile(sentDate As Date, hash As String, readImg As String, fileHTML As String, sameUser As Boolean, fileDescription As String, Optional isChatRoom As Boolean = False, Optional msgDt As Date = #1/1/1900#, Optional xArg As ExtendsChatArgs = Nothing, Optional replyMessageID As String = "") As String Implements IChatView.AppendFile
        ' Own file row added after a send. The header appears only at the start of a sender block.
        ' The bullet uses the current client's name, so GetBulletMessage adds the seen-users
        ' click, and the body id is 'c_<hash>'. Reply id "5" adds the workflow markup inside the
        ' body.
        Dim sb As New StringBuilder
        With sb

            If Not sameUser Then .Append(GetDisplaynameHTML(ExClient.Client.Displayname, sentDate))
            .Append("<div class='bottom_8_sep'></div>").Append(vbCrLf)
            ' Missing chat arguments mean an empty chat key and a non-group bullet.
            .Append(GetBulletMessage(hash, readImg, "filebullet", , isChatRoom, sentDate, If(xArg IsNot Nothing, xArg.Key, ""), ExClient.Client.Displayname, xArg IsNot Nothing AndAlso xArg.IsGroupChat))
            .Append("<div id='c_" & hash & "' class=""msg_body"">")
            .Append(fileHTML).Append(GetFileDescriptionHtml(fileDescription))
            Select Case replyMessageID
                Case "5"
                    .Append(BrowserHelper.GetWorkflowHtml())
            End Select
            .Append("</div>").Append(vbCrLf)
            ' Reacted emoji start empty for a fresh file row.
            .Append(BrowserHelper.GetReactedEmojiHtml(hash, sameUser, "", False))
            .Append("<div class='sep'></div>").Append(vbCrLf)
        End With
        Return sb.ToString()
    End Function

    Public Function GetMessageCSS(displayName As String) As String Implements IChatView.GetMessageCSS
        ' Every sender gets the same 'msg_body' class in this view.
        Return "msg_body"
    End Function

    Public Function GetBubbleBulletMessage(Optional messageID As String = "", Optional bulletClass As String = "", Optional bulletStyle As String = "", Optional readImg As String = "", Optional bubbleParentClass As String = "", Optional isChatRoom As Boolean = False, Optional msgDt As Date = #1/1/1900#, Optional chatKey As String = "", Optional displayName As String = "", Optional isGroupChat As Boolean = False) As Object Implements IChatView.GetBubbleBulletMessage
        ' This view has no bubble bullet markup, so an empty string is returned.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Gets the bullet message.
    ''' </summary> 
    ''' <returns></returns>
    Public Function GetBulletMessage(messageID As String, readImg As String, bulletClass As String, Optional bulletStyle As String = "", Optional isChatRoom As Boolean = False, Optional msgDt As Date = #1/1/1900#, Optional chatKey As String = "", Optional displayName As String = "", Optional isGroupChat As Boolean = False) As String Implements IChatView.GetBulletMessage
        ' Own messages (displayName equal to the current client) in one-to-one chats or chat rooms
        ' get an onclick that calls getlastseenusers with chat key, message id and standard time,
        ' a pointer cursor and the bubble-seen-users class. Group chats that are not rooms never
        ' get it. Example: isGroupChat True and isChatRoom False gives a plain bullet; isGroupChat
        ' False gives a clickable one for own rows.
        Dim ack As String = String.Empty
        Dim englishClass As String = String.Empty

        If isChatRoom OrElse Not isGroupChat Then
            If displayName = ExClient.Client.Displayname Then
                ack = String.Format(" onclick='getlastseenusers(""{0}"",""{1}"",""{2}"")'", chatKey, messageID, Func.ToStandardDateString(msgDt))
                bulletStyle = bulletStyle & " ;cursor:pointer;"
                englishClass = " bubble-seen-users"
            End If
        End If

        ' Ids 'be_<id>' and 'b_<id>'; IsOTRMessage and DeleteMessage look up the inner span by
        ' 'b_<id>'.
        Return String.Format("<div id='be_{0}' class='bubble-emotion {5}'><span id='b_{0}' class='bullet {2}' style='{3}' {4}>{1}</span></div>", messageID, readImg, bulletClass, bulletStyle, ack, englishClass)
    End Function

    Public Function GetAckBubbleBulletMessage(xArg As ExtendsChatArgs, messageID As String, ackImg As String, tableName As String, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "", Optional ackUsers As String = "") As Object Implements IChatView.GetAckBubbleBulletMessage
        ' This view has no bubble acknowledgement markup, so an empty string is returned.
        Return String.Empty
    End Function

    Private Function GetAckUserHtml(xArg As ExtendsChatArgs, messageID As String, displayName As String, Optional ackUsers As String = "", Optional isGroupChat As Boolean = True) As String
        ' Builds the hover popover listing who acknowledged. ackUsers holds ';'-separated
        ' 'name||time' entries; empty entries are skipped and the number of non-empty ones is
        ' shown beside the icon. Example: 'alpha||t1;beta||t2;' gives a count of 2 and two list
        ' items. An entry without '||' makes the time lookup fail, which is logged and yields
        ' Nothing.
        Try
            Dim txtWidth As Short
            If displayName <> ExClient.Client.Displayname Then
            End If
            Dim sbHtml As New StringBuilder
            Dim sbUsers As New StringBuilder
            If Not String.IsNullOrEmpty(ackUsers) Then

                For Each row As String In ackUsers.Split(";"c)
                    If Not String.IsNullOrEmpty(row) Then
                        txtWidth = txtWidth + 1
                        Dim userCols() As String = Split(row, "||")
                        sbUsers.Append("<li class='ack-item'>")
                        ' Names are HTML-encoded; the time is parsed and shown in short date-time
                        ' form.
                        sbUsers.AppendFormat("<span class='ack-user'>{0}</span>", EncodeText(userCols(0)))
                        sbUsers.AppendFormat("<span class='ack-Date'>{0}</span>", ToShortDateTimeFormat(ToDateTime(userCols(1))))
                        sbUsers.Append("</li>")
                    End If
                Next
            End If
            Dim chatKey As String = String.Empty
            If xArg IsNot Nothing Then chatKey = xArg.Key
            ' Hover over the container shows popover 'au_<id>' through showackusers with chat key,
            ' message id and 10.
            sbHtml.AppendFormat("<div class='popover-container' onmouseover=""javascript: showackusers('{1}','{0}', 10)"" onmouseout=""javascript: hideackusers('{0}')"">", messageID, chatKey)
            ' The count is blank when nobody acknowledged and hidden outside group chats.
            sbHtml.AppendFormat("<span class='ack-user-cnt' style='{1}'>{0}</span>", IIf(txtWidth > 0, txtWidth, ""), IIf(Not isGroupChat, "display:none", ""))
            sbHtml.AppendFormat("<div id='au_{0}' class='popover right' style='display: none;'>", messageID)
            sbHtml.Append("<div class='arrow'></div>")
            sbHtml.Append("<div class='popover-content'>")
            sbHtml.Append("<ul class='ack-list'>")
            sbHtml.Append(sbUsers.ToString())
            sbHtml.Append("</ul>")
            sbHtml.Append("</div>")
            sbHtml.Append("</div>")
            sbHtml.Append("</div>")
            Return sbHtml.ToString()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the acknowledge bullet message.
    ''' </summary> 
    ''' <returns></returns>
    Public Function GetAckBulletMessage(xArg As ExtendsChatArgs, messageID As String, ackImg As String, tableName As String, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "", Optional ackUsers As String = "") As Object Implements IChatView.GetAckBulletMessage

        ' The state class is read back from the image markup. An r-inactive status starts hidden.
        ' Tooltip text: 'Acknowledged' for r-active and r-inactive, 'Request Acknowledgement' for
        ' s-inactive, none for s-active.
        Dim ackClassName As String = GetClassnameFromHTML(ackImg)
        Dim sbUserHtml As String = String.Empty
        Dim ackDisplay As String = IIf(ackClassName = "r-inactive", "display:none", "")
        Dim mouseHover As String = String.Empty
        Dim statusText As String = String.Empty
        Select Case ackClassName
            Case "r-active", "r-inactive"
                statusText = Func.ChangeLanguageForText("Acknowledged")
            Case "s-inactive"
                statusText = Func.ChangeLanguageForText("Request Acknowledgement")
                ' In a one-to-one chat an unacknowledged request shows no user list.
                If Not isGroupChat Then ackUsers = String.Empty
        End Select

        ' Group chats and own requests get the user popover and hover handlers; a non-empty user
        ' list makes the status visible even when it was r-inactive.
        If isGroupChat OrElse ackClassName = "s-inactive" OrElse ackClassName = "s-active" Then
            sbUserHtml = GetAckUserHtml(xArg, messageID, displayName, ackUsers, isGroupChat)
            If Not String.IsNullOrEmpty(ackUsers) Then ackDisplay = String.Empty
            Dim chatKey As String = String.Empty
            If xArg IsNot Nothing Then chatKey = xArg.Key
            mouseHover = String.Format("onmouseover=""javascript: showackusers('{1}','{0}', 10)"" onmouseout=""javascript: hideackusers('{0}')""", messageID, chatKey)
        End If
        ' The status span has id 'a_<id>' and is followed by the popover markup when one was
        ' built.
        Return String.Format("<span id='a_{0}' class='ack-status {3}' {6} style='{4}' title='{7}'>{1}</span>{5}", messageID, ackImg, tableName, className, ackDisplay, sbUserHtml, mouseHover, statusText)

    End Function

    ''' <summary>
    ''' Shows the view log cudr menu.
    ''' </summary> 
    ''' <returns></returns>
    Public Function ShowViewLogCURDMenu(vlog As frmViewLog, pEvtObj As mshtml.IHTMLEventObj, ByRef messageID As String) As Boolean Implements IChatView.ShowViewLogCURDMenu
        ' Resolves the element under a right click in the view log to a message, writes its id to
        ' messageID and sets which context-menu items are visible. It climbs from the clicked
        ' element to the message container by class and tag, reads details through
        ' Actions.GetViewlogMessageDetails, and looks the row up in the log table for its date.
        ' Returns False when no menu should follow, or after showing the simpler menu for a
        ' removed message.
        Dim msgdtls As MessageDetails = Nothing
        Dim sImage As Boolean
        Dim tmTxt As String = Nothing
        Dim isNotifyMsg As Boolean
        Dim isDriveFile As Boolean
        Try
            ' Reset on each call; set again below from the log row.
            vlog.IsChatRoom = False
            Dim srcElement As mshtml.IHTMLElement = pEvtObj.srcElement
            ' Text inside P or PRE belongs to its parent element.
            Select Case srcElement.tagName.ToUpper
                Case "P", "PRE"
                    srcElement = srcElement.parentElement
            End Select
            If Not String.IsNullOrEmpty(srcElement.tagName) Then

                ' Elements without a class give an empty string so the Contains checks below do
                ' not fail.
                Dim className As String = srcElement.getAttribute("classname", 0)
                If className Is Nothing Then className = String.Empty
                className = className.Trim
                ' Parts of a notification card are retargeted to the card container, which holds
                ' the id.
                If className.Contains("notify-context") Then
                    If className.Contains("msg_notify") OrElse className.Contains("nickname") Then
                        If srcElement.parentElement.parentElement.className.Contains("notify_container") Then
                            srcElement = srcElement.parentElement.parentElement
                            className = "notify_container"
                        End If
                    ElseIf className.Contains("notify_container") Then
                        className = "notify_container"
                    ElseIf className.Contains("notify") Then
                        If srcElement.parentElement.className.Contains("notify_container") Then
                            srcElement = srcElement.parentElement
                            className = "notify_container"
                        End If
                    End If
                End If
                ' A file description points back to its message: its parent, or two levels further
                ' up when that parent is a reply container.
                If className.Contains("file-description") Then
                    srcElement = srcElement.parentElement
                    If srcElement.className.Contains("reply_container") Then
                        srcElement = srcElement.parentElement.parentElement
                    End If
                    className = srcElement.getAttribute("className", 0)
                End If
                Dim tagName As String = srcElement.tagName.ToLower
                ' Links sit two levels inside the message element.
                If tagName.Equals("a") Then
                    msgdtls = Actions.GetViewlogMessageDetails(vlog, srcElement.parentElement.parentElement)
                    messageID = msgdtls.MessageId
                ElseIf className IsNot Nothing AndAlso (className.ToLower.Contains("msg_body") OrElse className.ToString.Contains("icon-emoji")) Then
                    If srcElement.innerText Is Nothing Then
                        If className.ToString.Contains("icon-emoji") Then srcElement = srcElement.parentElement.parentElement
                        msgdtls = Actions.GetViewlogMessageDetails(vlog, vlog.GetIHtmlDocument(srcElement.outerHTML))
                        messageID = msgdtls.MessageId
                        GoTo loc2
                    End If
                    ' Removed messages get only the simpler menu, and False tells the caller not
                    ' to go on.
                    If srcElement.innerText.Trim.Equals("This message has been removed") Then
                        vlog.mnuViewLog1.Show(vlog.webViewLog, New Point(pEvtObj.clientX, pEvtObj.clientY))
                        Return False
                    End If
                    msgdtls = Actions.GetViewlogMessageDetails(vlog, srcElement)
                    messageID = msgdtls.MessageId

                ElseIf className = "reply_message" OrElse className = "reply_name" OrElse className = "forward_message" Then
                    messageID = srcElement.parentElement.parentElement.parentElement.getAttribute("id", 0)
                    If String.IsNullOrEmpty(messageID) Then
                        Return False
                    End If
                    msgdtls = Actions.GetViewlogMessageDetails(vlog, srcElement.parentElement.parentElement.parentElement)
                    messageID = msgdtls.MessageId
                ElseIf tagName = "img" OrElse className = "reply_container" OrElse tagName = "audio" Then
                    srcElement = srcElement.parentElement.parentElement
                    If CObj(srcElement).hasAttribute("classname") AndAlso srcElement.getAttribute("classname", 0).ToString.Contains("df_reply") Then
                        srcElement = srcElement.parentElement
                    End If
                    If tagName = "img" OrElse tagName = "audio" Then
                        sImage = True
                        Dim divclassname As String = srcElement.parentElement.getAttribute("classname", 0)
                        If Not String.IsNullOrEmpty(divclassname) Then
                            If divclassname.Contains("df_reply") Then srcElement = srcElement.parentElement.parentElement
                            Select Case divclassname
                                Case "forward_message", "reply_message", "reply_name"
                                    srcElement = srcElement.parentElement.parentElement.parentElement.parentElement

                                Case "mtable", "reply_container"
                                    srcElement = srcElement.parentElement.parentElement.parentElement
                                Case "chat-top-icons"
                                    Return False
                            End Select
                        End If
                    End If

                    messageID = srcElement.getAttribute("id", 0)
                    If String.IsNullOrEmpty(messageID) Then
                        Return False
                    End If
                    msgdtls = Actions.GetViewlogMessageDetails(vlog, srcElement)
                    messageID = msgdtls.MessageId
                ElseIf className = "filename" Then
                    sImage = True
                    messageID = srcElement.parentElement.parentElement.getAttribute("id", 0)
                    If String.IsNullOrEmpty(messageID) Then
                        Return False
                    End If

                    messageID = messageID.Replace("c_", "")
                    msgdtls = Actions.GetViewlogMessageDetails(vlog, srcElement.parentElement.parentElement)
                ElseIf className = "notify_container" Then
                    messageID = srcElement.getAttribute("id", 0)
                    messageID = messageID.Replace("c_", "")
                    isNotifyMsg = True
                    msgdtls = Actions.GetViewlogMessageDetails(vlog, srcElement)
                    tmTxt = msgdtls.MessageTime

                ElseIf srcElement.parentElement IsNot Nothing AndAlso srcElement.parentElement.getAttribute("classname", 0) = "reply" Then
                    Return False
                End If
loc2:
            Else
                Return False
            End If
            ' With no id yet, the parent's id is used; the greybk and whitebk wrappers are not
            ' messages.
            If String.IsNullOrEmpty(messageID) AndAlso srcElement.parentElement IsNot Nothing Then
                messageID = srcElement.parentElement.getAttribute("id", 0)
                If messageID IsNot Nothing Then
                    Select Case messageID
                        Case "greybk", "whitebk"
                            messageID = String.Empty
                        Case Else
                            messageID = messageID.Replace("c_", "")
                    End Select
                End If
            End If
            If Not String.IsNullOrEmpty(messageID) Then
                If msgdtls IsNot Nothing Then
                    ' Files refused for size get no menu.
                    If msgdtls.IsLargerFileSize Then
                        Return False
                    End If
                    If tmTxt Is Nothing Then
                        If msgdtls.MessageTime IsNot Nothing Then tmTxt = msgdtls.MessageTime
                    End If
                End If
                ' With no time found so far, it is taken from the parent's details.
                If tmTxt Is Nothing Then
                    Dim msg_dtls As MessageDetails = Actions.GetViewlogMessageDetails(vlog, srcElement.parentElement)
                    tmTxt = msg_dtls.MessageTime
                End If
                vlog.mnustarredmessage.Visible = True
                vlog.mnuSepForward.Visible = True
                vlog.mnuForward.Visible = True
                ' Quote Selection appears only when text is selected.
                If String.IsNullOrEmpty(vlog.GetSelectedContent()) Then
                    vlog.mnuQuoteSelection.Visible = False
                Else
                    vlog.mnuQuoteSelection.Visible = True
                End If
                vlog.mnuReplyMessage.Visible = True
                vlog.mnuReplyPrivateMessage.Visible = False
                vlog.mnuReactMessage.Visible = True
                ' The log row, found in the table for the message date, tells whether the chat was
                ' a room or group; those allow a private reply except for notifications.
                If Not String.IsNullOrEmpty(tmTxt) Then
                    Dim log_msz As UserLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(ToDateTime(tmTxt)), 0, messageID, "", False, False, False, 0)
                    If log_msz IsNot Nothing Then

                        vlog.IsChatRoom = CBool(log_msz.IsChatRoom)
                        If (log_msz.IsGroupChat OrElse log_msz.IsChatRoom) AndAlso Not isNotifyMsg Then
                            vlog.mnuReplyPrivateMessage.Visible = True
                        End If
                    End If
                End If
                If msgdtls IsNot Nothing Then
                    isDriveFile = msgdtls.IsDriveFile
                    ' Drive files in chat rooms cannot be forwarded.
                    If isDriveFile AndAlso vlog.IsChatRoom Then
                        vlog.mnuForward.Visible = False
                    End If
                End If
                ' Open Folder and Move appear for image, audio and filename clicks that are not
                ' drive files.
                If sImage AndAlso Not isDriveFile Then
                    vlog.mnuOpenFileFolder.Visible = True
                    vlog.mnuMoveFile.Visible = True
                End If
            End If
            ' True even when no message id was found.
            Return True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Shows the cudr menu.
    ''' </summary> 
    ''' <returns></returns>
    Public Function ShowCURDMenu(chatForm As ChatMaster, pEvtObj As mshtml.IHTMLEventObj, ByRef messageID As String, ByRef isPinMessage As Boolean) As Boolean Implements IChatView.ShowCURDMenu
        ' Live-chat counterpart of the view-log menu: resolves the clicked element to a message,
        ' writes messageID and, for pins, isPinMessage, and lets the form's ShowEditMessageMenu
        ' decide the items. Avatar and tab-name clicks open the close-tabs menu instead. Returns
        ' False when no message menu should follow.
        Dim isNotifyMsg As Boolean
        Dim sImage As Boolean
        Try
            Dim srcElement As mshtml.IHTMLElement = pEvtObj.srcElement
            Dim k As Integer = 0
            ' Climbs out of at most six nested markdown marker tags, so bold inside italic inside
            ' a message still resolves to the message element.
            While srcElement IsNot Nothing AndAlso k < 6 AndAlso IsMarkdownMarkerTag(srcElement)
                srcElement = srcElement.parentElement
                k += 1
            End While
            Select Case srcElement.tagName.ToUpper
                Case "P", "PRE"
                    srcElement = srcElement.parentElement
            End Select
            Dim isOtrMsg As Boolean
            Dim className As String = srcElement.getAttribute("classname", 0)
            Dim msgdtl As MessageDetails
            If className Is Nothing Then className = String.Empty
            If className IsNot Nothing Then className = className.Trim
            Dim tagName As String

            isOtrMsg = False
            ' Clicks on a 'middle' element give no menu.
            If className = "middle" Then
                Return False
            End If
            tagName = srcElement.tagName.ToLower
            ' Parts of a video-call card are retargeted to the card; vc_link clears tagName so the
            ' link branch below is skipped.
            If className = "reply_name" OrElse className = "room-id" Then
                If srcElement.parentElement.parentElement.className.Contains("vc_container") Then
                    className = "vc_container"
                    srcElement = srcElement.parentElement
                End If
            ElseIf className = "vc_link" Then
                If srcElement.parentElement.parentElement.parentElement.className.Contains("vc_container") Then
                    srcElement = srcElement.parentElement.parentElement
                    className = "vc_container"
                    tagName = String.Empty
                End If
            End If
            ' A file description points back to its message, as in the view log; the class is then
            ' lower-cased.
            If className.Contains("file-description") Then
                srcElement = srcElement.parentElement
                If srcElement.className.Contains("reply_container") Then
                    srcElement = srcElement.parentElement.parentElement
                End If
                className = srcElement.getAttribute("className", 0).ToString.Trim.ToLower
            End If
            ' Parts of a notification card are retargeted to the card container.
            If className.Contains("notify-context") Then
                If className.Contains("msg_notify") OrElse className.Contains("nickname") Then
                    If srcElement.parentElement.parentElement.className.Contains("notify_container") Then
                        srcElement = srcElement.parentElement.parentElement
                        className = "notify_container"
                    End If
                ElseIf className.Contains("notify_container") Then
                    className = "notify_container"
                ElseIf className.Contains("notify") Then
                    If srcElement.parentElement.className.Contains("notify_container") Then
                        srcElement = srcElement.parentElement
                        className = "notify_container"
                    End If
                End If
            End If

            Dim pinMessageClassNames() As String = BrowserHelper.GetPinMessageClassNames()
            Dim votePollClassNames() As String = BrowserHelper.GetPollMessageClassNames()
            ' A link inside a pin description is treated as the description itself.
            If tagName.Equals("a") Then
                If srcElement.parentElement.className = "pin-desc" Then
                    srcElement = srcElement.parentElement
                    tagName = srcElement.tagName
                    className = srcElement.className
                End If

            End If
            ' pin-full is stripped so the class matches the pin class list.
            If Not String.IsNullOrEmpty(className) AndAlso (className.Contains("pin-full")) Then
                className = className.Replace("pin-full", "").Trim
            End If
            ' Links: the message element is two levels up, or three more past a forward wrapper; a
            ' missing id gives no menu.
            If tagName.Equals("a") Then
                Dim parElement As mshtml.IHTMLElement = srcElement.parentElement.parentElement
                If parElement.className.Contains("forward_message") Then
                    parElement = parElement.parentElement.parentElement.parentElement
                End If
                msgdtl = Actions.GetMessageDetails(chatForm, parElement)
                messageID = msgdtl.MessageId
                If String.IsNullOrEmpty(messageID) Then
                    Return False
                End If
                ' A locked bullet marks the message for the form's menu.
                isOtrMsg = IsOTRMessage(chatForm, messageID)
                chatForm.ShowEditMessageMenu(msgdtl.MessageId, msgdtl.MessageTime, msgdtl.DisplayName, msgdtl.ReadClassName, False, isOtrMsg, False, False, msgdtl)


            ElseIf className IsNot Nothing AndAlso (className.ToLower.Contains("msg_body") OrElse className.ToString.Contains("icon-emoji")) Then
                ' Bodies and emoji: with no inner text the outer HTML is parsed alone; an emoji
                ' first climbs two levels.
                If srcElement.innerText Is Nothing Then
                    If className.ToString.Contains("icon-emoji") Then srcElement = srcElement.parentElement.parentElement
                    msgdtl = Actions.GetMessageDetails(chatForm, chatForm.GetIHtmlDocument(srcElement.outerHTML))
                    messageID = msgdtl.MessageId
                    isOtrMsg = IsOTRMessage(chatForm, messageID)
                    chatForm.ShowEditMessageMenu(msgdtl.MessageId, msgdtl.MessageTime, msgdtl.DisplayName, msgdtl.ReadClassName, False, isOtrMsg, False, False, msgdtl)
                    GoTo loc2
                End If
                ' Removed messages get only the receive menu, and False tells the caller not to go
                ' on.
                If srcElement.innerText.Equals("This message has been removed") Then
                    chatForm.mnuChatReceive.Show(chatForm.webChat, New Point(pEvtObj.clientX, pEvtObj.clientY))
                    Return False
                End If
                msgdtl = Actions.GetMessageDetails(chatForm, srcElement)
                messageID = msgdtl.MessageId
                isOtrMsg = IsOTRMessage(chatForm, messageID)
                ' The form is told whether the body holds a sent file.
                Dim isSentFile As Boolean = HtmlHelper.IsSentFile(srcElement.outerHTML)
                If chatForm.ShowEditMessageMenu(msgdtl.MessageId, msgdtl.MessageTime, msgdtl.DisplayName, msgdtl.ReadClassName, isSentFile, isOtrMsg, False, False, msgdtl) Then
                    GoTo loc2
                Else
                    Return False
                End If
            ElseIf className.Contains("my-user-photo") Then
                CLOSECHAT_KEY = CStr(srcElement.parentElement.getAttribute("id", 0)).Replace("profile_", "")
                chatForm.mnuCloseTabs.Show(chatForm.webChat, pEvtObj.x, pEvtObj.y)
                Return False
            ElseIf className.Contains("user-name") Then
                CLOSECHAT_KEY = CStr(srcElement.parentElement.parentElement.getAttribute("id", 0)).Replace("tab_", "")
                chatForm.mnuCloseTabs.Show(chatForm.webChat, pEvtObj.x, pEvtObj.y)
                Return False
            ElseIf tagName = "img" OrElse className = "forward_message" OrElse className = "vc_container" OrElse className = "notify_container" OrElse className = "reply_message" OrElse className = "reply_name" OrElse className = "reply_container" OrElse tagName = "audio" OrElse tagName = "td" Then
                ' Images and audio count as file clicks unless they sit in a video-call card; an
                ' image in a vc-lbox climbs once first.
                Dim isVc As Boolean = className.Equals("vc_container")
                If tagName = "img" OrElse tagName = "audio" Then
                    sImage = True
                    Dim divclassname As String = srcElement.parentElement.getAttribute("classname", 0)
                    If Not String.IsNullOrEmpty(divclassname) Then
                        If divclassname = "vc-lbox" Then
                            srcElement = srcElement.parentElement
                            divclassname = srcElement.parentElement.className
                        End If
                        If divclassname.Contains("vc_container") Then
                            sImage = False
                        ElseIf divclassname.Contains("reply_message") Then
                            srcElement = srcElement.parentElement
                        End If
                    End If
                End If
                ' Notification cards keep their element; other targets except reply containers
                ' climb three levels and take that class.
                If className = "notify_container" Then
                    isNotifyMsg = True
                Else
                    If className <> "reply_container" Then
                        srcElement = srcElement.parentElement.parentElement.parentElement
                        className = srcElement.getAttribute("classname", 0)
                    End If

                End If
                ' The class picks a further climb to the message; 'table' and reply containers go
                ' two levels, reply and forward parts three. Top icons give no menu.
                Select Case className
                    Case "forward_message", "reply_message", "reply_name"
                        srcElement = srcElement.parentElement.parentElement.parentElement
                    Case "table", "reply_container"
                        srcElement = srcElement.parentElement.parentElement
                    Case "chat-top-icons"
                        Return False
                End Select

                ' No id on the resolved element means no menu.
                messageID = srcElement.getAttribute("id", 0)
                If String.IsNullOrEmpty(messageID) Then
                    Return False
                End If
                className = srcElement.getAttribute("classname", 0)
                msgdtl = Actions.GetMessageDetails(chatForm, srcElement)
                messageID = msgdtl.MessageId
                isOtrMsg = IsOTRMessage(chatForm, messageID)
                If chatForm.ShowEditMessageMenu(msgdtl.MessageId, msgdtl.MessageTime, msgdtl.DisplayName, msgdtl.ReadClassName, sImage, isOtrMsg, isVc, isNotifyMsg, msgdtl) Then
                    GoTo loc2
                Else
                    Return False
                End If
            ElseIf className = "filename" Then
                messageID = srcElement.parentElement.parentElement.getAttribute("id", 0)
                If String.IsNullOrEmpty(messageID) Then
                    Return False
                End If
                msgdtl = Actions.GetMessageDetails(chatForm, srcElement.parentElement.parentElement)
                messageID = msgdtl.MessageId
                isOtrMsg = IsOTRMessage(chatForm, messageID)
                If chatForm.ShowEditMessageMenu(msgdtl.MessageId, msgdtl.MessageTime, msgdtl.DisplayName, msgdtl.ReadClassName, True, isOtrMsg, False, False, msgdtl) Then
                    GoTo loc2
                Else
                    Return False
                End If
            ElseIf pinMessageClassNames.Contains(className) Then
                ' On the pin container the first LI inside stands for the clicked pin; its parent
                ' carries the 'mid' attribute.
                If srcElement.className = "pin-message" Then
                    For Each row As mshtml.IHTMLElement In srcElement.all
                        If row.tagName.ToUpper = "LI" Then
                            srcElement = row
                            Exit For
                        End If
                    Next
                End If
                srcElement = srcElement.parentElement
                messageID = srcElement.getAttribute("mid", 0)
                msgdtl = Actions.GetMessageDetails(chatForm, srcElement)
                If msgdtl.MessageId Is Nothing Then Return False
                If Not chatForm.ShowEditMessageMenu(msgdtl.MessageId, msgdtl.MessageTime, msgdtl.DisplayName, msgdtl.ReadClassName, False, isOtrMsg, False, False, msgdtl) Then
                    Return False
                Else
                    isPinMessage = True
                End If
            ElseIf votePollClassNames.Contains(className) Then
                srcElement = BrowserHelper.GetParentElement(srcElement, "msg_body")
                If srcElement Is Nothing Then Return False
                msgdtl = Actions.GetMessageDetails(chatForm, srcElement)
                If msgdtl.MessageId Is Nothing Then Return False
                msgdtl.IsPollMessage = True
                messageID = msgdtl.MessageId
                If chatForm.ShowEditMessageMenu(msgdtl.MessageId, msgdtl.MessageTime, msgdtl.DisplayName, msgdtl.ReadClassName, False, isOtrMsg, False, False, msgdtl) Then
                Else
                    Return False
                End If
            ElseIf srcElement.parentElement IsNot Nothing AndAlso srcElement.parentElement.getAttribute("classname", 0) = "reply" Then
                Return False
            End If
loc2:

            ' Reached after any handled branch, including fall-through cases that set no message
            ' id.
            Return True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return False
    End Function

    Private Shared Function EncodeText(value As String) As String
        ' Names and other text placed in markup are HTML-encoded through this helper.
        Return System.Net.WebUtility.HtmlEncode(value)
    End Function

    Private Function IsOTRMessage(chatForm As ChatMaster, messageID As String) As Object
        ' A message counts as locked only when its bullet 'b_<id>' exists and carries lock_bullet;
        ' any error gives False.
        Try
            If chatForm.webChat.Document.GetElementById("b_" & messageID) IsNot Nothing Then
                Dim className As String = chatForm.webChat.Document.GetElementById("b_" & messageID).GetAttribute("classname")
                If Not String.IsNullOrEmpty(className) AndAlso className.Contains("lock_bullet") Then
                    Return True
                End If
            End If

        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Edits the last message.
    ''' </summary> 
    ''' <returns></returns>
    Public Sub EditLastMessage(xArg As ExtendsChatArgs, chatForm As ChatMaster, element As HtmlElement) Implements IChatView.EditLastMessage
        ' Puts a message back into the send box for editing. Only bodies, filenames, emotion
        ' elements and links directly inside a body are eligible. It marks the element selected,
        ' stores its id in xArg.EditMsgID, turns the stored markup back into editable text, keeps
        ' any quoted reply in xArg.ReplyMessage and switches the send box to edit mode.
        Try
            If element Is Nothing Then Exit Sub
            ' An edit already in progress is cancelled first so only one message is selected.
            If Not xArg.EditMsgID.Equals("") Then chatForm.CancelEditMessage()
            Dim innerHTML As String = element.InnerHtml
            Dim tmpInnerHtml As String
            Dim cn = element.GetAttribute("classname").Trim.ToLower
            ' Removed messages cannot be edited.
            If (element.InnerHtml.Equals("This message has been removed")) Then Return
            ' Cleared so a reply from an earlier edit does not carry over.
            xArg.ReplyMessage = String.Empty
            If cn.Contains("msg_body") OrElse cn = "filename" OrElse cn.StartsWith("emotion") OrElse (element.TagName.Equals("A") AndAlso element.Parent.Parent.GetAttribute("classname").Trim.ToLower = "msg_body") Then

                ' Do not use .innerText because formatting info will be stripped 
                ' (ex: font colors, bold/italic/underline, etc) 
                ''  Mark Message blur
                chatForm.SetChatBlurToBodyClass(xArg, True)
                ' An emotion DIV stands for its parent body, which supplies the content and id.
                If cn.StartsWith("emotion") AndAlso element.TagName = "DIV" Then
                    innerHTML = element.Parent.InnerHtml
                    xArg.EditMsgID = element.Parent.GetAttribute("id")
                    element.Parent.SetAttribute("classname", element.Parent.GetAttribute("classname") & " select-message")
                    tmpInnerHtml = innerHTML
                ElseIf element.TagName.Equals("A") Then
                    innerHTML = element.Parent.Parent.InnerText
                    xArg.EditMsgID = element.Parent.Parent.GetAttribute("id")
                    element.Parent.Parent.SetAttribute("classname", element.Parent.Parent.GetAttribute("classname") & " select-message")
                    tmpInnerHtml = innerHTML
                Else
                    ' The raw HTML is kept for the reply fallback. Markdown source from the first
                    ' PRE is preferred; otherwise rows with links or files and no reply get plain
                    ' text, others inner HTML.
                    tmpInnerHtml = innerHTML
                    Dim str As String = GetFirstPreTagDataMd(element)
                    If Not String.IsNullOrEmpty(str) Then
                        innerHTML = str
                    Else
                        If (innerHTML.ToLower.Contains("</a") OrElse innerHTML.ToLower.Contains("class=""file """)) = True AndAlso (innerHTML.Contains("class=""reply_container""") = False) Then
                            innerHTML = GetFirstPreTagInnerText(element)
                        Else
                            innerHTML = GetFirstPreTagInnerHtml(element)
                        End If
                    End If

                    ' The body's own id becomes the edit target.
                    xArg.EditMsgID = element.GetAttribute("id")

                    element.SetAttribute("classname", element.GetAttribute("classname") & " select-message")
                End If

                ' Cleared first because the text is added with AppendText.
                chatForm.txtSend.Text = String.Empty

                ' Converts the stored markup back to typed text: emoji to symbols, line endings,
                ' PRE tags removed.
                innerHTML = ReplaceHtmlEmojiToSymbol(innerHTML)
                innerHTML = ReplaceEmojiCodeToUniCode(innerHTML)
                innerHTML = ReplaceVblfToVbcrlf(innerHTML)
                innerHTML = innerHTML.Replace(vbCrLf & "<DIV class=emotion>", "<DIV class=emotion>")

                innerHTML = ReplacePREToEmpty(innerHTML)
                ' The reply markup comes from the page script; when it returns nothing it is
                ' parsed from the raw HTML kept earlier.
                xArg.ReplyMessage = chatForm.webChat.Document.InvokeScript("getreplyhtml", New String() {xArg.EditMsgID})
                If String.IsNullOrEmpty(xArg.ReplyMessage) Then xArg.ReplyMessage = StringHelper.GetReplyMessage(tmpInnerHtml)
                ' The reply part is removed from the text, then line breaks, angle-bracket
                ' entities and link tags are turned back into plain text.
                innerHTML = ReplaceReplyMessageToEmpty(innerHTML)
                innerHTML = ReplaceBRamp(innerHTML)
                innerHTML = ReplaceGTamp(innerHTML)
                innerHTML = ReplaceLTamp(innerHTML)
                innerHTML = Pathing.RemoveAnchorTag(innerHTML)
                chatForm.txtSend.AppendText(innerHTML)
                xArg.EditContent = innerHTML
                ' The current colour is saved before the box switches to the edit colour.
                xArg.SendBoxBackColor = chatForm.txtSend.BackColor
                chatForm.ChangeSendBoxBGForEdit(True)
                chatForm.SetSendFocus(False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the message.
    ''' </summary> 
    ''' <returns></returns>
    Public Function DeleteMessage(xArg As ExtendsChatArgs, chatForm As ChatMaster, activeElement As HtmlElement, ByRef messageID As String, ByRef deleteID As String, ByRef deleteInDb As Boolean, Optional ByRef tableName As String = "") As Boolean Implements IChatView.DeleteMessage
        ' Confirms and marks a message as deleted. It returns True after the user confirms,
        ' filling deleteID, messageID and, when a date is found, tableName. The body is replaced
        ' locally only in the cases listed further down, which also set deleteInDb. Any failure is
        ' logged and yields False.
        Try
            ' No element means nothing to delete, so the method returns False.
            If activeElement Is Nothing Then Exit Try

            Dim cn = activeElement.GetAttribute("classname").Trim.ToLower
            ' Check Message Or Name Or FileLink 
            If cn.Contains("msg_body") OrElse cn = "filename" OrElse cn.StartsWith("emotion") OrElse (activeElement.TagName.Equals("A") AndAlso activeElement.Parent.Parent.GetAttribute("classname").Trim.ToLower = "msg_body") Then

                ' Nothing changes unless the user answers Yes.
                If MessageBox.Show(ChangeLanguageForText("Are you sure to remove this message ?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = DialogResult.Yes Then
                    deleteID = activeElement.GetAttribute("id")

                    ' An element without an id falls back to its parent's id.
                    If deleteID.Equals("") Then deleteID = activeElement.Parent.GetAttribute("id")
                    ' The message id is the part after the first underscore. Example: 'c_1234'
                    ' gives '1234'; an id with no underscore fails, which is logged and gives
                    ' False.
                    messageID = deleteID.Split("_"c)(1)
                    Dim bulletElement As HtmlElement = chatForm.webChat.Document.GetElementById(String.Format("b_{0}", messageID))
                    If (bulletElement IsNot Nothing) Then
                        ' The bullet switches to the edit style with the 'delete' image.
                        bulletElement.SetAttribute("className", "bullet edit_bullet")
                        bulletElement.GetElementsByTagName("img")(0).SetAttribute("className", "delete")
                    End If
                    ' Deleting the message being edited cancels that edit.
                    If xArg.EditMsgID.Equals(deleteID) Then
                        chatForm.CancelEditMessage()
                    End If
                    Dim delElement As HtmlElement = chatForm.webChat.Document.GetElementById(deleteID)
                    If (delElement IsNot Nothing) Then
                        ' The log table comes from the date found in the message markup.
                        Dim msgDate As String = GetMessageDate(delElement.OuterHtml)
                        If Not String.IsNullOrEmpty(msgDate) Then
                            tableName = OMLOGDB.CTableName(ToDateTime(msgDate))
                        End If
                    End If
                    If delElement IsNot Nothing Then
                        ' The body is replaced locally and deleteInDb is set when the server is
                        ' older than 1.9.40, logs are not kept on the server, the chat is secure
                        ' or the client is a peer.
                        If Not Is_Above_1_9_40_Server() OrElse Not SAVE_LOG_ON_SERVER OrElse chatForm.IsSecureChat(xArg) OrElse ExClient.Client().IsPeerClient Then
                            delElement.InnerText = ("This message has been removed")
                            delElement.Style = GetDeleteMessageInlineStyle()
                            deleteInDb = True
                        End If
                    End If
                    ' True after confirmation even when only the bullet changed.
                    Return True
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Determines whether [is match CSS] [the specified CSS name].
    ''' </summary> 
    ''' <returns></returns>
    Public Function IsMatchCss(cssName As String) As Boolean Implements IChatView.IsMatchCss
        Try
            ' A null name throws, which is swallowed, so the result is False.
            Return cssName.Contains("msg_body")
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Gets the last message element.
    ''' </summary> 
    ''' <returns></returns>
    Public Function GetLastMessageElement(chatForm As ChatMaster, xArg As ExtendsChatArgs) As HtmlElement Implements IChatView.GetLastMessageElement
        Dim element As HtmlElement = Nothing
        Try

            ' The last message is the second-to-last div. A status div steps back one more and a
            ' group-leave notice four more; a retry div is returned as it is. Example: with 10
            ' divs, index 8 becomes index 7 for 'status' or 5 for 'msg_leftgc'.
            Dim iCount As Int16 = ICHAT_TABS.GetDivCount(chatForm, xArg)
            element = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, iCount - 2)
            If (element Is Nothing) Then Exit Try
            Dim cn = element.GetAttribute("classname").Trim.ToLower
            Select Case cn.ToLower
                Case "retryfile"
                    Exit Try
                Case "status"
                    element = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, iCount - 3)
                Case "msg_leftgc"
                    element = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, iCount - 5)
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return element
    End Function

    ''' <summary>
    ''' Gets the reply message color.
    ''' </summary> 
    ''' <returns></returns>
    Public Function GetReplyMessageColor(Optional wantThemeColor As Boolean = True) As ReplyMessageColorArguments Implements IChatView.GetReplyMessageColor
        Try
            ' Without the theme colours the function returns Nothing.
            If Not wantThemeColor Then Exit Try
            ' Background from the reply colour, name and text in the foreground colour.
            Return New ReplyMessageColorArguments() With {.BgColor = FromColor(REPLY_BG_COLOR), .DisplayNameColor = FromColor(FORE_COLOR), .MessageColor = FromColor(FORE_COLOR)}

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Gets the forward message color.
    ''' </summary> 
    ''' <returns></returns>
    Public Function GetForwardMessageColor(Optional wantThemeColor As Boolean = True) As ReplyMessageColorArguments Implements IChatView.GetForwardMessageColor
        Try
            ' Without the theme colours the function returns Nothing; otherwise only background
            ' and text colours are set.
            If Not wantThemeColor Then Exit Try
            Return New ReplyMessageColorArguments() With {.BgColor = FromColor(REPLY_BG_COLOR), .MessageColor = FromColor(FORE_COLOR)}

        Catch ex As Exception
        End Try

    End Function

    Public Function GetFileDescriptionHtml(description As String) As String Implements IChatView.GetFileDescriptionHtml
        Dim html As String = String.Empty
        Try
            ' An empty description gives an empty string. Otherwise the text is prepared for
            ' display, angle-bracket entities are restored, highlight spans are removed and the
            ' result is wrapped in a PRE inside 'file-description', the class the menus look for.
            If Not String.IsNullOrEmpty(description) Then
                description = ReplaceMessageForDisplay(description)
                description = ReplaceLTamp(description)
                description = ReplaceGTamp(description)
                description = RemoveHighlightSpanTag(description)
                html = String.Format("<div class='file-description'><pre>{0}</pre></div>", description)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return html

    End Function

    Public Function GetUserProfileHtml(U As LUser, displayName As String) As String Implements IChatView.GetUserProfileHtml
        Try
            ' The avatar is requested at 'middle' size; a failure is logged and yields Nothing.
            Return String.Format("<div class='uphoto'>{0}</div>", HtmlHelper.GetUserImage(U, "middle", "", displayName, True))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Function GetBulletNewClassName(ByVal className As String, ByVal isGroupChat As Boolean) As String Implements IChatView.GetBulletNewClassName
        Try
            ' Class names are returned unchanged in this view.
            Return className
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Function GetViewLogDateHeaderBox(dt As Date) As String Implements IChatView.GetViewLogDateHeaderBox
        ' Both the orange date line and the box use dd/MM/yyyy, where '/' is the culture's date
        ' separator. DateDiff 0 gives Today, 1 Yesterday, any other value the day number over the
        ' month text.
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0 'Today
                Return "<div class='sep'></div><div class=""logdateorange"">" & dt.ToString("dd/MM/yyyy") & "</div><div class=""logdate""><div class=""todaylogdateheader""><div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div></div></div>"
            Case 1 'Yesterday
                Return "<div class='sep'></div><div class=""logdateorange"">" & dt.ToString("dd/MM/yyyy") & "</div><div class=""logdate""><div class=""logdateheader""><div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div></div></div>"
        End Select

        Return "<div class='sep'></div><div class=""logdateorange"">" & dt.ToString("dd/MM/yyyy") & "</div><div class=""logdate""><div class=""logdateheader""><div class=""datebox""><span class=""datefont"">" & dt.ToString("dd") & "<br></span><span class=""monthfont"">" & ToDateHeaderFormat(dt) & "</span></div></div></div>"
    End Function

    Public Function GetViewLogSearchDateHeaderBox(dt As Date) As String Implements IChatView.GetViewLogSearchDateHeaderBox
        ' The same three cases as the view-log header, returning only the box for search results.
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0 'Today
                Return "<div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div>"

            Case 1 'Yesterday
                Return "<div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div>"
        End Select

        Return "<div class=""datebox""><span class=""datefont"">" & dt.ToString("dd") & "<br></span><span class=""monthfont"">" & ToDateHeaderFormat(dt) & "</span></div>"
    End Function

    Public Function GetViewFileLogHtml(chatKey As String, createdTime As Date, filename As String, filepath As String, filemode As String, fromname As String, filehash As String, Optional isGroupFile As Boolean = False, Optional imageWidth As Long = 0, Optional imageHeight As Long = 0, Optional userID As Long = 0, Optional fileType As String = "", Optional messageID As String = "", Optional fileID As String = "", Optional parentKey As String = "", Optional errorMessage As String = "") As String Implements IChatView.GetViewFileLogHtml
        ' View-log version of the file row, with no pending transfers: a 'pending' mode is shown
        ' as 'Failed'. Links call OpenReceivedFile or ViewLogDownloadFile, and the name is used as
        ' alt text. Exceptions are logged and yield Nothing.
        Dim sbViewFileLog As New System.Text.StringBuilder
        OM.Common.HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")
        Dim client_img As String
        Dim seqPath As String = String.Empty
        ' Images are detected by extension; audio is only tested for non-images.
        Dim seqLogImg As Boolean = ImageHandler.IsValidImageExtension(filepath)
        Dim maxWidth As Integer = IMAGE_MAX_SIZE
        Dim maxHeight As Integer = IMAGE_MAX_SIZE
        Dim filenameonly As String = System.IO.Path.GetFileName(filename)
        If String.IsNullOrEmpty(filenameonly) AndAlso Not String.IsNullOrEmpty(filepath) Then filenameonly = System.IO.Path.GetFileName(filepath)
        Dim isVideo As Boolean
        Dim isOpen As Boolean = True
        Dim isLargerFileSize As Boolean

        Try
            If Not seqLogImg Then isVideo = ImageHandler.IsAudioFile(filepath)

            ' An empty path falls back to the file name; only rooted paths become file URIs for
            ' links and the image src.
            If String.IsNullOrEmpty(filepath) Then
                filepath = filename
            ElseIf IO.Path.IsPathRooted(filepath) Then
                seqPath = New Uri(filepath, True).AbsoluteUri
                client_img = New Uri(filepath, True).AbsoluteUri
            End If

            Dim txtsize As SizeF = GetTextSize(filenameonly)
            ' Measured before encoding, then encoded once for every layout below.
            filenameonly = EncodeText(filenameonly)

            ' Apostrophes are escaped as in GetFileLogHtml so the single-quoted script arguments
            ' stay intact.
            If seqPath.Contains("'") OrElse seqPath.Contains("%E2%80%99") OrElse seqPath.Contains("’") Then
                client_img = Func.ConvertCharacterToHTML(client_img)
                seqPath = seqPath.Replace("'", "\'")
                seqPath = seqPath.Replace("’", "&#8217;")
                seqPath = seqPath.Replace("%E2%80%99", "&#8217;")
            End If

            ' Stored dimensions are used when both are positive; otherwise GetAvgSize reads the
            ' file.
            If seqLogImg Then
                If imageWidth > 0 AndAlso imageHeight > 0 Then
                    ImageHelper.GetAvgSize(imageWidth, imageHeight, maxWidth, maxHeight)
                Else
                    ImageHelper.GetAvgSize(filepath, maxWidth, maxHeight)
                End If
            End If

            'Checking for file Extension image
            Dim extentionImage As String = ImageHandler.GetExtensionImgString(filepath)
            Dim extensionImgFileName As String = System.IO.Path.GetFileName(extentionImage)
            ' A missing file turns off preview, audio and Open links; the path is tested as given,
            ' without undoing entities.
            If File.Exists(filepath) = False Then
                seqLogImg = False
                isOpen = False
                isVideo = False
            End If
            filemode = filemode.ToLower
            Select Case filemode
                ' Sent or offline file: preview, audio or icon, then a Download link when the file
                ' is missing and files are kept on the server.
                Case "file sent", "offline"
                    sbViewFileLog.AppendFormat("<div id='{0}' class='file_container {3}' onmouseover='showfilename(this)' onmouseout='hidefilename(this)' {1} {2}>", filehash, GetUnArg(fromname), GetTmArg(createdTime), IIf(seqLogImg OrElse isVideo, "s_file_container", "")).Append(vbCrLf)
                    If seqLogImg Then
                        sbViewFileLog.Append("<div class='small_file' style='display:inline;'><img src=""" & client_img & """ onerror=""javascript:errorimage(this, '" & extensionImgFileName & "')"" alt=""" & filenameonly & """ width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenReceivedFile('" & seqPath & "')"" />").Append("</div>")
                    ElseIf isVideo Then
                        sbViewFileLog.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(client_img))
                        sbViewFileLog.Append("</div>")
                    Else
                        sbViewFileLog.Append("<div class='file_format'><img src=""" & extentionImage & """ alt=""" & filenameonly & """ onclick=""window.external.OpenReceivedFile('" & seqPath & "')"" /></div>")
                    End If
                    If seqLogImg OrElse isVideo Then sbViewFileLog.Append("<div class='s_file_block_size'>")
                    sbViewFileLog.AppendFormat("<div class='filename' style='{0}'>", IIf(seqLogImg OrElse isVideo, "display:none;", "")).Append(filenameonly).Append(vbCrLf)
                    sbViewFileLog.Append("</div>").Append(vbCrLf)
                    If seqLogImg OrElse isVideo Then sbViewFileLog.Append("</div>")
                    If Not isOpen AndAlso SAVE_FILE_ON_SERVER Then
                        sbViewFileLog.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                        sbViewFileLog.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ViewLogDownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & filehash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(filename)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromname)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & Func.ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                        sbViewFileLog.Append("<div class='status'></div>")
                        sbViewFileLog.Append("</div>").Append(vbCrLf)
                    End If
                    sbViewFileLog.Append("</div>")
                ' Failure modes, with 'pending' among them: status text mapped as in
                ' GetFileLogHtml, 'pending' reading 'Failed'.
                Case "cancelled sent", "timeout", "failed", "nodevices", "larger file size", "cancelled received", "pending"
                    sbViewFileLog.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", filehash, GetUnArg(fromname), GetTmArg(createdTime)).Append(vbCrLf)

                    If seqLogImg Then
                        sbViewFileLog.Append("<div class='small_file' style='display:inline;'><img src=""" & client_img & """ onerror=""javascript:errorimage(this, '" & extensionImgFileName & "')"" alt=""" & filenameonly & """ width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenReceivedFile('" & seqPath & "')"" />").Append("</div>")
                    Else
                        sbViewFileLog.Append("<div class='file_format'><img src=""" & extentionImage & """ alt=""" & filenameonly & """ onclick=""window.external.OpenReceivedFile('" & seqPath & "')"" /></div>")
                    End If

                    Dim message As String
                    Dim cssClass As String = String.Empty
                    Select Case filemode
                        Case "timeout"
                            message = "Timeout"
                        Case "nodevices"
                            If Not String.IsNullOrEmpty(errorMessage) Then
                                message = errorMessage
                                cssClass = " status-alert"
                            Else
                                message = "No Device Found"
                            End If
                        Case "larger file size"
                            isLargerFileSize = True
                            If Not String.IsNullOrEmpty(errorMessage) Then
                                message = errorMessage
                            Else
                                message = "Denied: Larger File Size"
                            End If
                            cssClass = " status-alert"
                        Case "failed", "pending"
                            message = "Failed"
                        Case Else
                            message = "Cancelled"
                    End Select

                    sbViewFileLog.Append("<div class='filename'>").Append(filenameonly)
                    sbViewFileLog.AppendFormat("<div class='status{1}'>{0}</div>", Func.ChangeLanguageForText(message), cssClass)
                    sbViewFileLog.Append("</div>").Append(vbCrLf)
                    ' Only 'R' rows offer Download, and not for refused oversized files.
                    If fileType = "R" Then
                        If Not isLargerFileSize Then
                            sbViewFileLog.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>")
                            sbViewFileLog.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ViewLogDownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & filehash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(filename)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromname)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & Func.ChangeLanguageForText("Download") & "</span>")
                            sbViewFileLog.Append("</div>").Append(vbCrLf)
                        End If
                    End If
                    sbViewFileLog.Append("</div>")
                ' Received file: Open, Open Folder and Move when the file exists, otherwise
                ' Download.
                Case "file received"

                    sbViewFileLog.AppendFormat("<div id='{0}' class='file_container {3}' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", filehash, GetUnArg(fromname), GetTmArg(createdTime), IIf(seqLogImg OrElse isVideo, "r_file_container", "")).Append(vbCrLf)
                    If seqLogImg Then
                        sbViewFileLog.Append("<div class='small_file' style='display:inline;'><img src=""" & client_img & """ onerror=""javascript:errorimage(this, '" & extensionImgFileName & "')"" alt=""" & filenameonly & """ width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenReceivedFile('" & seqPath & "')"" />").Append("</div>")
                    ElseIf isVideo Then
                        sbViewFileLog.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(client_img))
                        sbViewFileLog.Append("</div>")
                    Else
                        sbViewFileLog.Append("<div class='file_format'><img src=""" & extentionImage & """ alt=""" & filenameonly & """ onclick=""window.external.OpenReceivedFile('" & seqPath & "')"" /></div>")
                    End If

                    Dim blockSize As String = String.Empty
                    If Not seqLogImg Then
                    End If
                    sbViewFileLog.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(seqLogImg, "r_file_block_size", ""), blockSize)

                    sbViewFileLog.AppendFormat("<div class='filename' style='{0}'>", IIf(seqLogImg OrElse isVideo, "display:none;", "")).Append(filenameonly).Append("</div><br />")
                    If isOpen Then
                        sbViewFileLog.AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0}'>", IIf(seqLogImg OrElse isVideo, "", "display:block;"))

                        sbViewFileLog.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenReceivedFile('" & seqPath & "')"">" & Func.ChangeLanguageForText("Open") & "</span>")
                        sbViewFileLog.Append("<span class='fsep'>.</span>")
                        sbViewFileLog.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & seqPath & "')"">" & Func.ChangeLanguageForText("Open Folder") & "</span>")
                        sbViewFileLog.Append("<span class='fsep'>.</span>")
                        sbViewFileLog.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & seqPath & "')"">" & Func.ChangeLanguageForText("Move") & "</span>")
                        sbViewFileLog.Append("</div>")
                    Else
                        sbViewFileLog.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                        sbViewFileLog.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ViewLogDownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & filehash & "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(filename)) + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromname)) + "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & Func.ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                        sbViewFileLog.Append("<div class='status'></div>")
                        sbViewFileLog.Append("</div>").Append(vbCrLf)
                    End If
                    sbViewFileLog.Append("</div>")
                    sbViewFileLog.Append("</div>")

            End Select
            Return sbViewFileLog.ToString()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Function GetViewLogAnnouncementDisplayname(bgID As String, bgColor As String, fromName As String, dt As Date, type As String) As String Implements IChatView.GetViewLogAnnouncementDisplayname
        Dim annType As String
        ' 'R' labels the announcement as received ('From'); any other type as sent ('To').
        If type.Equals("R") Then
            annType = "   Announcement From: "
        Else
            annType = "   Announcement To: "
        End If
        ' Announcement icon, label, encoded name and full time inside a div carrying bgID and the
        ' colour class.
        Return "<div id=""" & bgID & """ class='" & bgColor & "'>" & "<div class='bottom_8_sep'></div><span  class=""logfromnamea"">" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.ann3, "ac6.png", "", "bottom", "", True) & annType & EncodeText(fromName) & "</span> <span class=""msg_timeannounce"">" & ToFullDateTimeFormat(dt) & "</span></div><br />"
    End Function

    Public Function GetViewLogMailDisplayname(bgID As String, fromName As String, dt As Date, Optional ccName As String = "", Optional type As String = "") As String Implements IChatView.GetViewLogMailDisplayname
        Dim mailType As String
        ' 'R' gives 'Mail From', anything else 'Mail To'; a CC line is added only when ccName is
        ' given.
        If type = "R" Then
            mailType = "   Mail From: "
        Else
            mailType = "   Mail To: "
        End If
        Return "<div id=""" & bgID & """>" & "<div class='bottom_8_sep'></div><span  class=""logfromnamea"">" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.emaill, "ac3.png", "", "bottom", "", True) & mailType & EncodeText(fromName) & "</span> <span class=""msg_timeannounce"">" & ToFullDateTimeFormat(dt) & "</span>" & CStr(IIf(Not String.IsNullOrEmpty(ccName), "<div  class=""logfromname"">" & "   Mail CC: " & EncodeText(ccName) & "</div>", "")) & "</div><br />"
    End Function

    Public Function GetViewlogDisplaynameHTML(bgID As String, userID As Long, displayName As String) As String Implements IChatView.GetViewlogDisplaynameHTML

        ' Avatar at 'middle' size followed by the encoded name.
        Return "<br /><div id=""" & bgID & """>" & "<div  class=""logfromname "">" & HtmlHelper.GetUserImage(UserCollection.GetUser(userID), "middle", "", "", False) & "   " & EncodeText(displayName) & "</div></div><div class='sep'></div>"
    End Function

    Public Function GetViewLogAnnouncement(bgID As String, readImg As String, messageID As String, content As String, Optional attachedFiles As String = "") As String Implements IChatView.GetViewLogAnnouncement
        ' The attachment line, when present, uses the same bgID as the announcement body.
        Return CStr(IIf(Not String.IsNullOrEmpty(attachedFiles), "<div id=""" & bgID & """ draggable=""false"" class=""single_inline fileattched"">" & " Files Attached : " & attachedFiles & "</div>", "")) & "<div id=""" & bgID & """><span id=""c_" & messageID & """ class=""bullet"">" & readImg & "</span><span draggable=""false"" class=""msg_body"" id='c_" & messageID & "' >" & content & "</span><br /><br></div>"
    End Function

    Public Function GetViewLogMail(bgID As String, subject As String, readImg As String, messageID As String, content As String, Optional attachedFiles As String = "") As String Implements IChatView.GetViewLogMail
        ' Subject line, optional attachments line, then bullet and body 'c_<id>'.
        Return "<div id=""" & bgID & """>" & "<div id=""" & bgID & """ draggable=""false"" class=""msg_body""> Subject : " & subject & "</div><br />" & CStr(IIf(Not String.IsNullOrEmpty(attachedFiles), "<div id=""" & bgID & """ class=""msg_body""> Files Attached: " & attachedFiles & "</div><br />", "")) & "<span class=""bullet"">" & readImg & "</span><span draggable=""false""  class=""msg_body"" id='c_" & messageID & "' >" & content & "</span><br /><br></div>"
    End Function

    Public Function GetViewLogVoice(bgID As String, content As String, dt As Date) As String Implements IChatView.GetViewLogVoice
        ' Same call-entry markup as the live chat, wrapped in a div with bgID.
        Return "<div id=""" & bgID & """ class=""msg_alertstatus_main""><div class='radius_box'>" & GetCallImage(content) & "<span class=""msg_alertstatus"">" & content & "</span></div><div id=""newmsg""  class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(dt) & "</div></div><div class='sep'></div>"
    End Function

    Public Function GetViewLogMessage(bgID As String, userID As Long, sameUser As Boolean, fromName As String, dt As Date, fileSep As String, editbullet As String, fileBullet As String, readImg As String, messageID As String, content As String, replyMessage As String, forwardMessage As String, isstarredmsg As Boolean, Optional fileDescription As String = "", Optional userColor As String = "", Optional type As String = "", Optional reactedUsers As String = "", Optional replyMessageID As String = "") As String Implements IChatView.GetViewLogMessage
        Dim starstr As String = String.Empty
        ' The sender's class depends on whether the row belongs to the current user, judged from
        ' name and type.
        Dim isOwnMessage As Boolean = BrowserHelper.IsCurrentUser(fromName, type)
        If isstarredmsg Then
            ' Starred messages in a continuing sender block get the starred-s class.
            starstr = GetStarredMessage(messageID, CStr(IIf(sameUser, "starred-s", "")))
        End If
        Dim reactedEmojiHtml As String = String.Empty
        Dim extraMsgHtml As String = String.Empty
        ' The important icon and the CSS suffix both key off replyMessageID.
        content = HtmlHelper.InjectImportantIcon(content, replyMessageID)
        ' The header appears only at the start of a sender block; the bullet gets the time and
        ' sender so own rows can show seen users.
        Return "<div id='" & bgID & "'>" & CStr(IIf(sameUser = False, "<span class='" & CStr(IIf(isOwnMessage, "currentusernickname", "nickname")) & "' dt='" & dt.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "'> " & EncodeText(fromName) & " </span><span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(dt) & "</span><div class='sep'></div>", "")) & fileSep & GetBulletMessage(messageID, readImg, editbullet & fileBullet, , , dt, , fromName) & "<div draggable='false' class='msg_body" & HtmlHelper.GetImportantCss(replyMessageID) & "' id='c_" & messageID & "' " & GetTmArg(dt) & GetUnArg(fromName) & " >" & replyMessage & content & forwardMessage & GetFileDescriptionHtml(fileDescription) & reactedEmojiHtml & "</div>" & starstr & extraMsgHtml & "</div><div class='sep'></div>"
    End Function

    ''' <summary>
    ''' Gets the view log group chat display name.
    ''' </summary> 
    ''' <returns></returns>
    Public Function GetViewlogGroupchatDisplayname(bgID As String, logo As String, users As String) As String Implements IChatView.GetViewlogGroupchatDisplayname
        ' Logo and user list inside a div with bgID.
        Return "<div id=""" & bgID & """>" & "<div  class=""logfromName"">" & logo & "   " & users & "</div></div><br />"
    End Function

    Public Function GetViewlogGroupchatRightSideMessage(bgID As String, content As String, fromName As String, dt As Date) As String Implements IChatView.GetViewlogGroupchatRightSideMessage
        ' Right-side notices reuse the shared helper, passing whether the text is a task message.
        Return GetRightSideHtml(content, IsTaskMsg(content), dt, fromName, bgID)
    End Function

    Public Function GetViewLogGroupchatMessage(bgID As String, gChatKey As String, sameUser As Boolean, fromname As String, dt As Date, Gcolor As Hashtable, editbullet As String, fileBullet As String, readImg As String, messageID As String, content As String, replyMessage As String, forwardMessage As String, isstarredmsg As Boolean, Optional fileDescription As String = "", Optional isChatRoom As Boolean = False, Optional chatKey As String = "", Optional reactedUsers As String = "", Optional replyMessageID As String = "") As String Implements IChatView.GetViewLogGroupchatMessage

        ' Starred messages in a continuing sender block get the starred-s class.
        Dim starstr As String = String.Empty
        If isstarredmsg Then
            starstr = GetStarredMessage(messageID, CStr(IIf(sameUser, "starred-s", "")))
        End If
        Dim reactedEmojiHtml As String = String.Empty
        Dim extraMsgHtml As String = String.Empty
        content = HtmlHelper.InjectImportantIcon(content, replyMessageID)
        ' Colour comes from the Gcolor table; a Hashtable returns Nothing for a missing name,
        ' leaving an empty colour value.
        Return "<div id='" & bgID & "'>" & CStr(IIf(sameUser = False, "<span class=""nickname"" dt='" & dt.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' style='color:" & Gcolor(fromname) & "' >" & EncodeText(fromname) & " </span><span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(dt) & "</span><div class='sep'></div>", "")) & GetBulletMessage(messageID, readImg, editbullet & fileBullet, , isChatRoom, dt, chatKey, fromname) & "<div class='msg_body" & HtmlHelper.GetImportantCss(replyMessageID) & "' id='c_" & messageID & "' " & GetTmArg(dt) & GetUnArg(fromname) & " >" & replyMessage & content & forwardMessage & GetFileDescriptionHtml(fileDescription) & reactedEmojiHtml & "</div>" & starstr & extraMsgHtml & "</div> "
    End Function

    Public Function GetWebTabCSS() As String Implements IChatView.GetWebTabCSS
        ' The tab styles come from the compact tab sheet.
        Return ICHAT_TABS.GetCompactViewWebTabCSS()
    End Function

    Public Function FormatCopyMessage(htmlMsg As String, txtMsg As String) As String Implements IChatView.FormatCopyMessage
        ' Turns copied chat HTML into plain text. Without row separators or a name span it only
        ' strips tags (when tags exist) or keeps txtMsg. Otherwise each separated part gives its
        ' PRE text, name and time. A part with only a name stores it for the next part with text,
        ' so the header is written once per block. Example: parts [name+time, text1, text2] give
        ' 'name  time', 'text1', 'text2' on separate lines.
        Try
            ' Split on the separator markup as the browser returns it, with upper-case tag names.
            Dim sep As String = "<DIV class=""sep""></DIV>"
            Dim sp As String() = Split(htmlMsg, sep)
            Dim regexMsg As String = "<pre([\S\s]*?)>(?<msg>([\S\s]*?))<\/pre>"
            Dim regexName As String = "<span\s*class=""?(currentusernickname|nickname)""?.*?([\S\s]*?)>(?<name>([\S\s]*?))<\/span>"
            If sp.Count() < 2 AndAlso Not RegexHelper.RegexMatch(regexName, htmlMsg) Then
                If (RegexHelper.CheckForHTMLTag(htmlMsg)) Then
                    ' Tags other than images are removed, emoji images become symbols, then
                    ' angle-bracket and line-break entities are restored.
                    txtMsg = ReplaceBRamp(ReplaceLTamp(ReplaceGTamp(ReplaceEmojiCodeToUniCode(RemoveImgTag(ReplaceHtmlEmojiToSymbol(RemoveAllExceptImgTag(htmlMsg)))))))
                End If
                Exit Try
            End If

            Dim copyMessage As New StringBuilder()
            Dim regexTime As String = "<span\s*class=""?msg_time""?.*?([\S\s]*?)>(?<time>([\S\s]*?))<\/span>"
            Dim oldName As String
            Dim oldTm As String

            Dim message As String
            Dim userName As String
            Dim tm As String
            For Each element As String In sp
                message = String.Empty
                userName = String.Empty
                tm = String.Empty

                message = GetRegexValue(element, regexMsg, "msg")
                userName = GetRegexValue(element, regexName, "name")
                tm = ReplaceVBCRLF(GetRegexValue(element, regexTime, "time"))
                If Not String.IsNullOrEmpty(message) Then message = StringHelper.ConvertHtmlToText(message)
                If Not String.IsNullOrEmpty(message) Then
                    ' Text without its own name takes the stored name and time from an earlier
                    ' part.
                    If String.IsNullOrEmpty(userName) Then
                        userName = oldName
                        tm = oldTm
                    End If
                    If Not String.IsNullOrEmpty(userName) Then
                        userName = userName.Trim().Replace(vbCrLf, "")
                        tm = tm.Trim().Replace(vbCrLf, "")
                        If copyMessage.Length > 0 Then copyMessage.Append(vbCrLf)
                        copyMessage.AppendFormat("{0}  {1}", userName, tm).Append(vbCrLf)

                    End If
                    copyMessage.Append(message).Append(vbCrLf)
                    ' The stored name is used once and then cleared.
                    oldName = String.Empty
                    oldTm = String.Empty
                ElseIf Not String.IsNullOrEmpty(userName) Then
                    oldName = userName
                    oldTm = tm
                End If

            Next
            If copyMessage.Length > 0 Then
                ' Removes the final CRLF pair added after the last message.
                copyMessage.Remove(copyMessage.Length - 2, 2)
                txtMsg = copyMessage.ToString()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ' Trimmed whether it came from the copy or from the caller.
        If txtMsg IsNot Nothing Then txtMsg = txtMsg.Trim
        Return txtMsg
    End Function

    Public Function FormatCopySelectedMessages(chatForm As ChatMaster, aMessageIDs() As String) As String Implements IChatView.FormatCopySelectedMessages
        ' Builds copy text for selected messages in the given order, reading name and time from
        ' each body's un and tm attributes. Consecutive messages with the same name and time share
        ' one header. A missing element makes the lookup fail, which is logged and yields Nothing.
        Try

            Dim copyMessage As New StringBuilder()
            Dim regexMsg As String = "<pre([\S\s]*?)>(?<msg>([\S\s]*?))<\/pre>"
            Dim message As String
            Dim userName As String
            Dim tm As String
            Dim oldName As String = Nothing
            Dim currentName As String
            Dim oldTm As String = Nothing
            Dim sbDefault As System.Windows.Forms.HtmlElement
            Dim selectMsgArg As SelectMessageArg
            For Each messageID As String In aMessageIDs
                sbDefault = chatForm.webChat.Document.GetElementById(String.Format("c_{0}", messageID))
                Dim html As String = sbDefault.InnerHtml
                message = String.Empty
                userName = String.Empty
                tm = String.Empty

                message = GetRegexValue(html, regexMsg, "msg")
                userName = sbDefault.GetAttribute("un")

                tm = ToFullDateTimeFormat(ToDateTime(sbDefault.GetAttribute("tm")))
                currentName = userName
                Dim currentTm As String = tm
                ' The header is left out when both name and time equal those of the last message
                ' written.
                If currentName = oldName AndAlso currentTm = oldTm Then
                    userName = String.Empty
                    tm = String.Empty
                End If
                ' Bodies without PRE text (files and similar) take their text from the form: file
                ' name plus description for files, content otherwise.
                If String.IsNullOrEmpty(message) Then
                    selectMsgArg = chatForm.GetSelectMessageDetails(sbDefault, False)
                    If selectMsgArg IsNot Nothing Then
                        If selectMsgArg.IsFile Then
                            message = System.IO.Path.GetFileName(selectMsgArg.Content)
                            If Not String.IsNullOrEmpty(selectMsgArg.FileDescription) Then
                                message = message & vbCrLf & selectMsgArg.FileDescription
                            End If
                        Else
                            message = selectMsgArg.Content
                        End If
                    End If
                End If
                If Not String.IsNullOrEmpty(message) Then
                    message = StringHelper.ConvertHtmlToText(message)
                    If Not String.IsNullOrEmpty(userName) Then
                        If copyMessage.Length > 0 Then copyMessage.Append(vbCrLf)
                        copyMessage.AppendFormat("{0}  {1}", userName, tm).Append(vbCrLf)
                    End If
                    copyMessage.Append(message).Append(vbCrLf)
                    ' Only messages that produced text update the last name and time.
                    oldName = currentName
                    oldTm = currentTm
                End If

            Next
            If copyMessage.Length > 0 Then
                ' Removes the final CRLF pair.
                copyMessage.Remove(copyMessage.Length - 2, 2)

            End If
            Return copyMessage.ToString()
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return Nothing
    End Function

    Public Function GetDeleteMessageInlineStyle() As String Implements IChatView.GetDeleteMessageInlineStyle
        ' Inline style given to a body replaced by the removed-message text.
        Return "color: grey;font-size:8pt;font-family: segoe ui;"
    End Function

    Public Function GetThemeCSS() As String Implements IChatView.GetThemeCSS
        ' Builds the theme CSS as text nodes of one XElement; CDATA sections are added as text, so
        ' Value joins them with the colour values in order. Example: border-left '3px solid ',
        ' then the reply left colour, then ';'.
        Dim xElem As New XElement("css")
        xElem.Add(<![CDATA[
.reply {
border-left:3px solid ]]>)
        xElem.Add(FromColor(REPLY_LEFT_COLOR))
        xElem.Add(<![CDATA[;
background-color:]]>)
        xElem.Add(FromColor(REPLY_BG_COLOR))
        xElem.Add(<![CDATA[;
}
.forward{
border-left: 3px solid ]]>)
        xElem.Add(FromColor(FORWARD_LEFT_COLOR))
        xElem.Add(<![CDATA[;
}
body.dark-theme .select-message,
body.dark-theme .message-selector,
body.dark-theme[class*="bcolor"] .my-message.select-message,
body.dark-theme[class*="bcolor"] .other-message.message-selector {
box-shadow: 0 0 0 3px #38bdf8 !important;
}
body.dark-theme .select-message:after,
body.dark-theme .message-selector:after{
box-shadow:0 0 0 2px #1a1a1f;
}
                        ]]>)
        Return xElem.Value

    End Function

End Class
