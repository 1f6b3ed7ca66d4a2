' Builds the HTML fragments for a chat log view and reads clicks on that view back into message
' ids for a context menu. The fragments are date separators, sender name lines with timestamps,
' file messages, read-status bullets and acknowledgement badges with a hover list of users.
' AppendFile puts several builders together: a name line unless the sender repeats, a bullet, the
' file body and a reactions block. The ack builders share element ids (a_, au_ plus the message
' id) with the showackusers and hideackusers script calls, and bullets use be_ and b_.
' ShowViewLogCURDMenu works the other way: it walks up from the clicked element to the message
' container, gets its id, and sets which frmViewLog menu items are visible.
Imports System.Text

Partial Public Class DefaultChatView
    Implements IChatView

#Region "Header Box"
    Public Function GetDateHeaderBox(dt As Date) As String Implements IChatView.GetDateHeaderBox
        Dim val As String
        Dim content As String
        Dim dateStr = StringHelper.FormatDate(dt)
        ' Counts calendar days from dt to today using only the date parts. For example, dt
        ' yesterday at 23:59 and now at 00:01 gives 1, which shows "Yesterday". A future dt gives
        ' a negative number and falls to Case Else.
        Dim diffDay As Long = DateDiff(DateInterval.Day, dt.Date, Now.Date, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Select Case diffDay
            Case 0
                ' All three variants put the formatted date in the dt attribute and end with a sep
                ' div. Only the wrapper classes and the label differ.
                content = String.Format("<div class=""dashedline"" dt='{0}'><div class=""todaydateheader""><div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div></div></div><div class='sep'></div>", dateStr)
                val = content
            Case 1
                content = String.Format("<div class=""dashedline"" dt='{0}'><div class=""dateheader""><div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div></div></div><div class='sep'></div>", dateStr)
                val = content
            Case Else
                ' Placeholders are out of order here: {0} is the two-digit day (5 March gives
                ' "05"), {1} is the ToDateHeaderFormat text under it, and {2} fills the dt
                ' attribute.
                content = String.Format("<div class=""dashedline"" dt='{2}'><div class=""dateheader""><div class=""datebox""><span class=""datefont"">{0}<br></span><span class=""monthfont"">{1}</span></div></div></div><div class='sep'></div>", dt.ToString("dd"), ToDateHeaderFormat(dt), dateStr)
                val = content
        End Select
        Return val
    End Function

#End Region 'End Header Box


#Region "DisplayName"
    Public Function GetDisplaynameHTML(displayName As String, dt As Date, Optional userColor As String = "") As String Implements IChatView.GetDisplaynameHTML
        ' The dt attribute holds a 12-hour time in invariant culture, so 14:05 becomes "02:05 PM"
        ' with an English AM/PM marker. The name is HTML-encoded before it is inserted.
        Return "<span  class=""currentusernickname""  dt='" & dt.ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture) & "' >" & System.Net.WebUtility.HtmlEncode(displayName) & " </span><span class=""msg_time"">" & ToFullDateTimeFormat(dt) & "</span><div class='sep'></div>"
    End Function


    ''' <summary>
    ''' Same markup as GetDisplaynameHTML except for the class, nickname instead of
    ''' currentusernickname, so other users' name lines can be styled apart from the current user's.
    ''' </summary>
    Public Function GetToUserDisplaynameHTML(displayName As String, dt As Date, Optional userColor As String = "") As String Implements IChatView.GetToUserDisplaynameHTML
        Return "<span  class=""nickname""  dt='" & dt.ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture) & "' >" & System.Net.WebUtility.HtmlEncode(displayName) & " </span><span class=""msg_time"">" & ToFullDateTimeFormat(dt) & "</span><div class='sep'></div>"
    End Function

    ''' <summary>
    ''' This overload drops myName and delegates to the two-argument form.
    ''' </summary>
    Public Function GetToUserDisplaynameHTML(myName As String, displayName As String, dt As Date, Optional userColor As String = "") As String Implements IChatView.GetToUserDisplaynameHTML
        Return GetToUserDisplaynameHTML(displayName, dt, userColor)
    End Function
#End Region 'End DisplayName

    ''' <summary>
    ''' Renders a file message sent by the local client. The name line and the bullet both use the
    ''' client's own display name.
    ''' </summary>
    Public Function AppendFile(sentDate As Date, hash As String, readImg As String, fileHTML As String, sameUser As Boolean, fileDescription As String, Optional isChatRoom As Boolean = False, Optional msgDt As Date = #1/1/1900#, Optional xArg As ExtendsChatArgs = Nothing, Optional replyMessageID As String = "") As String Implements IChatView.AppendFile
        Dim val As New StringBuilder
        With val
            ' When the previous message came from the same user, the name and time line is left
            ' out.
            If Not sameUser Then .Append(GetDisplaynameHTML(ExClient.Client().Displayname, sentDate))
            .Append("<div class='bottom_8_sep'></div>").Append(vbNewLine)
            ' The client's display name goes in as displayName, so GetBulletMessage treats the
            ' message as the user's own. With no xArg, chatKey is empty and isGroupChat is False.
            .Append(GetBulletMessage(hash, readImg, "filebullet", , isChatRoom, sentDate, If(xArg IsNot Nothing, xArg.Key, ""), ExClient.Client().Displayname, xArg IsNot Nothing AndAlso xArg.IsGroupChat))
            ' The body div id is "c_" plus the hash. ShowViewLogCURDMenu strips that prefix when
            ' it reads ids back.
            .Append("<div id='c_" & hash & "' class=""msg_body"">")
            .Append(fileHTML).Append(GetFileDescriptionHtml(fileDescription))
            ' Only replyMessageID "5" adds the workflow markup. Any other value, including the
            ' empty default, adds nothing.
            Select Case replyMessageID
                Case "5"
                    .Append(BrowserHelper.GetWorkflowHtml())
            End Select
            .Append("</div>").Append(vbNewLine)
            ' Reactions go after the body div closes, so they sit outside msg_body.
            .Append(BrowserHelper.GetReactedEmojiHtml(hash, sameUser, "", False))
            .Append("<div class='sep'></div>").Append(vbNewLine)
        End With
        Return val.ToString
    End Function


#Region "GetMessageCSS"
    ''' <summary>
    ''' Every sender gets the same class.
    ''' </summary>
    Public Function GetMessageCSS(displayName As String) As String Implements IChatView.GetMessageCSS
        Return "msg_body"
    End Function
