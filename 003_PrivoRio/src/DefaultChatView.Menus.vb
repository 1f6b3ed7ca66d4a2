' Maps right-clicks in the chat web view to a message context menu, lets the user edit or delete a
' message, finds the last message element, and builds small HTML fragments for file descriptions,
' user photos and log date headers. ShowCURDMenu starts at the event's source element, climbs the
' DOM and rewrites the working class name step by step until it matches a known message kind, then
' passes the resolved MessageDetails to chatForm.ShowEditMessageMenu. EditLastMessage and
' DeleteMessage accept the same element kinds: a msg_body class, a "filename" class, an emotion
' class, or an anchor whose grandparent is msg_body. Both read or set xArg.EditMsgID, so starting
' a new edit, or deleting the message being edited, cancels the edit in progress. The date header
' builders choose Today, Yesterday or a day/month box from the day difference to the current date.
Imports OM.Common

Partial Public Class DefaultChatView
    Implements IChatView

    ''' <summary>
    ''' Returns False when a branch rejects the click, when this method shows a different menu
    ''' itself (close-tabs or the removed-message menu), or when an exception is caught. Otherwise
    ''' it returns True, and that includes elements that match no branch. messageID is written only
    ''' on branches that resolve a message. isPinMessage is set only when the pin branch's menu call
    ''' succeeds.
    ''' </summary>
    Public Function ShowCURDMenu(chatForm As ChatMaster, pEvtObj As mshtml.IHTMLEventObj, ByRef messageID As String, ByRef isPinMessage As Boolean) As Boolean Implements IChatView.ShowCURDMenu
        Try

            ' Starts at the clicked element and climbs at most six levels through tags that the
            ' helper reports as markdown markers, so the class checks below see the message
            ' container rather than a formatting wrapper.
            Dim activeElement As mshtml.IHTMLElement = pEvtObj.srcElement
            For i As Integer = 0 To 5
                If activeElement IsNot Nothing AndAlso StringHelper.IsMarkdownMarkerTag(activeElement) Then
                    activeElement = activeElement.parentElement()
                Else
                    Exit For
                End If
            Next

            ' If the climb ended on Nothing, reading tagName throws and the Catch returns False.
            Dim activeElementName As String = activeElement.tagName.ToUpper

            ' Paragraph and PRE blocks only wrap the text; the class that identifies the message
            ' sits on their parent.
            If activeElementName = "P" OrElse activeElementName = "PRE" Then
                activeElement = activeElement.parentElement
            End If

            ' A missing class attribute becomes an empty string and is trimmed, so the
            ' exact-equality and Contains checks below neither throw nor miss because of stray
            ' spaces.
            Dim divClassName As String = activeElement.getAttribute("classname")

            If divClassName Is Nothing Then
                divClassName = String.Empty
            End If

            If Not divClassName Is Nothing Then
                divClassName = divClassName.Trim
            End If


            ' Stays False unless a branch looks it up; the pin branch passes it on unchanged.
            Dim isOtr As Boolean = False

            ' Clicks on an element with the exact class "middle" get no menu.
            If divClassName = "middle" Then
                Return False
            End If
            ' Captured before the rewrites below. The vc_link branch clears it so that a link
            ' inside a vc_container does not take the anchor path.
            Dim tagName As String = activeElement.tagName.ToLower()
            ' A reply name or room id whose grandparent is a vc_container is redirected to its
            ' parent and handled as a vc_container.
            If divClassName = "reply_name" OrElse divClassName = "room-id" Then
                Dim ancestor = activeElement.parentElement.parentElement
                If ancestor.className.Contains("vc_container") Then
                    divClassName = "vc_container"
                    activeElement = activeElement.parentElement
                End If
            ElseIf divClassName = "vc_link" Then
                ' A vc_link three levels under a vc_container: the working element becomes its
                ' grandparent.
                Dim ancestor = activeElement.parentElement.parentElement.parentElement
                If ancestor.className.Contains("vc_container") Then
                    activeElement = activeElement.parentElement.parentElement
                    divClassName = "vc_container"
                    tagName = String.Empty
                End If
            End If

            ' Clicks inside a file description (the wrapper built by GetFileDescriptionHtml) move
            ' to the parent. When that parent is a reply_container, the climb goes two more
            ' levels. The class is then read again, lowercased.
            If divClassName.Contains("file-description") Then
                activeElement = activeElement.parentElement
                If activeElement.className.Contains("reply_container") Then
                    activeElement = activeElement.parentElement.parentElement
                End If
                divClassName = activeElement.getAttribute("className").ToString.Trim.ToLower
            End If


            ' Every notify-context variant collapses to "notify_container" so it reaches the
            ' shared media/container branch with the notify flag set. Nickname and msg_notify
            ' elements sit two levels under the container; a plain notify element sits one level
            ' under it.
            If divClassName.Contains("notify-context") Then
                If divClassName.Contains("msg_notify") OrElse divClassName.Contains("nickname") Then
                    Dim ancestor = activeElement.parentElement.parentElement
                    If ancestor.className.Contains("notify_container") Then
                        activeElement = activeElement.parentElement.parentElement
                        divClassName = "notify_container"
                    End If
                ElseIf divClassName.Contains("notify_container") Then

                    divClassName = "notify_container"
                ElseIf divClassName.Contains("notify") Then
                    Dim ancestor = activeElement.parentElement
                    If ancestor.className.Contains("notify_container") Then
                        activeElement = activeElement.parentElement
                        divClassName = "notify_container"
                    End If
                End If
            End If
            ' Fetched once and used for exact membership tests in the pin and poll branches.
            Dim pinMessageClassNames = BrowserHelper.GetPinMessageClassNames()
            Dim pollMessageClassNames = BrowserHelper.GetPollMessageClassNames()

            ' An anchor inside pin-desc is replaced by the pin-desc element. Its raw tag name is
            ' taken unlowered, so the lowercase "a" test below no longer matches and the pin
            ' branch handles the click.
            If tagName.Equals("a") AndAlso activeElement.parentElement.className = "pin-desc" Then
                activeElement = activeElement.parentElement
                tagName = activeElement.tagName
                divClassName = activeElement.className
            End If

            ' Removes the pin-full modifier so the exact lookup in the pin class names matches.
            ' For example, "X pin-full" becomes "X".
            If Not String.IsNullOrEmpty(divClassName) AndAlso divClassName.Contains("pin-full") Then
                divClassName = divClassName.Replace("pin-full", "").Trim()
            End If

            ' For an anchor, the message element is two levels up, or five levels up when that
            ' level is a forward_message. An empty message id aborts with False.
            If tagName.Equals("a") Then
                Dim anchorParent As mshtml.IHTMLElement = activeElement.parentElement.parentElement
                If anchorParent.className.Contains("forward_message") Then anchorParent = anchorParent.parentElement.parentElement.parentElement

                Dim msgDetails As MessageDetails = GetMessageDetails(chatForm, anchorParent)
                messageID = msgDetails.MessageId
                If String.IsNullOrEmpty(messageID) Then
                    Return False
                End If
                isOtr = IsOTRMessage(chatForm, messageID)
                ' The positional booleans follow the named variables in the media branch: fifth is
                ' the file/image flag, sixth is OTR, and the last two are the vc and notify flags.
                chatForm.ShowEditMessageMenu(msgDetails.MessageId, msgDetails.MessageTime, msgDetails.DisplayName, msgDetails.ReadClassName, False,
                                                 isOtr, False, False, msgDetails)
            ElseIf (divClassName IsNot Nothing) AndAlso (divClassName.ToLower.Contains("msg_body") OrElse divClassName.ToString.Contains("icon-emoji")) Then
                ' When the body has no inner text, the details come from a document re-parsed from
                ' the element's outer HTML instead of from the live element. An icon-emoji element
                ' first moves up two levels.
                If activeElement.innerText Is Nothing Then
                    If divClassName.ToString.Contains("icon-emoji") Then
                        activeElement = activeElement.parentElement.parentElement
                    End If
                    Dim msgDetails As MessageDetails = GetMessageDetails(chatForm, chatForm.GetIHtmlDocument(activeElement.outerHTML))
                    messageID = msgDetails.MessageId
                    isOtr = IsOTRMessage(chatForm, messageID)
                    chatForm.ShowEditMessageMenu(msgDetails.MessageId, msgDetails.MessageTime, msgDetails.DisplayName, msgDetails.ReadClassName, False,
                                                 isOtr, False, False, msgDetails)
                ElseIf activeElement.innerText.Equals("This message has been removed") Then
                    ' The removed-message placeholder gets the receive menu at the event's client
                    ' coordinates instead of the edit menu.
                    chatForm.mnuChatReceive.Show(chatForm.webChat, New Point(pEvtObj.clientX, pEvtObj.clientY))
                    Return False
                Else
                    Dim msgDetails As MessageDetails = GetMessageDetails(chatForm, activeElement)
                    messageID = msgDetails.MessageId
                    isOtr = IsOTRMessage(chatForm, messageID)
                    ' The file flag is decided from the element's markup rather than from its
                    ' class.
                    Dim isSentFile As Boolean = HtmlHelper.IsSentFile(activeElement.outerHTML)
                    If chatForm.ShowEditMessageMenu(msgDetails.MessageId, msgDetails.MessageTime, msgDetails.DisplayName, msgDetails.ReadClassName,
                                                 isSentFile, isOtr, False, False,
                                                 msgDetails) Then

                    Else
                        Return False
                    End If
                End If
            ElseIf divClassName.Contains("my-user-photo") Then
                ' The close-chat key is the parent's id with "profile_" removed, so "profile_abc"
                ' gives "abc". The close-tabs menu then opens at the event position.
                CLOSECHAT_KEY = CStr(activeElement.parentElement.getAttribute("id")).Replace("profile_", "")
                chatForm.mnuCloseTabs.Show(chatForm.webChat, pEvtObj.x, pEvtObj.y)
                Return False
            ElseIf divClassName.Contains("user-name") Then
                ' Same as above, but the id is taken from the grandparent and the "tab_" prefix is
                ' removed.
                CLOSECHAT_KEY = CStr(activeElement.parentElement.parentElement.getAttribute("id")).Replace("tab_", "")
                chatForm.mnuCloseTabs.Show(chatForm.webChat, pEvtObj.x, pEvtObj.y)
                Return False
            ElseIf tagName = "img" OrElse divClassName = "forward_message" OrElse divClassName = "vc_container" OrElse divClassName = "notify_container" OrElse divClassName = "reply_message" OrElse
                   divClassName = "reply_name" OrElse divClassName = "reply_container" OrElse tagName = "audio" OrElse tagName = "td" Then
                ' Images, audio, table cells and the normalised container kinds all share this
                ' path to the enclosing message element.
                Dim isVC As Boolean = divClassName.Equals("vc_container")
                Dim isImage As Boolean = False
                ' Image or audio clicks set the file flag. Inside a vc-lbox wrapper, the element
                ' steps up and the wrapper's parent class is examined instead.
                If tagName = "img" OrElse tagName = "audio" Then
                    isImage = True
                    Dim subClassName As String = activeElement.parentElement.getAttribute("classname")

                    If Not String.IsNullOrEmpty(subClassName) Then
                        If subClassName = "vc-lbox" Then
                            activeElement = activeElement.parentElement
                            subClassName = activeElement.parentElement.className
                        End If
                        If subClassName.Contains("vc_container") Then
                            '  warning 正在加载中的图片不能删除
                            isImage = False
                        ElseIf subClassName.Contains("reply_message") Then
                            ' Media inside a reply_message moves one level up before the generic
                            ' climb below.
                            activeElement = activeElement.parentElement
                        End If
                    End If
                End If

                ' notify_container and reply_container keep the current element. Every other kind
                ' climbs three levels and re-reads the class, which the second climb then
                ' inspects.
                Dim isNotify As Boolean = False
                If divClassName = "notify_container" Then
                    isNotify = True
                ElseIf divClassName = "reply_container" Then
                Else
                    activeElement = activeElement.parentElement.parentElement.parentElement
                    divClassName = activeElement.getAttribute("classname")
                End If

                ' The second climb depends on the class just read: forward, reply and reply_name
                ' go up three more levels, table and reply_container go up two, and chat-top-icons
                ' is rejected. For example, a forwarded image climbs 3 + 3 = 6 levels in total.
                If divClassName = "forward_message" OrElse divClassName = "reply_message" OrElse divClassName = "reply_name" Then
                    activeElement = activeElement.parentElement.parentElement.parentElement
                ElseIf divClassName = "table" OrElse divClassName = "reply_container" Then
                    activeElement = activeElement.parentElement.parentElement
                ElseIf divClassName = "chat-top-icons" Then
                    Return False
                End If

                ' The resolved element must carry an id; the id is then replaced by the one found
                ' in the message details.
                messageID = activeElement.getAttribute("id")
                If String.IsNullOrEmpty(messageID) Then Return False
                divClassName = activeElement.getAttribute("classname")
                Dim msgDetails As MessageDetails = GetMessageDetails(chatForm, activeElement)
                messageID = msgDetails.MessageId
                isOtr = IsOTRMessage(chatForm, messageID)
                If chatForm.ShowEditMessageMenu(msgDetails.MessageId, msgDetails.MessageTime, msgDetails.DisplayName, msgDetails.ReadClassName,
                                                isImage, isOtr, isVC, isNotify, msgDetails) Then

                Else
                    Return False
                End If

            ElseIf divClassName = "filename" Then
                ' For a file name, the message element is the grandparent, and the file flag is
                ' always True.
                messageID = activeElement.parentElement.parentElement.getAttribute("id")
                If String.IsNullOrEmpty(messageID) Then Return False

                Dim msgDetails As MessageDetails = GetMessageDetails(chatForm, activeElement.parentElement.parentElement)
                messageID = msgDetails.MessageId
                isOtr = IsOTRMessage(chatForm, messageID)
                If chatForm.ShowEditMessageMenu(msgDetails.MessageId, msgDetails.MessageTime, msgDetails.DisplayName, msgDetails.ReadClassName,
                                                True,
                                                isOtr, False, False,
                                                msgDetails) Then

                Else
                    Return False
                End If

            ElseIf pinMessageClassNames.Contains(divClassName) Then
                ' When the pin-message container itself was clicked, it is swapped for its first
                ' LI descendant. The parent of the chosen element is then treated as the pinned
                ' message.
                If activeElement.className = "pin-message" Then
                    For Each childElement As mshtml.IHTMLElement In activeElement.all
                        If childElement.tagName.ToUpper() = "LI" Then
                            activeElement = childElement
                            Exit For
                        End If
                    Next
                End If

                activeElement = activeElement.parentElement

                ' The pinned message id comes from the mid attribute, not from the message
                ' details, and is kept as read.
                messageID = activeElement.getAttribute("mid")

                Dim msgDetails As MessageDetails = GetMessageDetails(chatForm, activeElement)

                If msgDetails.MessageId Is Nothing Then
                    Return False
                End If

                If Not chatForm.ShowEditMessageMenu(msgDetails.MessageId, msgDetails.MessageTime, msgDetails.DisplayName, msgDetails.ReadClassName,
                                                        False,
                                                        isOtr, False, False,
                                                        msgDetails) Then
                    Return False
                Else
                    isPinMessage = True
                End If
            ElseIf pollMessageClassNames.Contains(divClassName) Then

                ' Polls resolve to the nearest ancestor that the helper matches against
                ' "msg_body". They are flagged as polls before the menu is built.
                activeElement = BrowserHelper.GetParentElement(activeElement, "msg_body")
                If activeElement Is Nothing Then
                    Return False
                End If
                Dim msgDetails As MessageDetails = GetMessageDetails(chatForm, activeElement)
                If msgDetails.MessageId Is Nothing Then
                    Return False
                End If
                msgDetails.IsPollMessage = True
                messageID = msgDetails.MessageId
                If chatForm.ShowEditMessageMenu(msgDetails.MessageId, msgDetails.MessageTime, msgDetails.DisplayName, msgDetails.ReadClassName,
                                                         False,
                                                         isOtr, False, False,
                                                         msgDetails) Then

                Else
                    Return False
                End If
            ElseIf Not (activeElement.parentElement Is Nothing) AndAlso activeElement.parentElement.getAttribute("classname") = "reply" Then
                Return False
            End If

            Return True
        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A message counts as OTR when its bullet element "b_" plus the id has a class containing
    ''' lock_bullet. For example, id 42 looks up b_42. A missing bullet, an empty class or any
    ''' exception gives False.
    ''' </summary>
    Private Function IsOTRMessage(chatForm As ChatMaster, messageID As String)
        Try
            If chatForm.webChat.Document.GetElementById("b_" & messageID) IsNot Nothing Then
                Dim className As String = chatForm.webChat.Document.GetElementById("b_" & messageID).GetAttribute("classname")
                If Not String.IsNullOrEmpty(className) AndAlso className.Contains("lock_bullet") Then
                    Return True
                End If
            End If

            Return False

        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Loads an editable message into the send box and marks it as selected. Any edit already in
    ''' progress is cancelled first, even when the element turns out not to be editable or is the
    ''' removed placeholder.
    ''' </summary>
    Public Sub EditLastMessage(xArg As ExtendsChatArgs, chatForm As ChatMaster, element As HtmlElement) Implements IChatView.EditLastMessage
        Try
            If element Is Nothing Then Return

            If Not xArg.EditMsgID.Equals("") Then chatForm.CancelEditMessage()

            Dim messageContent As String = element.InnerHtml
            Dim strHtml As String
            Dim classname As String = element.GetAttribute("classname").Trim.ToLower
            If element.InnerHtml.Equals("This message has been removed") Then Return

            ' Cleared before the acceptance test, so an element that is not editable leaves no
            ' stale reply.
            xArg.ReplyMessage = String.Empty
            If classname.Contains("msg_body") OrElse classname = "filename" OrElse classname.StartsWith("emotion") OrElse
               (element.TagName.Equals("A") AndAlso element.Parent.Parent.GetAttribute("classname").Trim.ToLower = "msg_body") Then

                chatForm.SetChatBlurToBodyClass(xArg, True)
                ' The edit target depends on the element. An emotion DIV uses its parent and the
                ' parent's raw HTML. An anchor uses its grandparent and that element's plain text.
                ' Any other element is used itself.
                If (classname.StartsWith("emotion")) AndAlso element.TagName = "DIV" Then
                    messageContent = element.Parent.InnerHtml
                    xArg.EditMsgID = element.Parent.GetAttribute("id")
                    ' Adding " select-message" to the class marks the edited message in the view,
                    ' and EditMsgID records its id for later cancel or delete checks.
                    element.Parent.SetAttribute("classname", element.Parent.GetAttribute("classname") & " select-message")
                    strHtml = messageContent
                ElseIf element.TagName.Equals("A") Then
                    messageContent = element.Parent.Parent.InnerText
                    xArg.EditMsgID = element.Parent.Parent.GetAttribute("id")
                    element.Parent.Parent.SetAttribute("classname", element.Parent.Parent.GetAttribute("classname") & " select-message")
                    strHtml = messageContent
                Else
                    ' Keeps the unconverted markup so the reply fallback below can parse it.
                    strHtml = messageContent
                    ' Preference order for the text: markdown PRE data first. Then, when the
                    ' markup has links or a file class and no reply container, the first PRE's
                    ' inner text. Otherwise the first PRE's inner HTML.
                    Dim strText As String = StringHelper.GetFirstPreTagDataMd(element)
                    If Not String.IsNullOrEmpty(strText) Then
                        messageContent = strText
                    Else
                        If messageContent.ToLower.Contains("</a") OrElse messageContent.ToLower.Contains("class=""file """) Then
                            If Not messageContent.Contains("class=""reply_container""") Then
                                messageContent = StringHelper.GetFirstPreTagInnerText(element)
                            Else
                                messageContent = StringHelper.GetFirstPreTagInnerHtml(element)
                            End If
                        Else
                            messageContent = StringHelper.GetFirstPreTagInnerHtml(element)
                        End If
                    End If
                    xArg.EditMsgID = element.GetAttribute("id")
                    element.SetAttribute("classname", element.GetAttribute("classname") & " select-message")
                End If
                ' The send box is emptied before the converted text is appended, so only the
                ' edited message appears in it.
                chatForm.txtSend.Text = String.Empty
                messageContent = StringHelper.RemoveImportantIcon(messageContent)
                messageContent = StringHelper.ReplaceHtmlEmojiToSymbol(messageContent)
                messageContent = StringHelper.ReplaceEmojiCodeToUniCode(messageContent)
                messageContent = StringHelper.ReplaceVblfToVbcrlf(messageContent)
                ' A line break directly before an emotion DIV is dropped, so the emoji stays on
                ' the preceding line.
                messageContent = messageContent.Replace(vbCrLf & "<DIV class=emotion>", "<DIV class=emotion>")
                messageContent = StringHelper.ReplacePREToEmpty(messageContent)
                ' The reply HTML is asked from the page script getreplyhtml first; only an empty
                ' result falls back to extracting it from the saved markup.
                xArg.ReplyMessage = chatForm.webChat.Document.InvokeScript("getreplyhtml", New String() {xArg.EditMsgID})
                If String.IsNullOrEmpty(xArg.ReplyMessage) Then xArg.ReplyMessage = StringHelper.GetReplyMessage(strHtml)
                ' The reply block is removed from the text before the entity and anchor clean-up,
                ' so quoted content is not edited.
                messageContent = StringHelper.ReplaceReplyMessageToEmpty(messageContent)
                messageContent = StringHelper.ReplaceBRamp(messageContent)
                messageContent = StringHelper.ReplaceGTamp(messageContent)
                messageContent = StringHelper.ReplaceLTamp(messageContent)
                messageContent = RemoveAnchorTag(messageContent)
                chatForm.txtSend.AppendText(messageContent)
                xArg.EditContent = messageContent
                ' The box's current colour is captured before the edit background is applied.
                xArg.SendBoxBackColor = chatForm.txtSend.BackColor
                chatForm.ChangeSendBoxBGForEdit(True)
                chatForm.SetSendFocus(False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation and returns True only when the user confirms. deleteID is the element
    ''' id, and messageID is the second "_"-separated segment of it. For example, "m_123" gives
    ''' "123" and "m_12_3" gives "12". An id without "_" throws and returns False.
    ''' </summary>
    Public Function DeleteMessage(xArg As ExtendsChatArgs, chatForm As ChatMaster, activeElement As HtmlElement, ByRef messageID As String, ByRef deleteID As String, ByRef deleteInDb As Boolean,
                           Optional ByRef tableName As String = "") As Boolean Implements IChatView.DeleteMessage
        Try
            If activeElement Is Nothing Then Return False


            Dim classname As String = activeElement.GetAttribute("classname").Trim.ToLower
            If classname.Contains("msg_body") OrElse classname = "filename" OrElse classname.StartsWith("emotion") OrElse
               (activeElement.TagName.Equals("A") AndAlso activeElement.Parent.Parent.GetAttribute("classname").Trim.ToLower = "msg_body") Then

                If MessageBox.Show(ChangeLanguageForText("Are you sure to remove this message ?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = DialogResult.Yes Then

                    deleteID = activeElement.GetAttribute("id")
                    ' Children without an id fall back to their parent's id.
                    If deleteID.Equals("") Then deleteID = activeElement.Parent.GetAttribute("id")

                    messageID = deleteID.Split(New Char() {"_"})(1)
                    Dim bulletEle As HtmlElement = chatForm.webChat.Document.GetElementById(String.Format("b_{0}", messageID))
                    If bulletEle IsNot Nothing Then
                        ' The message's bullet switches to the edit-bullet style, and its first
                        ' image to the delete class.
                        bulletEle.SetAttribute("className", "bullet edit_bullet")
                        bulletEle.GetElementsByTagName("img")(0).SetAttribute("className", "delete")
                    End If

                    ' Deleting the message that is being edited also cancels the edit.
                    If (xArg.EditMsgID.Equals(deleteID)) Then chatForm.CancelEditMessage()

                    Dim messageElement As HtmlElement = chatForm.webChat.Document.GetElementById(deleteID)
                    If messageElement IsNot Nothing Then
                        Dim strDate As String = StringHelper.GetMessageDate(messageElement.OuterHtml)
                        ' When the message markup holds a date, the log table name for that date
                        ' is returned through tableName.
                        If Not String.IsNullOrEmpty(strDate) Then tableName = OMLOGDB.CTableName(ToDateTime(strDate))
                    End If

                    If messageElement IsNot Nothing Then
                        ' The message is replaced locally by the removed placeholder, and
                        ' deleteInDb is set, only when Is_Above_1_9_40_Server is false, server log
                        ' saving is off, the chat is secure, or the client is a peer client.
                        ' Otherwise deleteInDb keeps its incoming value.
                        If Not Is_Above_1_9_40_Server() OrElse Not SAVE_LOG_ON_SERVER OrElse
                            chatForm.IsSecureChat(xArg) OrElse ExClient.Client.IsPeerClient Then
                            messageElement.InnerText = "This message has been removed"
                            messageElement.Style = GetDeleteMessageInlineStyle()
                            deleteInDb = True
                        End If
                    End If

                    Return True
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' True when the class text contains msg_body. A Nothing argument throws, is caught, and
    ''' returns False.
    ''' </summary>
    Public Function IsMatchCss(cssName As String) As Boolean Implements IChatView.IsMatchCss
        Try
            If cssName.Contains("msg_body") Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    Public Function GetLastMessageElement(chatForm As ChatMaster, xArg As ExtendsChatArgs) As HtmlElement Implements IChatView.GetLastMessageElement
        Dim element As HtmlElement = Nothing
        Try
            ' The candidate is the div two before the count: with 10 divs it reads index 8. A
            ' "status" div steps back to index 7, and "msg_leftgc" steps back to index 5. The
            ' replacement is returned without being classified again and may be Nothing.
            Dim lastDiv As Short = ICHAT_TABS.GetDivCount(chatForm, xArg)
            element = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, Convert.ToInt16(lastDiv - 2))
            If element Is Nothing Then Return Nothing

            Dim classname As String = element.GetAttribute("classname").Trim.ToLower
            Select Case classname.ToLower
                ' A retry-file element is returned as found.
                Case "retryfile"
                    Return element

                Case "status"
                    element = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, Convert.ToInt16(lastDiv - 3))

                Case "msg_leftgc"
                    element = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, Convert.ToInt16(lastDiv - 5))
            End Select

        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return element
    End Function

    Public Function GetReplyMessageColor(Optional wantThemeColor As Boolean = True) As ReplyMessageColorArguments Implements IChatView.GetReplyMessageColor
        Try
            ' Colours come from the current template. Passing False returns Nothing.
            If wantThemeColor Then
                Return New ReplyMessageColorArguments() With {
                    .BgColor = FromColor(Template.REPLY_BG_COLOR),
                    .DisplayNameColor = FromColor(Template.FORE_COLOR),
                    .MessageColor = FromColor(Template.FORE_COLOR)
                    }
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function GetForwardMessageColor(Optional wantThemeColor As Boolean = True) As ReplyMessageColorArguments Implements IChatView.GetForwardMessageColor
        Try
            If wantThemeColor Then
                ' Same template colours as the reply version, but without a display-name colour.
                Return New ReplyMessageColorArguments() With {
                .BgColor = FromColor(Template.REPLY_BG_COLOR),
                .MessageColor = FromColor(Template.FORE_COLOR)
            }
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function GetFileDescriptionHtml(description As String) As String Implements IChatView.GetFileDescriptionHtml
        Dim result As String = String.Empty
        Try
            ' Empty input gives an empty string. Otherwise the text is converted for display,
            ' angle-bracket entities are handled, highlight spans are removed, and the result is
            ' wrapped in the file-description/PRE structure that ShowCURDMenu climbs out of.
            If Not String.IsNullOrEmpty(description) Then
                description = StringHelper.ReplaceMessageForDisplay(description)
                description = StringHelper.ReplaceLTamp(description)
                description = StringHelper.ReplaceGTamp(description)
                description = StringHelper.RemoveHighlightSpanTag(description)
                result = String.Format("<div class='file-description'><pre>{0}</pre></div>", description)
            End If
        Catch exception As Exception
            LogData(exception)
        End Try
        Return result
    End Function

    Public Function GetUserProfileHtml(U As LUser, displayName As String) As String Implements IChatView.GetUserProfileHtml
        Try
            ' Wraps the helper's user image in a uphoto div. Any exception is logged and Nothing
            ' is returned.
            Return String.Format("<div class='uphoto'>{0}</div>", HtmlHelper.GetUserImage(U, "middle", "", displayName, True))
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the class name unchanged, whatever isGroupChat is.
    ''' </summary>
    Public Function GetBulletNewClassName(className As String, isGroupChat As Boolean) As String Implements IChatView.GetBulletNewClassName
        Try
            Return className
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Function GetViewLogDateHeaderBox(dt As DateTime) As String Implements IChatView.GetViewLogDateHeaderBox
        Dim result As String
        ' The difference is taken between date parts only: 0 gives Today, 1 gives Yesterday, and
        ' anything else, including future dates (negative), gives a day/month box. All three cases
        ' start with a separator and the dd/MM/yyyy date, whose "/" is the culture's date
        ' separator.
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                result = "<div class='sep'></div><div class=""logdateorange"">" & dt.ToString("dd/MM/yyyy") & "</div><div class=""logdate"">" & "<div class=""todaylogdateheader"">" & "<div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div></div></div>"

            Case 1
                result = "<div class='sep'></div><div class=""logdateorange"">" & dt.ToString("dd/MM/yyyy") & "</div><div class=""logdate"">" & "<div class=""logdateheader"">" & "<div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div></div></div>"

            Case Else
                result = "<div class='sep'></div><div class=""logdateorange"">" & dt.ToString("dd/MM/yyyy") & "</div><div class=""logdate"">" & "<div class=""logdateheader"">" & "<div class=""datebox""><span class=""datefont"">" & dt.ToString("dd") & "<br></span><span class=""monthfont"">" & ToDateHeaderFormat(dt) & "</span></div></div></div>"
        End Select
        Return result
    End Function

    Public Function GetViewLogSearchDateHeaderBox(dt As DateTime) As String Implements IChatView.GetViewLogSearchDateHeaderBox
        Dim result As String
        ' Same day-difference choice as the log header, but only the box is returned, without the
        ' separator or the full date line.
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                result = "<div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div>"

            Case 1
                result = "<div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div>"

            Case Else
                result = "<div class=""datebox""><span class=""datefont"">" & dt.ToString("dd") & "<br></span><span class=""monthfont"">" & ToDateHeaderFormat(dt) & "</span></div>"
        End Select
        Return result
    End Function
End Class
