' Builds the HTML fragments that the bubble-style chat view writes into its web browser control:
' message bubbles, delivery and read bullets, acknowledgement markers with a hover list of
' acknowledging users, name headers and profile photos. GetMessageHTML assembles a whole message
' and calls GetBubbleBulletMessage, GetAckBubbleBulletMessage (which calls GetAckUserHtml) and
' GetAckButton, then joins their output. Element ids are a short prefix plus the message ID (c_,
' be_, b_, a_, au_, ab_), and DeleteMessage depends on this by splitting an id on the underscore
' to get the message ID back. Many methods compare a display name with
' ExClient.Client().Displayname to decide whether a message is the user's own, which changes
' layout classes and click handlers. Most methods catch exceptions and pass them to LogData, so
' callers get False or Nothing instead of an exception.
Imports System.Net
Imports System.Text
Imports OM.Common

Partial Public Class BubbleChatView
    Implements IChatView

    ''' <summary>
    ''' Returns True only when the user confirms removal of a clicked message element. It returns
    ''' False on cancel, a non-message element, a null element or an exception. Results come back
    ''' through ByRef: deleteID is the element's id, or its parent's id if the element has none.
    ''' messageID is the part after the first underscore, so "c_1234" gives "1234". tableName comes
    ''' from the message date. deleteInDb is only ever set to True here, so in every other case the
    ''' caller's initial value stands.
    ''' </summary>
    Public Function DeleteMessage(xArg As ExtendsChatArgs, chatForm As ChatMaster, activeElement As HtmlElement, ByRef messageID As String, ByRef deleteID As String, ByRef deleteInDb As Boolean, Optional ByRef tableName As String = "") As Boolean
        Try
            If activeElement Is Nothing Then Return False
            Dim className As String = activeElement.GetAttribute("classname").ToLower()
            ' An element qualifies when its class matches the view's message class, it is a file
            ' name or an emotion element, or it is an anchor whose grandparent has the message
            ' class; a missing parent there throws and ends in the catch.
            If ClassContains(className) OrElse className = "filename" OrElse className.StartsWith("emotion") OrElse (activeElement.TagName.Equals("A") AndAlso ClassContains(activeElement.Parent.Parent.GetAttribute("classname").ToLower())) Then
                If MessageBox.Show(ChangeLanguageForText("Are you sure to remove this message ?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                    deleteID = activeElement.GetAttribute("id")
                    If deleteID.Equals("") Then deleteID = activeElement.Parent.GetAttribute("id")
                    ' An id with no underscore makes index 1 fail, which is caught and turns the
                    ' whole call into False.
                    messageID = deleteID.Split("_")(1)
                    ' A message that is being edited has its edit cancelled first, so the editor
                    ' does not stay bound to a removed message.
                    If xArg.EditMsgID.Equals(deleteID) Then chatForm.CancelEditMessage()

                    ' The element is fetched again by id, because deleteID may have come from the
                    ' parent rather than from activeElement itself.
                    Dim mess As HtmlElement = chatForm.webChat.Document.GetElementById(deleteID)
                    Dim dt As String = Nothing
                    If mess IsNot Nothing Then
                        dt = StringHelper.GetMessageDate(mess.OuterHtml)
                        If Not String.IsNullOrEmpty(dt) Then
                            ' The message's own date selects the log table, so the deletion
                            ' targets the table for the day the message was stored.
                            tableName = OMLOGDB.CTableName(dt.ToDateTime())
                        End If
                    End If

                    'should mark delete when new version
                    If mess IsNot Nothing Then
                        ' The bubble is rewritten locally only when the server does not record
                        ' deletions: an older server, server logging switched off, a secure chat,
                        ' or a peer client. Otherwise the element is left unchanged here and True
                        ' is still returned.
                        If Not Is_Above_1_9_40_Server() OrElse Not SAVE_LOG_ON_SERVER OrElse chatForm.IsSecureChat(xArg) OrElse ExClient.Client().IsPeerClient Then
                            Dim name As String = StringHelper.GetNameHtml(mess.InnerHtml)
                            If String.IsNullOrEmpty(dt) Then
                                ' Assigning Now to a String converts it with the current culture;
                                ' CDate below parses it back for the bullet's date.
                                dt = Now
                            End If
                            ' The delete icon is placed in the same edit-bubble slot that
                            ' GetMessageHTML uses for edit and lock markers.
                            Dim readButton As String = GetBubbleBulletMessage(bulletClass:="edit_bullet", readImg:=GetBulletImage(imgName:="delete"), bubbleParentClass:="edit-bubble-emotion delete-bubble-emotion")
                            Dim bullets As String = GetBubbleBulletMessage(messageID:=messageID, readImg:=GetBulletImage(imgName:="non-delivered"), isGroupChat:=xArg.IsGroupChat, chatKey:=xArg.Key, displayName:=ExClient.Client().Displayname, msgDt:=CDate(dt), isChatRoom:=xArg.IsChatRoom)
                            ' The sender header is kept and the content is swapped for the
                            ' placeholder text between the marker and the bullets.
                            mess.InnerHtml = name & readButton & "This message has been removed" & bullets
                            mess.Style = GetDeleteMessageInlineStyle()
                            ' The file-image class is stripped so a removed file message is no
                            ' longer styled as a file.
                            mess.SetAttribute("classname", mess.GetAttribute("classname").Replace(GetFileImageCss(""), ""))
                            deleteInDb = True
                        End If
                    End If
                    Return True
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Wraps a bullet image in div be_{id} containing span b_{id}. For the user's own messages in
    ''' one-to-one chats or chat rooms (not plain group chats), it adds a getlastseenusers click
    ''' handler with key, id and date, a pointer cursor and the bubble-seen-users class. With no
    ''' messageID, as in DeleteMessage's marker, the ids become bare "be_" and "b_".
    ''' </summary>
    Public Function GetBubbleBulletMessage(Optional messageID As String = "", Optional bulletClass As String = "", Optional bulletStyle As String = "", Optional readImg As String = "", Optional bubbleParentClass As String = "", Optional isChatRoom As Boolean = False, Optional msgDt As DateTime = Nothing, Optional ByVal chatKey As String = "", Optional ByVal displayName As String = "", Optional isGroupChat As Boolean = False)
        Dim userClick As String = String.Empty
        ' The condition is false only for a group chat that is not a chat room.
        If isChatRoom OrElse Not isGroupChat Then
            If displayName = ExClient.Client().Displayname Then 'own message
                userClick = $" onclick='getlastseenusers(""{chatKey}"",""{messageID}"",""{ToStandardDateString(msgDt)}"")'"
                bulletStyle &= " ;cursor:pointer;"
                bubbleParentClass &= " bubble-seen-users"
            End If
        End If

        Return $"<div id='be_{messageID}' class='bubble-emotion {bubbleParentClass}' {userClick}><span id='b_{messageID}'  class='bullet {bulletClass}' style='{bulletStyle}'>{readImg}</span></div>"
    End Function

    ''' <summary>
    ''' A DateTime argument selects this overload; it turns the date into a log table name with
    ''' OMLOGDB.CTableName and forwards to the string overload.
    ''' </summary>
    Public Function GetAckBubbleBulletMessage(xArg As ExtendsChatArgs, Optional messageID As String = "", Optional ackImg As String = "", Optional dt As DateTime = Nothing, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "", Optional ackUsers As String = "")
        Return GetAckBubbleBulletMessage(xArg, messageID, ackImg, OMLOGDB.CTableName(dt), className, isGroupChat, displayName, ackUsers)
    End Function

    ''' <summary>
    ''' ackUsers is a semicolon list of "name||date" entries. For example, "A||d1;B||d2;" yields two
    ''' list items and a count of 2, and the empty entry after the trailing semicolon is skipped. An
    ''' entry without "||" makes userDate(1) fail, which is logged, and the method returns Nothing.
    ''' </summary>
    Private Function GetAckUserHtml(xArg As ExtendsChatArgs, messageID As String, displayName As String, Optional ackUsers As String = "", Optional isGroupChat As Boolean = True) As String
        Try
            Dim relatedToCurrentUser As Boolean = displayName = ExClient.Client().Displayname

            Dim builder As New StringBuilder()
            Dim ackUsersHtml As New StringBuilder()
            Dim cnt As Short

            If Not String.IsNullOrEmpty(ackUsers) Then
                Dim ackList = ackUsers.Split(";")
                For Each user In ackList
                    If Not String.IsNullOrEmpty(user) Then
                        cnt += 1
                        Dim userDate = Split(user, "||")
                        ackUsersHtml.Append("<li class='ack-item'>")
                        ' Names are HTML-encoded because they come from user data and are placed
                        ' inside markup.
                        ackUsersHtml.AppendFormat("<span class='ack-user'>{0}</span>", WebUtility.HtmlEncode(userDate(0)))
                        ackUsersHtml.AppendFormat("<span class='ack-Date'>{0}</span>", ToShortDateTimeFormat(userDate(1).ToDateTime()))
                        ackUsersHtml.Append("</li>")
                    End If
                Next
            End If

            Dim key = String.Empty
            If xArg IsNot Nothing Then key = xArg.Key
            ' Hovering the container calls showackusers(key, messageID) to reveal popup
            ' au_{messageID} and hideackusers to hide it. Own messages anchor the container on the
            ' right.
            builder.AppendFormat("<div class='popover-container {0}' onmouseover=""javascript: showackusers('{2}','{1}', 20)"" onmouseout=""javascript: hideackusers('{1}')"">", IIf(relatedToCurrentUser, "right", ""), messageID, key)
            ' The badge shows the number of listed users, or is blank when there are none; outside
            ' group chats it is hidden entirely.
            builder.AppendFormat("<span class='ack-user-cnt' style='{1}'>{0}</span>", IIf(cnt > 0, cnt, ""), If(Not isGroupChat, "display:none", ""))
            ' The popover opens to the left for the user's own messages and to the right for
            ' others.
            builder.AppendFormat("<div id='au_{0}' class='popover {1}' style='display: none;'>", messageID, IIf(relatedToCurrentUser, "left", "right"))
            builder.Append("<div class='arrow'></div>")
            builder.Append("<div class='popover-content'>")
            builder.Append("<ul class='ack-list'>")
            builder.Append(ackUsersHtml.ToString)
            builder.Append("</ul>")
            builder.Append("</div>")
            builder.Append("</div>")
            builder.Append("</div>")

            Return builder.ToString()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The class of the ack image sets the state. r-inactive and r-active get the "Acknowledged"
    ''' tooltip, and r-inactive also starts with the image hidden. s-inactive gets "Request
    ''' Acknowledgement" and drops the user list in one-to-one chats. The hover list and handlers
    ''' are added for group chats and for s-inactive or s-active.
    ''' </summary>
    Public Function GetAckBubbleBulletMessage(xArg As ExtendsChatArgs, messageID As String, ackImg As String, tableName As String, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "", Optional ackUsers As String = "")
        Dim css As String = StringHelper.GetClassnameFromHTML(ackImg)
        'tooltip, mouse over for your msgs with ack
        Dim ackhover As String = String.Empty

        Dim imgstyle As String = IIf(css = "r-inactive", "display:none", "")
        Dim msgtitle As String = String.Empty, msgstate As String = String.Empty

        If css = "r-inactive" OrElse css = "r-active" Then
            msgstate = ChangeLanguageForText("Acknowledged")

        ElseIf css = "s-inactive" Then
            msgstate = ChangeLanguageForText("Request Acknowledgement")
            If Not isGroupChat Then ackUsers = String.Empty

        End If

        ' Example: a one-to-one message with class "r-active" skips this block, so it gets no
        ' hover list and no mouse handlers, and imgstyle stays empty.
        If isGroupChat OrElse css = "s-inactive" OrElse css = "s-active" Then
            ackhover = GetAckUserHtml(xArg, messageID, displayName, ackUsers, isGroupChat)
            ' Once a user list exists, a hidden r-inactive image is shown again so the hover
            ' target is visible.
            If Not String.IsNullOrEmpty(ackUsers) Then
                imgstyle = String.Empty
            End If
            Dim key = String.Empty
            If xArg IsNot Nothing Then key = xArg.Key
            msgtitle = String.Format("onmouseover=""javascript: showackusers('{1}','{0}', 20)"" onmouseout=""javascript: hideackusers('{0}')""", messageID, key)
        End If

        Return String.Format(" <span id='a_{0}' class='ack-status {3}' {6} style='{4}' title='{7}'>{1}</span>{5}", messageID, ackImg, tableName, className, imgstyle, ackhover, msgtitle, msgstate)
    End Function

    ''' <summary>
    ''' Builds button ab_{id}, which calls sendacknowledgement(key, id, tableName); the table name
    ''' tells the handler which log table holds the message.
    ''' </summary>
    Public Function GetAckButton(xArg As ExtendsChatArgs, messageID As String, tableName As String)
        Dim key = String.Empty
        If xArg IsNot Nothing Then key = xArg.Key
        Return String.Format("<button id='ab_{0}' class='btn btn-small btn-ack' onclick=""sendacknowledgement('{2}','{0}','{1}')"">Acknowledge</button>", messageID, tableName, key)
    End Function

    Public Function GetAckBulletMessage(xArg As ExtendsChatArgs, messageID As String, ackImg As String, tableName As String, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "", Optional ackUsers As String = "")
        Return String.Empty
    End Function

    Public Function GetBulletMessage(messageID As String, readImg As String, bulletClass As String, Optional bulletStyle As String = "", Optional isChatRoom As Boolean = False, Optional msgDt As DateTime = Nothing, Optional ByVal chatKey As String = "", Optional ByVal displayName As String = "", Optional isGroupChat As Boolean = False) As String

    End Function

    ''' <summary>
    ''' Chooses the bubble alignment class: my-message for the current user's name, other-message
    ''' for everyone else.
    ''' </summary>
    Public Function GetMessageCSS(displayName As String) As String
        If displayName = ExClient.Client().Displayname Then
            Return "message my-message"
        Else
            Return "message other-message"
        End If
    End Function

    Public Function IsMatchCss(cssName As String) As Boolean 'implements for image plugin
        Try
            ' Any exception is swallowed, so the function falls through to its default False.
            Return ClassContains(cssName)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Looks up the div at index divCount-2. A status line steps back to divCount-3 and an
    ''' msg_leftgc element steps back to divCount-5. The parent of the div that is found is
    ''' returned. Nothing or a retryfile element is returned as it is, without moving to the parent.
    ''' </summary>
    Public Function GetLastMessageElement(chatForm As ChatMaster, xArg As ExtendsChatArgs) As HtmlElement
        Dim ele As HtmlElement = Nothing
        Try
            Dim divCount As Short = ICHAT_TABS.GetDivCount(chatForm, xArg)
            ele = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, CShort(divCount - 2))

            If ele Is Nothing OrElse ele.GetAttribute("classname").ToLower() = "retryfile" Then
                Return ele
            End If

            Dim classname As String = ele.GetAttribute("classname").ToLower()
            If classname.Equals("status") Then
                ele = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, CShort(divCount - 3))
            ElseIf classname.Equals("msg_leftgc") Then
                ele = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, CShort(divCount - 5))
            End If
            ' If the shifted lookup found nothing, this throws, the error is logged and Nothing is
            ' returned.
            ele = ele.Parent
        Catch ex As Exception
            LogData(ex)
        End Try

        Return ele
    End Function

    ''' <summary>
    ''' Returns a fixed palette for quoted replies: green left bar, black name and text, light blue
    ''' background.
    ''' </summary>
    Public Function GetReplyMessageColor(Optional wantThemeColor As Boolean = True) As ReplyMessageColorArguments
        Try
            Dim css As New ReplyMessageColorArguments With {
                .LeftColor = "#489f0c",
                .DisplayNameColor = "#000",
                .MessageColor = "#000",
                .BgColor = "#d5ebfc"}
            Return css
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Forwarded messages get an amber bar and pale yellow background; the name and message colours
    ''' are left unset.
    ''' </summary>
    Public Function GetForwardMessageColor(Optional wantThemeColor As Boolean = True) As ReplyMessageColorArguments
        Try
            Dim css As New ReplyMessageColorArguments With {
                .LeftColor = "#FFA900",
                .BgColor = "#ffffab"}
            Return css
        Catch ex As Exception

        End Try
    End Function

    Public Function GetWebTabCSS() As String
        Return ICHAT_TABS.GetBubbleViewWebTabCSS()
    End Function

    Public Function GetUserProfileHtml(U As LUser, displayName As String) As String
        Try

            ' Wraps the user's "middle" image in a uphoto div; on failure the error is logged and
            ' Nothing is returned.
            Return $"<div class='uphoto'>{GetUserImage(U, "middle", "", displayName, True)}</div>"
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function GetNameHtml(displayName As String, dt As Date, Optional color As String = "", Optional type As String = "") As String
        ' Uses the logged-in user's display name as myName when deciding alignment.
        Return GetNameHtml(ExClient.Client().Displayname, displayName, dt, color, type)
    End Function
    Private Function GetNameHtml(myName As String, displayName As String, dt As Date, Optional color As String = "", Optional type As String = "") As String
        If Not String.IsNullOrEmpty(color) Then color = $"color:{color}"
        Dim encodedName As String = WebUtility.HtmlEncode(displayName)
        ' Own messages get a right-aligned header with the time before the name; others get the
        ' name first. The name is HTML-encoded.
        Dim name As String = If(IsCurrentUser(myName, displayName, type), "<div class='message-data align-right'> &nbsp; <span class='message-data-time'>" & dt.ToFullDateTimeFormat() & "</span> &nbsp; <span class='message-data-name'>" & encodedName & "</span> </div>",
                                         "<div class='message-data'><span class='message-data-name'>" & encodedName & "</span> &nbsp; <span class='message-data-time'>" & dt.ToFullDateTimeFormat() & "</span></div>")

        Return name
    End Function

    ''' <summary>
    ''' Strips the edit- or lock- prefix from a delivery state, so "lock-delivered" becomes
    ''' "delivered". A bare lock or delete becomes server-delivered in group chats and read
    ''' otherwise. Unlike the mapping in GetMessageHTML, bare "edit" and any unknown class pass
    ''' through unchanged.
    ''' </summary>
    Public Function GetBulletNewClassName(className As String, isGroupChat As Boolean) As String
        Try

            Dim newClass As String = className
            Select Case className
                Case "edit-non-delivered", "lock-non-delivered"
                    newClass = "non-delivered"
                Case "edit-server-delivered", "lock-server-delivered"
                    newClass = "server-delivered"
                Case "edit-delivered", "lock-delivered"
                    newClass = "delivered"
                Case "lock", "delete"
                    If isGroupChat Then
                        newClass = "server-delivered"
                    Else
                        newClass = "read"
                    End If
            End Select
            Return newClass
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Assembles one message: div c_{id} holding profile, name, edit marker, content, bullets, file
    ''' description, reactions and extra HTML. The starred mark, ack status, ack button, sealed
    ''' text, reacted users and a separator div follow it outside the bubble. An exception is logged
    ''' and Nothing is returned.
    ''' </summary>
    Private Function GetMessageHTML(xArg As ExtendsChatArgs, displayName As String, content As String, Optional messageID As String = "", Optional bulletClass As String = "", Optional bulletStyle As String = "", Optional readImg As String = "", Optional sameUser As Boolean = False, Optional dt As DateTime = Nothing, Optional ackMessage As String = "", Optional isGroupChat As Boolean = False, Optional ackUsers As String = "", Optional isStarredMessage As Boolean = False, Optional sealedMessage As String = "", Optional textStyle As String = "", Optional fileDescription As String = "", Optional nameHtml As String = "", Optional customCss As String = "", Optional profileHtml As String = "", Optional type As String = "", Optional isChatRoom As Boolean = False, Optional chatKey As String = "", Optional reactedUsers As String = "") As String
        Try
            ' Padding with spaces matches the whole class token, so a class such as
            ' "important-message-x" does not trigger the icon.
            If (" " & customCss & " ").Contains(" important-message ") Then
                content = InjectImportantIcon(content)
            End If

            Dim cssClass As String
            Dim css As String = StringHelper.GetClassnameFromHTML(readImg)
            Dim newClass As String
            Dim editImg As String = String.Empty, deleteImg As String
            Dim currentUser As Boolean

            ' For the user's own messages, the class of readImg decides both the delivery bullet
            ' and a separate marker image.
            If IsCurrentUser(displayName, type) Then
                currentUser = True

                css = StringHelper.GetClassnameFromHTML(readImg)
                Select Case css
                    Case "edit-non-delivered", "lock-non-delivered"
                        newClass = "non-delivered"
                    Case "edit-server-delivered", "lock-server-delivered"
                        newClass = "server-delivered"
                    Case "edit-delivered", "lock-delivered"
                        newClass = "delivered"
                    ' Example: class "edit-delivered" gives newClass "delivered" and deleteImg
                    ' "edit". The main bullet shows delivered and a separate edit bubble shows the
                    ' edit icon.
                    Case "edit", "lock", "delete"
                        If isGroupChat Then
                            newClass = "server-delivered"
                        Else
                            newClass = "read"
                        End If
                End Select

                Select Case css
                    Case "edit-non-delivered", "edit-server-delivered", "edit-delivered", "edit"
                        deleteImg = "edit"
                    Case "lock-non-delivered", "lock-server-delivered", "lock-delivered", "lock"
                        deleteImg = "lock"
                    Case "delete"
                        deleteImg = "delete"
                End Select

                ' Plain states such as "read" leave newClass empty, so readImg is used as given
                ' and no edit bubble is made. When a marker is made, the caller's bullet class and
                ' style move to it and are cleared for the main bullet.
                If Not String.IsNullOrEmpty(newClass) Then
                    readImg = GetBulletImage(imgName:=newClass)
                    editImg = GetBulletImage(imgName:=deleteImg)
                    editImg = GetBubbleBulletMessage(bulletClass:=bulletClass, bulletStyle:=bulletStyle, readImg:=editImg, bubbleParentClass:="edit-bubble-emotion")
                    bulletClass = String.Empty
                    bulletStyle = String.Empty
                End If

                cssClass = "my-message" 'class to show bullet layout
            Else
                cssClass = "other-message"
            End If

            If Not String.IsNullOrEmpty(nameHtml) Then
                ' edge-free is added whenever a name header is rendered inside the bubble.
                cssClass &= " edge-free"
            End If

            ' Forwarded content is recognised by its reply forward class marker and styled with
            ' fwd-msg.
            If Not String.IsNullOrEmpty(content) AndAlso content.IndexOf("class='reply forward", StringComparison.Ordinal) >= 0 Then
                cssClass &= " fwd-msg"
            End If

            If messageID Is Nothing Then messageID = ""
            'star message

            Dim starred As String = String.Empty
            If isStarredMessage Then
                starred = GetStarredMessage(messageID, If(currentUser, "starred-s", ""))
            End If

            'bullet
            Dim bullets As String
            ' When a chat argument is present, its room flag and key override the values passed
            ' in.
            If xArg IsNot Nothing Then
                isChatRoom = xArg.IsChatRoom
                chatKey = xArg.Key
            End If
            bullets = GetBubbleBulletMessage(messageID:=messageID, bulletClass:=bulletClass, bulletStyle:=bulletStyle, readImg:=readImg, isGroupChat:=isGroupChat, chatKey:=chatKey, msgDt:=dt, isChatRoom:=isChatRoom, displayName:=displayName)

            Dim ackHtml As String = String.Empty
            Dim ackButton As String = String.Empty
            If Not String.IsNullOrEmpty(ackMessage) Then
                ' Own messages get the ack-s-status class; the overload that takes a date derives
                ' the table name.
                ackHtml = GetAckBubbleBulletMessage(xArg:=xArg, messageID:=messageID, ackImg:=ackMessage, dt:=dt, className:=IIf(currentUser, "ack-s-status", ""), isGroupChat:=isGroupChat, displayName:=displayName, ackUsers:=ackUsers)
                ' The Acknowledge button is added only when the ack image has the r-inactive
                ' class.
                If StringHelper.GetClassnameFromHTML(ackMessage) = "r-inactive" Then
                    ackButton = GetAckButton(xArg:=xArg, messageID:=messageID, tableName:=OMLOGDB.CTableName(dt))
                End If
            End If

            If Not String.IsNullOrEmpty(textStyle) Then textStyle = $"style='{textStyle}'"
            ' Consecutive messages from the same sender hide the bubble arrow.
            customCss &= IIf(sameUser, " hide_message_arrow ", "")

            ' big-img is added once when the content holds large file classes; the padded check
            ' stops a duplicate token.
            If Not String.IsNullOrEmpty(content) AndAlso content.Contains("small_file big_file") AndAlso Not (" " & customCss & " ").Contains(" big-img ") Then
                customCss &= " big-img"
            End If

            Dim reactionHtml As String = String.Empty, reactedUsersHtml As String = String.Empty
            Dim extraMsgHtml As String = GetExtraMessageHtml(xArg, messageID)
            ' Reaction controls and reacted-user lists are rendered only when a chat argument is
            ' supplied.
            If xArg IsNot Nothing Then
                reactionHtml = GetReactEmojiHtml(If(xArg IsNot Nothing, chatKey, ""))
                reactedUsersHtml = GetReactedEmojiHtml(messageID, currentUser, reactedUsers, False)
            End If

            ' A present ack button narrows the bubble to 75% width to leave room beside it, and
            ' the trailing sep div marks the end of every message.
            Return $"<div id='c_{messageID}' class='message {cssClass} {customCss}' {GetTmArg(dt)} {GetUnArg(displayName)} {IIf(Not String.IsNullOrEmpty(ackButton), "style='max-width: 75%;'", "")} {textStyle}>{profileHtml}{nameHtml}{editImg}{content}{bullets}{GetFileDescriptionHtmlForBubble(fileDescription, content)}{reactionHtml}{extraMsgHtml}</div>{starred}{ackHtml}{ackButton}{sealedMessage}{reactedUsersHtml}<div class='sep'></div>"

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function ToTimeFormat(ByVal dt As Date) As String
        ' Uses the current culture's short time pattern.
        Return dt.ToShortTimeString
    End Function

End Class