#End Region 'End GetMessageCSS

    ''' <summary>
    ''' This view draws no bubble bullet. Callers get an empty string typed as Object.
    ''' </summary>
    Public Function GetBubbleBulletMessage(Optional messageID As String = "", Optional bulletClass As String = "", Optional bulletStyle As String = "", Optional readImg As String = "", Optional bubbleParentClass As String = "", Optional isChatRoom As Boolean = False, Optional msgDt As Date = #1/1/1900#, Optional chatKey As String = "", Optional displayName As String = "", Optional isGroupChat As Boolean = False) As Object Implements IChatView.GetBubbleBulletMessage

        Return String.Empty

    End Function

#Region "GetBullet"

    Public Function GetBulletMessage(messageID As String, readImg As String, bulletClass As String, Optional bulletStyle As String = "", Optional isChatRoom As Boolean = False, Optional msgDt As Date = #1/1/1900#, Optional chatKey As String = "", Optional displayName As String = "", Optional isGroupChat As Boolean = False) As String Implements IChatView.GetBulletMessage
        Dim strOnclick As String = String.Empty
        Dim style As String = String.Empty
        ' The click handler is added only in chat rooms or one-to-one chats, and only when
        ' displayName matches the current client. A group chat that is not a room never gets it.
        If isChatRoom OrElse Not isGroupChat Then
            If displayName = ExClient.Client().Displayname Then
                ' If the caller omits msgDt, the 1900 default is passed to the script as it is.
                strOnclick = $" onclick='getlastseenusers(""{chatKey}"",""{messageID}"",""{OM.Common.Modcommon.ToStandardDateString(msgDt)}"")'"
                ' The leading semicolon keeps any style the caller passed separate from the added
                ' cursor rule.
                bulletStyle = bulletStyle & " ;cursor:pointer;"
                style = " bubble-seen-users"
            End If
        End If
        ' style is an extra class on the outer div. strOnclick is empty unless the seen-users case
        ' applied above.
        Return $"<div id='be_{messageID}' class='bubble-emotion {style}'><span id='b_{messageID}' class='bullet {bulletClass}' style='{bulletStyle}' {strOnclick}>{readImg}</span></div>"
    End Function

#End Region 'End GetBullet

    ''' <summary>
    ''' There is no bubble ack variant in this view; it returns an empty string.
    ''' </summary>
    Public Function GetAckBubbleBulletMessage(xArg As ExtendsChatArgs, messageID As String, ackImg As String, tableName As String, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "", Optional ackUsers As String = "") As Object Implements IChatView.GetAckBubbleBulletMessage

        Return String.Empty

    End Function

    ''' <summary>
    ''' Builds the hover popover listing who acknowledged, plus a count badge. GetAckBulletMessage
    ''' places it after the ack span.
    ''' </summary>
    Private Function GetAckUserHtml(xArg As ExtendsChatArgs, messageID As String, displayName As String, Optional ackUsers As String = "", Optional isGroupChat As Boolean = True) As String
        Dim html As String
        Try
            Dim cDisplay = ExClient.Client().Displayname
            If displayName = cDisplay Then

            End If
            Dim html1 = New StringBuilder
            Dim htmlchild = New StringBuilder
            ' Counts only non-empty entries, so a trailing ";" adds nothing.
            Dim count As Int16

            If Not String.IsNullOrEmpty(ackUsers) Then
                ' ackUsers is ";"-separated and each entry is "name||datetime". For example,
                ' "a||t1;b||t2;" gives a count of 2 and two list items.
                For Each item As String In ackUsers.Split(";")
                    If Not String.IsNullOrEmpty(item) Then
                        count = count + 1
                        Dim user = Split(item, "||")
                        htmlchild.Append("<li class='ack-item'>")
                        htmlchild.AppendFormat("<span class='ack-user'>{0}</span>", System.Net.WebUtility.HtmlEncode(user(0)))
                        ' Every entry needs the "||" separator. Without it, user(1) throws and the
                        ' Catch below logs the exception.
                        htmlchild.AppendFormat("<span class='ack-Date'>{0}</span>", ToShortDateTimeFormat(user(1).ToDateTime))
                        htmlchild.Append("</li>")
                    End If
                Next

            End If

            Dim key As String = String.Empty
            If xArg IsNot Nothing Then key = xArg.Key

            ' The chat key goes first and the message id second in showackusers, matching
            ' placeholders {1} and {0}.
            html1.AppendFormat("<div class='popover-container' onmouseover=""javascript: showackusers('{1}','{0}', 10)"" onmouseout=""javascript: hideackusers('{0}')"">", messageID, key)
            ' The badge is blank when no one has acknowledged and hidden entirely outside group
            ' chats.
            html1.AppendFormat("<span class='ack-user-cnt' style='{1}'>{0}</span>",
                               IIf(count > 0, count, ""), IIf(Not isGroupChat, "display:none", ""))
            ' The popover id is "au_" plus the message id, the same id the hover handlers receive.
            html1.AppendFormat("<div id='au_{0}' class='popover right' style='display: none;'>", messageID)
            html1.Append("<div class='arrow'></div>")
            html1.Append("<div class='popover-content'>")
            html1.Append("<ul class='ack-list'>")
            html1.Append(htmlchild.ToString)
            html1.Append("</ul>")
            html1.Append("</div>")
            html1.Append("</div>")
            html1.Append("</div>")
            html = html1.ToString

        Catch ex As Exception
            LogData(ex)
        End Try
        Return html
    End Function


    Public Function GetAckBulletMessage(xArg As ExtendsChatArgs, messageID As String, ackImg As String, tableName As String, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "", Optional ackUsers As String = "") As Object Implements IChatView.GetAckBulletMessage

        ' The class on the ack image decides the tooltip, the starting visibility and whether the
        ' user list is built.
        Dim ackImagClass As String = StringHelper.GetClassnameFromHTML(ackImg)
        Dim strUserhtml As String = String.Empty
        ' An r-inactive ack starts hidden unless the check below finds users.
        Dim display As String = IIf(ackImagClass = "r-inactive", "display:none", "")
        Dim strOnMouseHover As String = String.Empty
        Dim logtooltip As String = String.Empty
        If ackImagClass = "r-inactive" OrElse ackImagClass = "r-active" Then
            logtooltip = ChangeLanguageForText("Acknowledged")
        ElseIf ackImagClass = "s-inactive" Then
            logtooltip = ChangeLanguageForText("Request Acknowledgement")
            ' For a pending request in a one-to-one chat, the user list is cleared, so the popover
            ' is empty and the span stays as set above.
            If Not isGroupChat Then ackUsers = String.Empty
        End If
        ' The user popover and hover handlers go on group chats and on the s-* states. r-* states
        ' in one-to-one chats get a bare span.
        If isGroupChat OrElse ackImagClass = "s-inactive" OrElse ackImagClass = "s-active" Then
            strUserhtml = GetAckUserHtml(xArg, messageID, displayName, ackUsers, isGroupChat)
            ' Any acknowledging users make the span visible, even for r-inactive.
            If Not String.IsNullOrEmpty(ackUsers) Then display = String.Empty
            Dim Key As String = String.Empty
            If xArg IsNot Nothing Then Key = xArg.Key
            strOnMouseHover = String.Format("onmouseover=""javascript: showackusers('{1}','{0}', 10)"" onmouseout=""javascript: hideackusers('{0}')""", messageID, Key)

        End If


        ' The span id is "a_" plus the message id, and the popover markup follows directly after
        ' the span.
        Return $"<span id='a_{messageID}' class='ack-status {className}' {strOnMouseHover} style='{display}' title='{logtooltip}'>{ackImg}</span>{strUserhtml}"

    End Function
