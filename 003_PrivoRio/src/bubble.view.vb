' Builds the HTML for a bubble-style chat view and deletes messages from the page shown in a
' WebBrowser control. GetMessageHTML puts a whole message together from smaller builders:
' GetBubbleBulletMessage for the delivery bullet, GetAckBubbleBulletMessage with GetAckUserHtml
' for acknowledgement status and its popover, and GetAckButton. Each fragment carries a
' messageID-based id with a fixed prefix (c_, be_, b_, a_, au_, ab_), and page script functions
' receive the same id. DeleteMessage reads the id back, takes the part after the underscore, and
' can rewrite the message element in place.
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports OM.Chat.HtmlRes.Helper

Partial Public Class BubbleChatView
    Implements IChatView

    Function DeleteMessage(xArg As ExtendsChatArgs, chatForm As ChatMaster, activeElement As HtmlElement, ByRef messageID As String, ByRef deleteID As String, ByRef deleteInDb As Boolean, Optional ByRef tableName As String = "") As Boolean Implements IChatView.DeleteMessage
        Try
            If activeElement Is Nothing Then Return False
            ' The class name is lowercased so every comparison below ignores case. HtmlElement
            ' exposes the class attribute under the name "classname".
            Dim cName As String = activeElement.GetAttribute("classname").ToLower
            ' Deletion is offered only for these targets: a bubble class accepted by
            ' ClassContains, a file name, an "emotion…" element, or a link whose grandparent is a
            ' bubble, so clicking a link inside a message still counts.
            If ClassContains(cName) OrElse cName = "filename" OrElse cName.StartsWith("emotion") OrElse (activeElement.TagName.Equals("A") AndAlso ClassContains(activeElement.Parent.Parent.GetAttribute("classname").ToLower)) Then

                Dim msg As String = ChangeLanguageForText("Are you sure to remove this message ?")
                ' Nothing changes unless the user answers Yes. Answering No falls through to the
                ' final Return False.
                If MessageBox.Show(msg, PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                    deleteID = activeElement.GetAttribute("id")
                    ' A clicked child without its own id falls back to the id of its parent
                    ' bubble.
                    If deleteID.Equals("") Then deleteID = activeElement.Parent.GetAttribute("id")
                    ' The id must look like "prefix_messageID": "c_1234" gives "1234". An id
                    ' without an underscore throws, and the Catch returns False.
                    messageID = deleteID.Split("_"c)(1)
                    ' If the message being deleted is the one open for editing, editing is
                    ' cancelled so it cannot save into a removed message.
                    If xArg.EditMsgID.Equals(deleteID) Then chatForm.CancelEditMessage()
                    Dim ele As HtmlElement = chatForm.webChat.Document.GetElementById(deleteID)
                    Dim dt As String
                    If ele IsNot Nothing Then
                        ' The message date decides the log table name. tableName is ByRef, so the
                        ' caller receives it. It keeps its incoming value when no date is found.
                        dt = StringHelper.GetMessageDate(ele.OuterHtml)
                        If Not String.IsNullOrEmpty(dt) Then
                            tableName = OMLOGDB.CTableName(dt.ToDateTime)
                        End If
                    End If

                    If ele IsNot Nothing Then
                        ' The page is rewritten locally only in this case. Otherwise deleteInDb
                        ' keeps whatever value the caller passed in.
                        If Not Is_Above_1_9_40_Server() OrElse Not SAVE_LOG_ON_SERVER OrElse chatForm.IsSecureChat(xArg) OrElse Client().IsPeerClient Then
                            Dim name As String = StringHelper.GetNameHtml(ele.InnerHtml)
                            ' If the bubble holds no date, the current time stamps the new bullet.
                            If String.IsNullOrEmpty(dt) Then dt = CStr(Now)
                            Dim emo As String = CStr(GetBubbleBulletMessage(bulletClass:="edit_bullet", readImg:=HtmlHelper.GetBulletImage("", "delete"), bubbleParentClass:="edit-bubble-emotion delete-bubble-emotion"))
                            Dim readImg As String = HtmlHelper.GetBulletImage("", "non-delivered")
                            Dim bullet As String = CStr(GetBubbleBulletMessage(messageID, readImg:=readImg, isChatRoom:=xArg.IsChatRoom, msgDt:=CDate(dt), chatKey:=xArg.Key, displayName:=Client().Displayname, isGroupChat:=xArg.IsGroupChat))
                            ' The name header is kept, the body is replaced by a delete marker and
                            ' the notice text, and a non-delivered bullet follows.
                            ele.InnerHtml = name & emo & ("This message has been removed") & bullet
                            ele.Style = GetDeleteMessageInlineStyle()
                            ' The file-image class is removed so the removed message no longer
                            ' renders as a file.
                            ele.SetAttribute("classname", ele.GetAttribute("classname").Replace(Actions.GetFileImageCss(""), ""))
                            deleteInDb = True
                        End If
                    End If
                    ' True here means the user confirmed, even if the element was missing or left
                    ' untouched.
                    Return True
                End If
            End If

        Catch ex As Exception
            ' Any failure is logged and reported as not deleted.
            LogData(ex)
        End Try
        Return False
    End Function


    Function GetBubbleBulletMessage(Optional messageID As String = "", Optional bulletClass As String = "", Optional bulletStyle As String = "", Optional readImg As String = "", Optional bubbleParentClass As String = "", Optional isChatRoom As Boolean = False, Optional msgDt As DateTime = #1/1/1900#, Optional chatKey As String = "", Optional displayName As String = "", Optional isGroupChat As Boolean = False) As Object Implements IChatView.GetBubbleBulletMessage
        Dim extraAttr As String = String.Empty
        ' The seen-users click is added only in chat rooms or one-to-one chats, and only when the
        ' message belongs to the current client.
        If isChatRoom OrElse Not isGroupChat Then
            If displayName = Client().Displayname Then
                ' The chat key, message id and message date are passed to the page's
                ' getlastseenusers script. msgDt defaults to 1/1/1900 when not given.
                extraAttr = $" onclick='getlastseenusers(""{chatKey}"",""{messageID}"",""{msgDt.ToStandardDateString}"")'"
                bulletStyle &= " ;cursor:pointer;"
                bubbleParentClass &= " bubble-seen-users"
            End If
        End If


        ' An empty messageID gives the ids "be_" and "b_". DeleteMessage builds its delete marker
        ' that way.
        Return $"<div id='be_{messageID}' class='bubble-emotion {bubbleParentClass}' {extraAttr}><span id='b_{messageID}'  class='bullet {bulletClass}' style='{bulletStyle}'>{readImg}</span></div>"
    End Function

    Function GetAckBubbleBulletMessage(xArg As ExtendsChatArgs, Optional messageID As String = "", Optional ackImg As String = "", Optional dt As DateTime = Nothing, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "", Optional ackUsers As String = "") As Object
        ' Turns the message date into a log table name with OMLOGDB.CTableName, then calls the
        ' overload that takes the table name.
        Return GetAckBubbleBulletMessage(xArg, messageID, ackImg, OMLOGDB.CTableName(dt), className, isGroupChat, displayName, ackUsers)
    End Function

    ''' <summary>
    ''' ackUsers is a ";"-separated list of "name||date" pairs. Empty entries are skipped, so
    ''' "ann||d1;bob||d2;" gives count 2 and two list items.
    ''' </summary>
    Private Function GetAckUserHtml(xArg As ExtendsChatArgs, messageID As String, displayName As String, Optional ackUsers As String = "", Optional isGroupChat As Boolean = True) As String
        Try
            Dim ownerMessage = displayName = Client.Displayname
            Dim ackUserString As New StringBuilder
            Dim itemString As New StringBuilder
            Dim count As Int16
            If Not String.IsNullOrEmpty(ackUsers) Then
                For Each item In ackUsers.Split(";"c)
                    If String.IsNullOrEmpty(item) Then Continue For
                    count += 1
                    Dim userAck = Split(item, "||")

                    itemString.Append("<li class='ack-item'>")
                    ' User names are HTML-encoded. The date part must parse with ToDateTime, or
                    ' the whole popover fails and the Catch returns Nothing.
                    itemString.AppendFormat("<span class='ack-user'>{0}</span>", HttpUtility.HtmlEncode(userAck(0)))
                    itemString.AppendFormat("<span class='ack-Date'>{0}</span>", userAck(1).ToDateTime.ToShortDateTimeFormat)
                    itemString.Append("</li>")
                Next
            End If
            Dim ckKey As String = String.Empty
            If xArg IsNot Nothing Then ckKey = xArg.Key
            ' The popover container is right-aligned for the client's own messages. Hovering calls
            ' showackusers with the chat key and message id.
            ackUserString.AppendFormat("<div class='popover-container {0}' onmouseover=""javascript: showackusers('{2}','{1}', 20)"" onmouseout=""javascript: hideackusers('{1}')"">", IIf(ownerMessage, "right", ""), messageID, ckKey)
            ' The count shows only when it is above zero. It is hidden entirely outside group
            ' chats.
            ackUserString.AppendFormat("<span class='ack-user-cnt' style='{1}'>{0}</span>", IIf(count > 0, count, ""), IIf(Not isGroupChat, "display:none", ""))
            ' The id au_<messageID> is what hideackusers targets. The popover opens to the left of
            ' own messages and to the right of others.
            ackUserString.AppendFormat("<div id='au_{0}' class='popover {1}' style='display: none;'>", messageID, IIf(ownerMessage, "left", "right"))
            ackUserString.Append("<div class='arrow'></div>")
            ackUserString.Append("<div class='popover-content'>")
            ackUserString.Append("<ul class='ack-list'>")
            ackUserString.Append(itemString.ToString)
            ackUserString.Append("</ul>")
            ackUserString.Append("</div>")
            ackUserString.Append("</div>")
            ackUserString.Append("</div>")
            Return ackUserString.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
        ' On error this returns Nothing, which the interpolated string in the caller renders as
        ' empty text.
        Return Nothing
    End Function

    Function GetAckBubbleBulletMessage(xArg As ExtendsChatArgs, messageID As String, ackImg As String, tableName As String, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "",
                                   Optional ackUsers As String = "") As Object Implements IChatView.GetAckBubbleBulletMessage
        ' The class name of the ack image decides the tooltip, the visibility and whether a
        ' popover is built.
        Dim cName As String = StringHelper.GetClassnameFromHTML(ackImg)
        Dim ackHtml As String = String.Empty
        Dim displayAckStyle = IIf(cName = "r-inactive", "display:none", "")
        Dim mouseOverText As String = String.Empty
        Dim ackClick As String = String.Empty
        If cName = "r-inactive" OrElse cName = "r-active" Then
            'Acknowledged
            mouseOverText = ChangeLanguageForText("Acknowledged")
        ElseIf cName = "s-inactive" Then
            'Request Acknowledgement
            mouseOverText = ChangeLanguageForText("Request Acknowledgement")
            ' For a request in a one-to-one chat the user list is dropped, so the popover comes
            ' out empty.
            If Not isGroupChat Then ackUsers = String.Empty
        End If

        ' A popover and hover handlers are built for every group chat, and in other chats only for
        ' "s-inactive" and "s-active" images.
        If isGroupChat OrElse cName = "s-inactive" OrElse cName = "s-active" Then
            ackHtml = GetAckUserHtml(xArg, messageID, displayName, ackUsers, isGroupChat)
            ' Any acknowledging users make the status visible, even when it started as
            ' "r-inactive".
            If Not String.IsNullOrEmpty(ackUsers) Then displayAckStyle = String.Empty
            Dim ckKey As String = String.Empty
            If xArg IsNot Nothing Then ckKey = xArg.Key
            ackClick = $"onmouseover=""javascript: showackusers('{ckKey}','{messageID}', 20)"" onmouseout=""javascript: hideackusers('{messageID}')"""
        End If
        ' The status span a_<messageID> is followed directly by the popover markup, which may be
        ' empty.
        Return $" <span id='a_{messageID}' class='ack-status {className}' {ackClick} style='{displayAckStyle}' title='{mouseOverText}'>{ackImg}</span>{ackHtml}"
    End Function

    ''' <summary>
    ''' The button ab_&lt;messageID&gt; calls sendacknowledgement with the chat key, message id and
    ''' log table name. The key is empty when xArg is Nothing.
    ''' </summary>
    Function GetAckButton(xArg As ExtendsChatArgs, messageID As String, tableName As String) As Object Implements IChatView.GetAckButton
        Dim key As String = String.Empty
        If xArg IsNot Nothing Then key = xArg.Key
        Return $"<button id='ab_{messageID}' class='btn btn-small btn-ack' onclick=""sendacknowledgement('{key}','{messageID}','{tableName}')"">Acknowledge</button>"
    End Function

    Function GetAckBulletMessage(xArg As ExtendsChatArgs, messageID As String, ackImg As String, tableName As String, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "",
                                   Optional ackUsers As String = "") As Object Implements IChatView.GetAckBulletMessage
        ' Always returns an empty string, so this view adds no separate ack bullet through this
        ' member.
        Return String.Empty
    End Function

    Function GetBulletMessage(messageID As String, readImg As String, bulletClass As String, Optional bulletStyle As String = "", Optional isChatRoom As Boolean = False, Optional msgDt As DateTime = #1/1/1900#, Optional chatKey As String = "", Optional displayName As String = "", Optional isGroupChat As Boolean = False) As String Implements IChatView.GetBulletMessage

    End Function

    Function GetMessageCSS(displayName As String) As String Implements IChatView.GetMessageCSS
        ' A message is the client's own when its display name equals the client's display name,
        ' compared exactly.
        Return If(displayName = Client.Displayname, "message my-message", "message other-message")
    End Function


    Function IsMatchCss(cssName As String) As Boolean Implements IChatView.IsMatchCss
        Try
            ' If ClassContains throws, the result is reported as no match.
            Return ClassContains(cssName)
        Catch
        End Try
        Return False
    End Function

    Function GetLastMessageElement(chatForm As ChatMaster, xArg As ExtendsChatArgs) As HtmlElement Implements IChatView.GetLastMessageElement
        Dim element As HtmlElement = Nothing
        Try
            ' Positions are counted from the end of the chat's div list. Index count - 2 is the
            ' div before the last one.
            Dim count As Short = ICHAT_TABS.GetDivCount(chatForm, xArg)
            element = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, count - 2)
            If element Is Nothing Then Return Nothing
            Dim className = element.GetAttribute("classname").ToLower
            Select Case className.ToLower
                ' A retry-file element is returned as it is, without moving to its parent.
                Case "retryfile"
                    Return element
                Case "status"
                    ' A status line or a group-leave notice moves the lookup further back, to
                    ' count - 3 or count - 5.
                    element = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, count - 3)
                Case "msg_leftgc"
                    element = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, count - 5)
            End Select
            ' The message container is the parent of the div found. If the lookup returned
            ' Nothing, this throws, and Nothing is returned after logging.
            element = element.Parent
        Catch ex As Exception
            LogData(ex)
        End Try
        Return element
    End Function

    Function GetReplyMessageColor(Optional wantThemeColor As Boolean = True) As ReplyMessageColorArguments Implements IChatView.GetReplyMessageColor
        Try
            ' A fixed reply palette: a green left bar, black name and text, and a light blue
            ' background.
            Return New ReplyMessageColorArguments With {.LeftColor = "#489f0c", .DisplayNameColor = "#000",
                                                        .MessageColor = "#000", .BgColor = "#d5ebfc"}
        Catch
        End Try
    End Function

    Function GetForwardMessageColor(Optional wantThemeColor As Boolean = True) As ReplyMessageColorArguments Implements IChatView.GetForwardMessageColor
        Try
            ' A fixed forward palette: an amber left bar on a pale yellow background. Name and
            ' text colors are left unset.
            Return New ReplyMessageColorArguments With {.LeftColor = "#FFA900", .BgColor = "#ffffab"}
        Catch
        End Try
    End Function

    Function GetWebTabCSS() As String Implements IChatView.GetWebTabCSS
        Return ICHAT_TABS.GetBubbleViewWebTabCSS()
    End Function

    Function GetUserProfileHtml(U As LUser, displayName As String) As String Implements IChatView.GetUserProfileHtml
        Try
            ' Wraps the user image, at "middle" size, in a uphoto div. On failure the error is
            ' logged and Nothing is returned.
            Dim html = $"<div class='uphoto'>{HtmlHelper.GetUserImage(U, "middle", "", displayName, True)}</div>"

            Return html
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function GetNameHtml(displayName As String, dt As DateTime, Optional color As String = "", Optional type As String = "") As String
        ' Uses the current client's display name as the viewer name.
        Return GetNameHtml(Client().Displayname, displayName, dt, color, type)
    End Function

    Private Function GetNameHtml(myName As String, displayName As String, dt As DateTime, Optional color As String = "", Optional type As String = "") As String
        If Not String.IsNullOrEmpty(color) Then color = String.Format("color:{0}", color)
        ' The display name is HTML-encoded before it goes into the markup.
        Dim nameText As String = HttpUtility.HtmlEncode(displayName)
        ' The default layout, time then name aligned right, is kept for the current user's own
        ' messages.
        Dim html = "<div class='message-data align-right'> &nbsp; <span class='message-data-time'>" &
       (ToFullDateTimeFormat(dt)) & "</span> &nbsp; <span class='message-data-name'>" & nameText & "</span> </div>"

        ' Other users' messages get name then time, aligned left.
        If Not CBool(BrowserHelper.IsCurrentUser(myName, displayName, type)) Then html = "<div class='message-data'><span class='message-data-name'>" & nameText & "</span> &nbsp; <span class='message-data-time'>" & (ToFullDateTimeFormat(dt)) & "</span></div>"

        Return html
    End Function

    Function GetBulletNewClassName(className As String, isGroupChat As Boolean) As String Implements IChatView.GetBulletNewClassName
        Try
            ' Maps edit- and lock- prefixed bullet classes back to the delivery state underneath,
            ' for example "lock-delivered" becomes "delivered". Unlisted names are returned
            ' unchanged.
            Select Case className
                Case "edit-non-delivered", "lock-non-delivered"
                    className = "non-delivered"
                Case "edit-server-delivered", "lock-server-delivered"
                    className = "server-delivered"
                Case "edit-delivered", "lock-delivered"
                    className = "delivered"
                Case "lock", "delete"
                    ' A bare "lock" or "delete" shows as server-delivered in group chats and as
                    ' read otherwise.
                    If isGroupChat Then
                        className = "server-delivered"
                    Else
                        className = "read"
                    End If
            End Select
            Return className
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function GetMessageHTML(xArg As ExtendsChatArgs, displayName As String, content As String,
                                Optional messageID As String = "", Optional bulletClass As String = "", Optional bulletStyle As String = "", Optional readImg As String = "", Optional sameUser As Boolean = False, Optional dt As DateTime = Nothing, Optional ackMessage As String = "", Optional isGroupChat As Boolean = False,
                                Optional ackUsers As String = "", Optional isStarredMessage As Boolean = False, Optional sealedMessage As String = "", Optional textStyle As String = "",
                                Optional fileDescription As String = "", Optional nameHtml As String = "", Optional customCss As String = "", Optional profileHtml As String = "", Optional type As String = "", Optional isChatRoom As Boolean = False, Optional chatKey As String = "", Optional reactedUsers As String = "") As String
        Dim isMyMessage As Boolean
        Try
            ' Padding with spaces makes this a whole-class match, so a class like
            ' "important-message-x" does not count.
            If (" " & customCss & " ").Contains(" important-message ") Then content = HtmlHelper.InjectImportantIcon(content)

            Dim cssName As String
            Dim cName As String = StringHelper.GetClassnameFromHTML(readImg)
            Dim image = String.Empty, lockImage = String.Empty

            Dim originalCName As String, newBulletClassName As String = String.Empty
            ' Only the client's own messages get the edit, lock or delete handling below.
            If BrowserHelper.IsCurrentUser(displayName, type) Then
                isMyMessage = True
                Dim lockMsgImage = String.Empty
                originalCName = readImg
                cName = StringHelper.GetClassnameFromHTML(readImg)
                Select Case cName
                    Case "edit-non-delivered", "lock-non-delivered"
                        newBulletClassName = "non-delivered"
                    Case "edit-server-delivered", "lock-server-delivered"
                        newBulletClassName = "server-delivered"
                    Case "edit-delivered", "lock-delivered"
                        newBulletClassName = "delivered"
                    ' Unlike GetBulletNewClassName, this mapping also covers a bare "edit" class.
                    Case "edit", "lock", "delete"   'delete message has modify CName in controller so this case will be "delete"
                        If isGroupChat Then
                            newBulletClassName = "server-delivered"
                        Else
                            newBulletClassName = "read"
                        End If

                End Select

                ' The marker image comes from the prefix: edit, lock or delete.
                Select Case cName
                    Case "edit", "edit-non-delivered", "edit-server-delivered", "edit-delivered"
                        lockMsgImage = "edit"
                    Case "lock", "lock-non-delivered", "lock-server-delivered", "lock-delivered"
                        lockMsgImage = "lock"
                    Case "delete"
                        lockMsgImage = "delete"
                End Select

                ' For a marked message, the read image becomes the plain delivery image, and a
                ' separate lockImage bubble carries the marker. The bullet class and style move to
                ' that bubble and are cleared for the main bullet.
                If Not String.IsNullOrEmpty(newBulletClassName) Then
                    readImg = GetBulletImage("", newBulletClassName)
                    image = GetBulletImage("", lockMsgImage)
                    lockImage = GetBubbleBulletMessage(bulletClass:=bulletClass, bulletStyle:=bulletStyle, readImg:=image, bubbleParentClass:="edit-bubble-emotion")
                    bulletClass = String.Empty : bulletStyle = String.Empty
                End If
                cssName = "my-message"
            Else
                cssName = "other-message"
            End If

            ' A message with its own name header is drawn with the "edge-free" style.
            If Not String.IsNullOrEmpty(nameHtml) Then cssName &= " edge-free"

            ' Forwarded content is detected by an ordinal search for its reply-forward markup.
            If Not String.IsNullOrEmpty(content) AndAlso content.IndexOf("class='reply forward", StringComparison.Ordinal) >= 0 Then cssName &= " fwd-msg"

            ' A Nothing id becomes empty, so the ids render as "c_", "be_" and so on instead of
            ' failing.
            If messageID Is Nothing Then messageID = String.Empty

            Dim star As String = String.Empty
            If isStarredMessage Then star = GetStarredMessage(messageID, IIf(isMyMessage, "starred-s", ""))

            ' When xArg is present, its chat-room flag and key override the values passed in.
            If xArg IsNot Nothing Then
                isChatRoom = xArg.IsChatRoom
                chatKey = xArg.Key
            End If

            Dim bullet As String = GetBubbleBulletMessage(messageID, bulletClass:=bulletClass, bulletStyle:=bulletStyle, readImg:=readImg, isChatRoom:=isChatRoom, msgDt:=dt, chatKey:=chatKey, displayName:=displayName, isGroupChat:=isGroupChat)
            Dim ackHtml As String = String.Empty, ackButtonHtml = String.Empty
            ' The ack status is added only when an ack image is given. An "r-inactive" image also
            ' gets an Acknowledge button bound to the date's log table.
            If Not String.IsNullOrEmpty(ackMessage) Then
                ackHtml = GetAckBubbleBulletMessage(xArg, messageID, ackMessage, dt, className:=IIf(isMyMessage, "ack-s-status", ""), isGroupChat:=isGroupChat, displayName:=displayName, ackUsers:=ackUsers)
                If StringHelper.GetClassnameFromHTML(ackMessage) = "r-inactive" Then
                    ackButtonHtml = GetAckButton(xArg, messageID, OMLOGDB.CTableName(dt))
                End If
            End If

            If Not String.IsNullOrEmpty(textStyle) Then textStyle = $"style='{textStyle}'"
            ' Consecutive messages from the same user hide the bubble arrow.
            customCss &= IIf(sameUser, " hide_message_arrow ", "")
            ' Large-file content adds "big-img" once. The space-padded check stops it being added
            ' twice.
            If Not String.IsNullOrEmpty(content) AndAlso content.Contains("small_file big_file") AndAlso Not (" " & customCss & " ").Contains(" big-img ") Then customCss &= " big-img"

            Dim reactEmojiHtml As String = String.Empty, reactedEmojiHtml As String = String.Empty
            Dim oMsgInfo As String = BrowserHelper.GetExtraMessageHtml(xArg, messageID)
            ' The reaction picker and the reacted-emoji list are built only when xArg is present.
            If xArg IsNot Nothing Then
                reactEmojiHtml = BrowserHelper.GetReactEmojiHtml(IIf(xArg IsNot Nothing, chatKey, ""))
                reactedEmojiHtml = BrowserHelper.GetReactedEmojiHtml(messageID, isMyMessage, reactedUsers, False)
            End If
            ' The container c_<messageID> holds the profile, name, marker, content, bullet, file
            ' description, reaction picker and extra info. The star, ack, button, sealed text and
            ' reactions follow outside it, and a "sep" div ends the message. The width is capped
            ' at 75% when an ack button is present.
            Return $"<div id='c_{messageID}' class='message {cssName} {customCss}' {GetTmArg(dt)} {GetUnArg(displayName)} {IIf(Not String.IsNullOrEmpty(ackButtonHtml), "style='max-width: 75%;'", "")} {textStyle}>{profileHtml}{nameHtml}{lockImage}{content}{bullet}{GetFileDescriptionHtmlForBubble(fileDescription, content)}{reactEmojiHtml}{oMsgInfo}</div>{star}{ackHtml}{ackButtonHtml}{sealedMessage}{reactedEmojiHtml}<div class='sep'></div>"

        Catch ex As Exception
            ' On any error this logs and returns Nothing.
            LogData(ex)
        End Try
    End Function

    Private Function ToTimeFormat(dt As DateTime) As String
        ' Formats the time using the current culture's short time pattern.
        Return dt.ToShortTimeString
    End Function


End Class