#Region "Star Forward ,Delete Chat Menu "
    ''' <summary>
    ''' Returns True to show the menu; a click beside any message (greybk, whitebk) leaves messageID
    ''' empty and sets no message items. Returns False to suppress the menu: no tag name, a removed
    ''' message (which shows mnuViewLog1 instead), a header icon, an element without an id, an
    ''' oversized file, or an exception. messageID is an output, with any "c_" prefix stripped.
    ''' </summary>
    Public Function ShowViewLogCURDMenu(vlog As frmViewLog, pEvtObj As mshtml.IHTMLEventObj, ByRef messageID As String) As Boolean Implements IChatView.ShowViewLogCURDMenu
        Try
            ' Reset on every call, so a chat-room flag from an earlier click does not carry over.
            ' It is set again only when the log lookup below finds the message.
            vlog.IsChatRoom = False
            Dim tagMessageDetails As MessageDetails
            Dim IsAttachedMenu As Boolean
            Dim dateTime As String
            Dim IsNotify As Boolean
            Dim isDriveFile As Boolean
            Dim isChatRoom As Boolean

            Dim Element As mshtml.IHTMLElement = pEvtObj.srcElement
            ' Paragraph and preformatted blocks inside a message are handled as their parent
            ' element.
            If Element.tagName.ToUpper = "P" OrElse Element.tagName.ToUpper = "PRE" Then Element = Element.parentElement
            If Not String.IsNullOrEmpty(Element.tagName) Then
                ' A missing class comes back as Nothing and is turned into an empty string, so the
                ' Contains checks below work.
                Dim className As String = Element.getAttribute("classname")
                If className Is Nothing Then className = String.Empty
                className = className.Trim

                ' Notification parts are mapped to their container so that the later branch treats
                ' them all as notify_container. Name and text nodes sit two levels below it, a
                ' plain notify node one level.
                If className.Contains("notify-context") Then
                    If className.Contains("msg_notify") OrElse className.Contains("nickname") Then
                        If Element.parentElement.parentElement.className.Contains("notify_container") Then
                            Element = Element.parentElement.parentElement
                            className = "notify_container"
                        End If
                    ElseIf className.Contains("notify_container") Then
                        className = "notify_container"
                    ElseIf className.Contains("notify") Then
                        If Element.parentElement.className.Contains("notify_container") Then
                            Element = Element.parentElement
                            className = "notify_container"
                        End If

                    End If
                End If

                ' Clicks on a file description go to the message element. Inside a reply
                ' container, the walk climbs two more levels.
                If className.Contains("file-description") Then
                    Element = Element.parentElement
                    If Element.className.Contains("reply_container") Then Element = Element.parentElement.parentElement
                    className = Element.getAttribute("className")
                End If

                Dim tagName As String = Element.tagName.ToLower
                Select Case tagName
                    Case "a"
                        ' For a link, the message details come from its grandparent.
                        tagMessageDetails = Actions.GetViewlogMessageDetails(vlog, Element.parentElement.parentElement)
                        messageID = tagMessageDetails.MessageId
                    Case Else
                        If className IsNot Nothing Then
                            ' msg_body is matched ignoring case, but icon-emoji must match
                            ' exactly.
                            If className.ToLower.Contains("msg_body") OrElse className.ToString.Contains("icon-emoji") Then
                                ' With no inner text, the outer HTML is parsed again as a document
                                ' for the lookup. Emoji icons first climb two levels to their
                                ' message.
                                If Element.innerText Is Nothing Then
                                    If className.ToString.Contains("icon-emoji") Then Element = Element.parentElement.parentElement
                                    tagMessageDetails = Actions.GetViewlogMessageDetails(vlog, vlog.GetIHtmlDocument(Element.outerHTML))
                                    messageID = tagMessageDetails.MessageId
                                ElseIf Element.innerText.Trim.Equals("This message has been removed") Then
                                    vlog.mnuViewLog1.Show(vlog.webViewLog, New System.Drawing.Point(pEvtObj.clientX, pEvtObj.clientY))
                                    Return False
                                Else
                                    tagMessageDetails = Actions.GetViewlogMessageDetails(vlog, Element)
                                    messageID = tagMessageDetails.MessageId
                                End If
                                ' Exit Select skips the class-based branches below once the
                                ' message body has been handled.
                                Exit Select
                            End If
                        End If

                        ' Reply and forward parts sit three levels below the message container. An
                        ' empty id there aborts before the lookup.
                        If className = "reply_message" OrElse className = "reply_name" OrElse className = "forward_message" Then
                            messageID = Element.parentElement.parentElement.parentElement.getAttribute("id")
                            If String.IsNullOrEmpty(messageID) Then Return False
                            tagMessageDetails = Actions.GetViewlogMessageDetails(vlog, Element.parentElement.parentElement.parentElement)
                            messageID = tagMessageDetails.MessageId
                        ElseIf tagName = "img" OrElse className = "reply_container" OrElse tagName = "audio" Then
                            Element = Element.parentElement.parentElement
                            If CObj(Element).hasAttribute("classname") AndAlso Element.getAttribute("classname").ToString.Contains("df_reply") Then Element = Element.parentElement
                            If tagName = "img" OrElse tagName = "audio" Then
                                IsAttachedMenu = True
                                ' Further climbs depend on the parent's class: three levels for
                                ' mtable or reply_container, four for forward or reply parts.
                                ' chat-top-icons means a header icon, so no menu is shown.
                                Dim attributeClass As String = Element.parentElement.getAttribute("classname")
                                If Not String.IsNullOrEmpty(attributeClass) Then
                                    If attributeClass.Contains("df_reply") Then Element = Element.parentElement.parentElement
                                    Select Case attributeClass
                                        Case "mtable", "reply_container"
                                            Element = Element.parentElement.parentElement.parentElement
                                        Case "forward_message", "reply_message", "reply_name"
                                            Element = Element.parentElement.parentElement.parentElement.parentElement
                                        Case "chat-top-icons"
                                            Return False
                                    End Select
                                End If
                            End If
                            messageID = Element.getAttribute("id")
                            If String.IsNullOrEmpty(messageID) Then Return False
                            tagMessageDetails = Actions.GetViewlogMessageDetails(vlog, Element)
                            messageID = tagMessageDetails.MessageId
                        ElseIf className = "filename" Then
                            IsAttachedMenu = True
                            messageID = Element.parentElement.parentElement.getAttribute("id")
                            If String.IsNullOrEmpty(messageID) Then Return False
                            messageID = messageID.Replace("c_", "")
                            tagMessageDetails = Actions.GetViewlogMessageDetails(vlog, Element.parentElement.parentElement)
                        ElseIf className = "notify_container" Then
                            messageID = Element.getAttribute("id")
                            messageID = messageID.Replace("c_", "")
                            IsNotify = True
                            tagMessageDetails = Actions.GetViewlogMessageDetails(vlog, Element)
                            dateTime = tagMessageDetails.MessageTime
                        ElseIf Element.parentElement IsNot Nothing AndAlso Element.parentElement.getAttribute("classname") = "reply" Then
                            Return False
                        End If
                End Select

                ' Fallback: use the parent's id. The greybk and whitebk background ids clear it,
                ' so the menu appears without message items.
                If String.IsNullOrEmpty(messageID) AndAlso Element.parentElement IsNot Nothing Then
                    messageID = Element.parentElement.getAttribute("id")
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
                    If tagMessageDetails IsNot Nothing Then
                        ' Messages flagged as oversized files get no menu.
                        If tagMessageDetails.IsLargerFileSize Then
                            Return False
                        End If

                        If dateTime Is Nothing AndAlso tagMessageDetails.MessageTime IsNot Nothing Then
                            dateTime = tagMessageDetails.MessageTime
                        End If

                    End If

                    ' If there is still no time, it is looked up from the parent element.
                    If dateTime Is Nothing Then
                        dateTime = Actions.GetViewlogMessageDetails(vlog, Element.parentElement).MessageTime
                    End If

                    vlog.mnustarredmessage.Visible = True
                    vlog.mnuSepForward.Visible = True
                    vlog.mnuForward.Visible = True

                    ' Quote is offered only when some text is selected in the log.
                    If String.IsNullOrEmpty(vlog.GetSelectedContent) Then
                        vlog.mnuQuoteSelection.Visible = False
                    Else
                        vlog.mnuQuoteSelection.Visible = True
                    End If
                    vlog.mnuReplyMessage.Visible = True
                    ' Private reply starts hidden and is turned on only for group or room messages
                    ' that are not notifications.
                    vlog.mnuReplyPrivateMessage.Visible = False

                    vlog.mnuReactMessage.Visible = True

                    If Not String.IsNullOrEmpty(dateTime) Then
                        ' The log table is chosen from the message date, and the message is looked
                        ' up by id.
                        Dim logDetial = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(ToDateTime(dateTime)), 0, messageID, "", False, False, False, 0)

                        If logDetial IsNot Nothing Then
                            isChatRoom = logDetial.IsChatRoom
                            vlog.IsChatRoom = isChatRoom
                            If (logDetial.IsGroupChat OrElse logDetial.IsChatRoom) AndAlso Not IsNotify Then vlog.mnuReplyPrivateMessage.Visible = True
                        End If
                    End If

                    If tagMessageDetails IsNot Nothing Then
                        isDriveFile = tagMessageDetails.IsDriveFile
                        ' Drive files in chat rooms cannot be forwarded.
                        If isDriveFile Then
                            If isChatRoom Then
                                vlog.mnuForward.Visible = False
                            End If
                        End If
                    End If
                    ' Open-folder and move are added only for attachments that are not drive
                    ' files.
                    If IsAttachedMenu AndAlso Not isDriveFile Then
                        vlog.mnuOpenFileFolder.Visible = True
                        vlog.mnuMoveFile.Visible = True
                    End If
                End If

            Else
                Return False
            End If
            Return True

        Catch ex As Exception
            LogData(ex)
        End Try
        ' Reached only after an exception has been logged.
        Return False
    End Function

#End Region 'End Star Forward ,Delete Chat Menu

End Class
