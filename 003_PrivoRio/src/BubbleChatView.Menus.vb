' Builds the right-click menus and the edit-in-place action for chat bubbles shown in an MSHTML
' web view. ShowCURDMenu and ShowViewLogCURDMenu both start from the element under the mouse and
' climb the DOM by tag name and class name until they reach the element that holds the message id.
' They then fetch details through Actions and either call the chat form's ShowEditMessageMenu or
' set the log viewer's menu items themselves, passing the found id back through the ByRef
' messageID. ShowViewPhotoMenu prepares the photo and profile entries before the tab menu opens.
' EditLastMessage copies a bubble's text into the send box and marks that bubble as selected.
Imports OM.Common

Partial Public Class BubbleChatView
    Implements IChatView


    ''' <summary>
    ''' Returns True when the walk reaches the end of the method without an early exit. Branches
    ''' that open their own menu, such as the removed-message, photo and user-name ones, return
    ''' False so the caller does not add the message menu.
    ''' </summary>
    Public Function ShowCURDMenu(ByVal chatForm As ChatMaster, ByVal pEvtObj As mshtml.IHTMLEventObj, ByRef messageID As String, ByRef isPinMessage As Boolean) As Boolean Implements IChatView.ShowCURDMenu
        Dim isMeetingContainer As Boolean = False
        Dim isNotificationContainer As Boolean = False

        ' Every step below reads parentElement chains without null checks; any exception is
        ' swallowed by the Catch, and the method returns False.
        Try
            Dim pE As mshtml.IHTMLElement = pEvtObj.srcElement
            Dim n As Integer = 0

            ' Steps out of markdown formatting wrappers, at most six levels, so that a click on
            ' bold or italic text still reaches the content element.
            Do While pE IsNot Nothing AndAlso n < 6 AndAlso StringHelper.IsMarkdownMarkerTag(pE)
                pE = pE.parentElement
                n = n + 1
            Loop

            ' Paragraph, pre and list elements sit directly inside the bubble, and LI sits one
            ' level deeper. For example, a click on LI goes LI to UL to the bubble.
            Select Case pE.tagName.ToUpper()
                Case "P", "PRE", "UL"
                    pE = pE.parentElement
                Case "LI"
                    pE = pE.parentElement.parentElement
            End Select

            Dim eClass As String = pE.getAttribute("className")

            If eClass Is Nothing Then eClass = String.Empty

            ' A "middle" element is not a message, so no menu is shown.
            If eClass = "middle" Then
                Return False
            End If
            Dim isLock As Boolean = False
            ' The lock bullet marker is carried into ShowEditMessageMenu as isLock. Later branches
            ' may also set it from nearby HTML.
            If pE.innerHTML IsNot Nothing AndAlso pE.innerHTML.Contains("bullet bullet lock_bullet") Then
                isLock = True
            End If
            eClass = eClass.ToString().ToLower()
            ' Emotion-edit and file-description parts belong to their parent bubble. Inside a
            ' reply container, the bubble is two levels higher still.
            If eClass.Contains("edit-bubble-emotion") OrElse eClass.Contains("file-description") Then
                pE = pE.parentElement
                If pE.className.Contains("reply_container") Then
                    pE = pE.parentElement.parentElement
                End If
                eClass = pE.getAttribute("className")
            End If

            ' The reread class can be Nothing or padded with spaces, so it is trimmed and
            ' defaulted before the string comparisons that follow.
            If Not String.IsNullOrEmpty(eClass) Then
                eClass = eClass.Trim()
            End If
            If eClass Is Nothing Then eClass = String.Empty

            ' tn is kept in lowercase because the branches below compare against "a", "img",
            ' "audio" and "td".
            Dim tn As String = pE.tagName.ToLower()

            ' A reply name or room id inside a meeting block is rewritten to "vc_container", so
            ' that the media branch later treats it as a meeting container.
            If eClass = "reply_name" OrElse eClass = "room-id" Then
                If pE.parentElement.parentElement.className.Contains("vc_container") Then
                    eClass = "vc_container"

                    pE = pE.parentElement
                End If
            ElseIf eClass = "vc_link" Then
                ' Clearing tn stops the anchor branch from taking a meeting link; the click is
                ' routed to the container branch instead.
                If pE.parentElement.parentElement.parentElement.className.Contains("vc_container") Then
                    pE = pE.parentElement.parentElement
                    eClass = "vc_container"
                    tn = String.Empty
                End If
            ElseIf eClass = "message-data-name" OrElse eClass = "message-data-time" Then
                pE = pE.parentElement.parentElement
                eClass = pE.className
            End If

            ' All parts of a notification are folded into "notify_container" on the container
            ' element, so that one branch handles them and flags isNotificationContainer.
            If eClass.Contains("notify-context") Then
                If eClass.Contains("msg_notify") OrElse eClass.Contains("nickname") Then
                    If pE.parentElement.parentElement.className.Contains("notify_container") Then
                        pE = pE.parentElement.parentElement
                        eClass = "notify_container"
                    End If
                ElseIf eClass.Contains("notify_container") Then
                    eClass = "notify_container"
                ElseIf eClass.Contains("notify") AndAlso pE.parentElement.className.Contains("notify_container") Then
                    pE = pE.parentElement
                    eClass = "notify_container"
                End If
            End If

            ' These lists are read once per call and used for the pin and poll checks further
            ' down.
            Dim fullPinClassNames() = BrowserHelper.GetPinMessageClassNames()
            Dim pollClassNames() = BrowserHelper.GetPollMessageClassNames()


            ' A link inside a pin description is handled as the pin description itself, not as an
            ' ordinary message link.
            If tn.Equals("a") AndAlso pE.parentElement.className = "pin-desc" Then
                pE = pE.parentElement
                tn = pE.tagName
                eClass = pE.className
            End If

            ' Removing the "pin-full" modifier leaves a class that can be compared exactly against
            ' the pin class list.
            If Not String.IsNullOrEmpty(eClass) AndAlso eClass.Contains("pin-full") Then
                eClass = eClass.Replace("pin-full", "").Trim()
            End If

            ' For a link, the message element is two levels up. A forwarded message adds three
            ' more levels, which leads to the outer message.
            If tn.Equals("a") Then
                Dim mpEl As mshtml.IHTMLElement = pE.parentElement.parentElement
                If mpEl.className.Contains("forward_message") Then
                    mpEl = mpEl.parentElement.parentElement.parentElement
                End If
                Dim msgDetail = Actions.GetMessageDetails(chatForm, mpEl)
                messageID = msgDetail.MessageId
                If String.IsNullOrEmpty(messageID) Then Return False
                If pE.parentElement.parentElement.outerHTML.Contains("lock_bullet") Then
                    isLock = True
                End If
                chatForm.ShowEditMessageMenu(msgDetail.MessageId, msgDetail.MessageTime, msgDetail.DisplayName, msgDetail.ReadClassName, False, isLock, False, False, msgDetail)
            Else
                Dim isImage As Boolean
                ' Covers bubble classes that ClassContains recognises, as well as emoji icons.
                If eClass IsNot Nothing AndAlso (ClassContains(eClass.ToString()) OrElse eClass.ToString().Contains("icon-emoji")) Then
                    ' A Nothing innerText means the bubble holds only images, for example emojis.
                    ' Its details come from the emoji's grandparent, or from an element built out
                    ' of the bubble's outer HTML.
                    If pE.innerText Is Nothing Then
                        Dim msgDetail As MessageDetails = Nothing
                        If eClass.ToString().Contains("icon-emoji") Then
                            pE = pE.parentElement
                            msgDetail = Actions.GetMessageDetails(chatForm, pE.parentElement)
                        ElseIf pE.innerHTML.Contains("class=""icon-emoji") Then
                            Dim mDivPE As mshtml.IHTMLElement = chatForm.GetIHtmlDocument(pE.outerHTML)
                            msgDetail = Actions.GetMessageDetails(chatForm, mDivPE)
                        End If
                        messageID = msgDetail.MessageId
                        chatForm.ShowEditMessageMenu(msgDetail.MessageId, msgDetail.MessageTime, msgDetail.DisplayName, msgDetail.ReadClassName, False, isLock, False, False, msgDetail)
                    ElseIf pE.innerText.Trim().Equals("This message has been removed") OrElse pE.innerHTML.Contains("delete-bubble-emotion") Then
                        chatForm.mnuChatReceive.Show(chatForm.webChat, New Point(pEvtObj.clientX, pEvtObj.clientY))
                        Return False
                    Else
                        Dim msgDetail = Actions.GetMessageDetails(chatForm, pE)
                        If msgDetail.MessageId Is Nothing Then Return False
                        ' The file flag comes from the bubble's outer HTML and selects
                        ' file-specific entries in ShowEditMessageMenu.
                        Dim isFile = HtmlHelper.IsSentFile(pE.outerHTML)
                        messageID = msgDetail.MessageId
                        If pE.innerHTML.Contains("lock_bullet") Then
                            isLock = True
                        End If

                        If Not chatForm.ShowEditMessageMenu(msgDetail.MessageId, msgDetail.MessageTime, msgDetail.DisplayName, msgDetail.ReadClassName, isFile, isLock, False, False, msgDetail) Then
                            Return False
                        End If
                    End If
                ElseIf eClass.Contains("my-user-photo") Then
                    ' The parent id has the form "profile_<key>". For example, "profile_abc"
                    ' yields "abc", which is stored in CLOSECHAT_KEY for the tab menu handlers.
                    CLOSECHAT_KEY = CStr(pE.parentElement.getAttribute("id")).Replace("profile_", "")
                    Dim xArgTT As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(CLOSECHAT_KEY)
                    ShowViewPhotoMenu(chatForm, xArgTT, pE)
                    chatForm.mnuCloseTabs.Show(chatForm.webChat, pEvtObj.x, pEvtObj.y)
                    Return False
                ElseIf eClass.Contains("user-name") Then
                    ' For a user name, the tab element is two levels up, and its id has the form
                    ' "tab_<key>".
                    CLOSECHAT_KEY = CStr(pE.parentElement.parentElement.getAttribute("id")).Replace("tab_", "")
                    Dim xArgTT As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(CLOSECHAT_KEY)
                    ShowViewPhotoMenu(chatForm, xArgTT, pE.parentElement)
                    chatForm.mnuCloseTabs.Show(chatForm.webChat, pEvtObj.x, pEvtObj.y)
                    Return False
                ElseIf (tn = "img" OrElse eClass = "forward_message" OrElse eClass = "vc_container" OrElse eClass = "notify_container" OrElse eClass = "reply_message" OrElse eClass = "reply_name" OrElse eClass = "reply_container" OrElse tn = "audio" OrElse tn = "td") Then
                    isMeetingContainer = eClass.Equals("vc_container")
                    ' Images and audio count as media unless they sit in a meeting block. A
                    ' "vc-lbox" wrapper is stepped over before the grandparent class is checked.
                    If tn = "img" OrElse tn = "audio" Then
                        isImage = True
                        Dim parentClass As String = pE.parentElement.getAttribute("classname")
                        If Not String.IsNullOrEmpty(parentClass) Then
                            If parentClass = "vc-lbox" Then
                                pE = pE.parentElement
                                parentClass = pE.parentElement.className
                            End If
                            If parentClass.Contains("vc_container") Then
                                isImage = False
                            ElseIf parentClass.Contains("reply_message") Then
                                pE = pE.parentElement
                            End If
                        End If
                    End If
                    ' A notification container is already the message element and a reply
                    ' container is handled below. Any other element climbs three levels, and its
                    ' class is read again for the second adjustment.
                    If eClass = "notify_container" Then
                        isNotificationContainer = True
                    ElseIf eClass <> "reply_container" Then
                        pE = pE.parentElement.parentElement.parentElement
                        eClass = pE.getAttribute("classname")
                    End If

                    ' The reread class decides the final climb. Clicks on the top icons bar never
                    ' open a message menu.
                    Select Case eClass
                        Case "forward_message", "reply_message", "reply_name"
                            pE = pE.parentElement.parentElement.parentElement
                        Case "mtable", "reply_container"
                            pE = pE.parentElement.parentElement
                        Case "filegroup-container"
                            pE = pE.parentElement
                        Case "chat-top-icons"
                            Return False
                    End Select
                    ' The element id looks like "c_123", which gives "123". An empty id stops
                    ' here; after the check, the id from the message details replaces it.
                    messageID = pE.getAttribute("id")
                    messageID = messageID.Replace("c_", "")
                    If String.IsNullOrEmpty(messageID) Then Return False
                    Dim msgDetail = Actions.GetMessageDetails(chatForm, pE)
                    messageID = msgDetail.MessageId
                    If pE.innerHTML.Contains("lock_bullet") Then
                        isLock = True
                    End If
                    If Not chatForm.ShowEditMessageMenu(msgDetail.MessageId, msgDetail.MessageTime, msgDetail.DisplayName, msgDetail.ReadClassName, isImage, isLock, isMeetingContainer, isNotificationContainer, msgDetail) Then
                        Return False
                    End If
                ElseIf eClass = "filename" Then
                    ' A file name's message element is its grandparent when that element's class
                    ' contains "message"; otherwise it is the great-grandparent.
                    Dim mst As mshtml.IHTMLElement =
                        If(pE.parentElement.parentElement.className.Contains("message"),
                        pE.parentElement.parentElement,
                        pE.parentElement.parentElement.parentElement)
                    If mst Is Nothing Then Return False
                    messageID = mst.getAttribute("id")
                    If String.IsNullOrEmpty(messageID) Then Return False
                    messageID = messageID.Replace("c_", "")
                    Dim msgDetail = Actions.GetMessageDetails(chatForm, mst)
                    ' The lock marker can sit at either of two levels around a file name, so both
                    ' are checked.
                    If pE.parentElement.innerHTML.Contains("lock_bullet") Then
                        isLock = True
                    End If
                    If pE.parentElement.parentElement.innerHTML.Contains("lock_bullet") Then
                        isLock = True
                    End If
                    If Not chatForm.ShowEditMessageMenu(msgDetail.MessageId, msgDetail.MessageTime, msgDetail.DisplayName, msgDetail.ReadClassName, True, isLock, False, False, msgDetail) Then
                        Return False
                    End If
                ElseIf fullPinClassNames.Contains(eClass) Then
                    ' A whole pin block is narrowed to its first LI item. The item's parent then
                    ' carries the "mid" attribute with the message id.
                    If eClass.Trim() = "pin-message" Then
                        For Each pinTag As mshtml.IHTMLElement In pE.all
                            If pinTag.tagName.ToUpper() = "LI" Then
                                pE = pinTag
                                Exit For
                            End If
                        Next
                    End If
                    pE = pE.parentElement
                    messageID = pE.getAttribute("mid")
                    Dim msgDetail = Actions.GetMessageDetails(chatForm, pE)
                    If msgDetail.MessageId Is Nothing Then Return False
                    ' isPinMessage is set only when the menu was actually shown.
                    If chatForm.ShowEditMessageMenu(msgDetail.MessageId, msgDetail.MessageTime, msgDetail.DisplayName, msgDetail.ReadClassName, False, isLock, False, False, msgDetail) Then
                        isPinMessage = True
                    Else
                        Return False
                    End If
                ElseIf pollClassNames.Contains(eClass) Then
                    ' Poll parts climb to the nearest ancestor matched by "message ";
                    ' IsPollMessage is set before the menu is built.
                    pE = BrowserHelper.GetParentElement(pE, "message ")
                    If pE Is Nothing Then Return False
                    Dim msgDetail = Actions.GetMessageDetails(chatForm, pE)
                    If msgDetail.MessageId Is Nothing Then Return False
                    msgDetail.IsPollMessage = True
                    messageID = msgDetail.MessageId
                    If Not chatForm.ShowEditMessageMenu(msgDetail.MessageId, msgDetail.MessageTime, msgDetail.DisplayName, msgDetail.ReadClassName, False, isLock, False, False, msgDetail) Then
                        Return False
                    End If
                ElseIf pE.parentElement IsNot Nothing AndAlso pE.parentElement.getAttribute("classname") = "reply" Then
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Starts with every photo and profile entry hidden and the Tag empty. View Profile appears
    ''' only for a one-to-one chat, meaning an argument that is not a group, room, plugin group or
    ''' plugin.
    ''' </summary>
    Private Sub ShowViewPhotoMenu(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal curElement As mshtml.IHTMLElement)
        Try
            chatForm.sepViewPhoto.Visible = False
            chatForm.mnuViewPhoto.Visible = False
            chatForm.mnuViewProfile.Visible = False
            chatForm.mnuViewPhoto.Tag = String.Empty
            If xArg IsNot Nothing AndAlso Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat AndAlso Not xArg.IsPlugin Then
                chatForm.sepViewPhoto.Visible = True
                chatForm.mnuViewProfile.Visible = True
            End If
            Dim imgUrl As String
            ' hasAttribute is called late-bound through CObj. Without a src, imgUrl stays Nothing
            ' and the method returns with the photo entry still hidden.
            If CObj(curElement).hasAttribute("src") Then
                imgUrl = curElement.getAttribute("src")
            End If
            If String.IsNullOrEmpty(imgUrl) Then Return

            ' The Tag keeps the checked image URL so that the View Photo handler can open it.
            If HtmlHelper.IsValidProfilePhoto(imgUrl) Then
                chatForm.sepViewPhoto.Visible = True
                chatForm.mnuViewPhoto.Visible = True
                chatForm.mnuViewPhoto.Tag = imgUrl
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does the same upward walk for the log viewer. It shows entries on vlog's menu directly, and
    ''' returns False for no menu or when an early exit is taken.
    ''' </summary>
    Public Function ShowViewLogCURDMenu(ByVal vlog As frmViewLog, ByVal pEvtObj As mshtml.IHTMLEventObj, ByRef messageID As String) As Boolean Implements IChatView.ShowViewLogCURDMenu
        Dim isMeetingContainer As Boolean = False
        Dim isNotificationContainer As Boolean = False
        Dim msgDetail As MessageDetails
        Dim isDriveFile As Boolean
        Dim v As Boolean
        Try
            ' IsChatRoom is reset on each call, so a value from an earlier log lookup cannot carry
            ' over.
            vlog.IsChatRoom = False
            Dim pE As mshtml.IHTMLElement = pEvtObj.srcElement

            Select Case pE.tagName.ToUpper()
                Case "P", "PRE"
                    pE = pE.parentElement
                ' A click on the document root, or on an element without a tag name, is outside
                ' any message.
                Case "HTML", String.Empty
                    GoTo Dont_Show_Menu
                Case Else
            End Select

            Dim eClass As String = pE.getAttribute("className")
            If eClass Is Nothing Then eClass = String.Empty
            eClass = eClass.ToString().ToLower()
            ' Unlike in the chat view, a plain "bubble-emotion" is also moved up to its parent
            ' here.
            If eClass.Contains("edit-bubble-emotion") OrElse eClass.Contains("bubble-emotion") OrElse eClass.Contains("file-description") Then
                pE = pE.parentElement
                If pE.className.Contains("reply_container") Then
                    pE = pE.parentElement.parentElement
                End If
                eClass = pE.getAttribute("className")
            End If

            Dim tn As String = pE.tagName.ToLower()

            If eClass Is Nothing Then eClass = String.Empty
            eClass = eClass.Trim()

            If eClass.Contains("notify-context") Then
                If eClass.Contains("msg_notify") OrElse eClass.Contains("nickname") Then
                    If pE.parentElement.parentElement.className.Contains("notify_container") Then
                        pE = pE.parentElement.parentElement
                        eClass = "notify_container"
                    End If
                ElseIf eClass.Contains("notify_container") Then
                    eClass = "notify_container"
                ElseIf eClass.Contains("notify") AndAlso pE.parentElement.className.Contains("notify_container") Then
                    pE = pE.parentElement
                    eClass = "notify_container"
                End If
            End If

            ' The class is normalised for large-image styling before the branches below compare
            ' it.
            eClass = Actions.ReplaceBigImageCss(eClass)

            If tn.Equals("a") Then
                pE = pE.parentElement.parentElement
            Else
                ' For image-only bubbles, the message element is two levels above the emoji. A
                ' removed message shows the basic log menu and exits.
                If eClass IsNot Nothing AndAlso (ClassContains(eClass.ToString()) OrElse eClass.ToString().Contains("icon-emoji")) Then
                    If pE.innerText Is Nothing Then
                        If eClass.ToString().Contains("icon-emoji") Then
                            pE = pE.parentElement.parentElement
                        ElseIf pE.innerHTML.Contains("class=""icon-emoji") Then
                            pE = pE.parentElement.parentElement
                        End If
                    ElseIf pE.innerText.Equals("This message has been removed") Then
                        vlog.mnuViewLog1.Show(vlog.webViewLog, New Point(pEvtObj.clientX, pEvtObj.clientY))
                        GoTo Dont_Show_Menu
                    End If
                ElseIf tn = "img" OrElse eClass = "forward_message" OrElse eClass = "reply_message" OrElse eClass = "reply_name" OrElse tn = "audio" Then
                    If tn = "img" OrElse tn = "audio" Then
                        ' This flag is set here for media and file bubbles. At the end, it enables
                        ' the Open File Folder and Move File entries.
                        isMeetingContainer = True
                        Dim parentClass As String = pE.parentElement.getAttribute("classname")
                        If Not String.IsNullOrEmpty(parentClass) AndAlso parentClass.Contains("reply_message") Then
                            pE = pE.parentElement
                        End If
                    End If
                    ' The message element is three levels above the media or reply part, and its
                    ' id must not be empty.
                    messageID = pE.parentElement.parentElement.parentElement.getAttribute("id")
                    If String.IsNullOrEmpty(messageID) Then GoTo Dont_Show_Menu
                    pE = pE.parentElement.parentElement.parentElement
                ElseIf eClass = "filename" Then
                    isMeetingContainer = True
                    messageID = pE.parentElement.parentElement.getAttribute("id")
                    If String.IsNullOrEmpty(messageID) Then GoTo Dont_Show_Menu
                    messageID = messageID.Replace("c_", "")

                    pE = pE.parentElement.parentElement
                ElseIf eClass = "small_file" Then
                    isMeetingContainer = True
                    ' A small file's id is normally five levels up. If that element has no id, the
                    ' element two levels up is used instead.
                    messageID = pE.parentElement.parentElement.parentElement.parentElement.parentElement.getAttribute("id")
                    If String.IsNullOrEmpty(messageID) Then
                        messageID = pE.parentElement.parentElement.getAttribute("id")
                        pE = pE.parentElement.parentElement
                    Else
                        pE = pE.parentElement.parentElement.parentElement.parentElement.parentElement
                    End If
                    messageID = messageID.Replace("c_", "")
                ElseIf eClass = "notify_container" Then
                    ' The notification container itself carries the "c_" id, and the flag hides
                    ' the private reply entry later.
                    messageID = pE.getAttribute("id")
                    messageID = messageID.Replace("c_", "")
                    isNotificationContainer = True
                ElseIf pE.parentElement IsNot Nothing AndAlso pE.parentElement.getAttribute("classname") = "reply" Then
                    GoTo Dont_Show_Menu
                End If
            End If
            ' No details are read for "mbox", so messageID keeps whatever the walk found.
            If eClass <> "mbox" Then
                msgDetail = Actions.GetViewlogMessageDetails(vlog, pE)
            End If
            If msgDetail IsNot Nothing Then
                messageID = msgDetail.MessageId
            End If
            ' Forward, reply, star and react are offered for any message with an id. Quote
            ' Selection appears only when some text is selected in the viewer.
            If Not String.IsNullOrEmpty(messageID) Then
                vlog.mnustarredmessage.Visible = True
                vlog.mnuSepForward.Visible = True
                vlog.mnuForward.Visible = True
                vlog.mnuReplyMessage.Visible = True
                If String.IsNullOrEmpty(vlog.GetSelectedContent()) Then
                    vlog.mnuQuoteSelection.Visible = False
                Else
                    vlog.mnuQuoteSelection.Visible = True
                End If
                vlog.mnuReplyPrivateMessage.Visible = False
                vlog.mnuReactMessage.Visible = True
                If msgDetail IsNot Nothing Then
                    ' Messages flagged as having a larger file size return False, which leaves the
                    ' entries already made visible above unchanged.
                    If msgDetail.IsLargerFileSize Then
                        Return False
                    End If
                    isDriveFile = msgDetail.IsDriveFile
                    If msgDetail.MessageTime IsNot Nothing Then
                        ' The log table is chosen from the message time. A group or room entry
                        ' enables private reply, except on notifications, and also records
                        ' IsChatRoom for the viewer.
                        Dim uLog As OM.OMDB.DTO.UserLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(ConvertDateString(msgDetail.MessageTime)), 0, messageID, "", False, False, False, 0)
                        If uLog IsNot Nothing Then
                            v = uLog.IsChatRoom
                            vlog.IsChatRoom = v
                            If (uLog.IsGroupChat OrElse uLog.IsChatRoom) AndAlso isNotificationContainer = False Then
                                vlog.mnuReplyPrivateMessage.Visible = True
                            End If
                        End If
                    End If
                    ' A drive file in a chat room cannot be forwarded.
                    If isDriveFile Then
                        If v Then
                            vlog.mnuForward.Visible = False
                        End If
                    End If
                End If
                ' File actions apply to media and file bubbles but not to drive files.
                If isMeetingContainer AndAlso Not isDriveFile Then
                    vlog.mnuOpenFileFolder.Visible = True
                    vlog.mnuMoveFile.Visible = True
                End If
            End If
            Return True
        Catch ex As Exception

        End Try
' Reached by the GoTo exits and after a caught exception.
Dont_Show_Menu:
        Return False
    End Function
    ''' <summary>
    ''' Puts a bubble into edit mode. Any edit already in progress is cancelled, the message id goes
    ''' into xArg.EditMsgID, and its text is loaded into the send box.
    ''' </summary>
    Public Sub EditLastMessage(ByVal xArg As ExtendsChatArgs, ByVal chatForm As ChatMaster, ByVal element As HtmlElement) Implements IChatView.EditLastMessage
        Try
            If element Is Nothing Then Exit Sub
            ' Only one message can be edited at a time, so an open edit is cancelled before a new
            ' one starts.
            If Not xArg.EditMsgID.Equals("") Then
                chatForm.CancelEditMessage()
            End If
            Dim divHtml As String = element.InnerHtml
            Dim divClass As String = element.GetAttribute("classname").ToLower()
            ' A removed message cannot be edited.
            If Not element.InnerText Is Nothing AndAlso element.InnerText.Contains("This message has been removed") Then Return
            xArg.ReplyMessage = String.Empty
            ' Editable targets are ClassContains bubbles, file names, emotion divs, and links
            ' whose grandparent is a ClassContains bubble.
            If ClassContains(divClass) OrElse (divClass = "filename") OrElse divClass.StartsWith("emotion") OrElse (element.TagName.Equals("A") AndAlso ClassContains(element.Parent.Parent.GetAttribute("classname").ToLower())) Then
                chatForm.SetChatBlurToBodyClass(xArg, True)
                ' An emotion div takes its HTML and id from its parent. A link takes the text and
                ' id from its grandparent. In each case, " select-message" is appended to the
                ' clicked element to mark it.
                If (divClass.StartsWith("emotion")) AndAlso (element.TagName = "DIV") Then
                    divHtml = element.Parent.InnerHtml
                    xArg.EditMsgID = element.Parent.GetAttribute("id")
                    element.SetAttribute("classname", element.GetAttribute("classname") + " select-message")
                ElseIf element.TagName.Equals("A") Then
                    divHtml = element.Parent.Parent.InnerText
                    xArg.EditMsgID = element.Parent.Parent.GetAttribute("id")
                    element.SetAttribute("classname", element.GetAttribute("classname") + " select-message")
                Else
                    xArg.EditMsgID = element.GetAttribute("id")
                    ' Text is chosen in order: markdown data from the first pre tag if there is
                    ' any; otherwise the plain text of the first pre when links exist outside a
                    ' reply; otherwise the first pre's inner HTML. Quoted reply text is stored
                    ' apart in ReplyMessage.
                    Dim preData As String = StringHelper.GetFirstPreTagDataMd(element)
                    If Not String.IsNullOrEmpty(preData) Then
                        xArg.ReplyMessage = StringHelper.GetReplyMessageForBubble(divHtml)
                        divHtml = preData
                    ElseIf divHtml.ToLower().Contains("</a") AndAlso Not divHtml.Contains("class=""reply_container""") Then
                        divHtml = StringHelper.GetFirstPreTagInnerText(element)
                    Else
                        xArg.ReplyMessage = StringHelper.GetReplyMessageForBubble(divHtml)
                        divHtml = StringHelper.GetFirstPreTagInnerHtml(element)
                    End If
                    ' A helper can return Nothing, and the cleanup chain below expects a string.
                    If String.IsNullOrEmpty(divHtml) Then divHtml = String.Empty
                    element.SetAttribute("classname", element.GetAttribute("classname") + " select-message")
                End If
                ' The send box is cleared, and the text then passes through the cleanup steps in
                ' order. Each step takes the previous result, and the line break before an emotion
                ' div is joined here.
                chatForm.txtSend.Text = String.Empty
                divHtml = StringHelper.RemoveImportantIcon(divHtml)
                divHtml = StringHelper.ReplaceHtmlEmojiToSymbol(divHtml)
                divHtml = StringHelper.ReplaceEmojiCodeToUniCode(divHtml)
                divHtml = StringHelper.ReplaceVblfToVbcrlf(divHtml)
                divHtml = divHtml.Replace(vbCrLf & "<DIV class=emotion>", "<DIV class=emotion>")
                divHtml = StringHelper.ReplacePREToEmpty(divHtml)
                divHtml = StringHelper.ReplaceReplyMessageToEmpty(divHtml)
                divHtml = StringHelper.ReplaceBRamp(divHtml)
                divHtml = StringHelper.ReplaceGTamp(divHtml)
                divHtml = StringHelper.ReplaceLTamp(divHtml)

                divHtml = Pathing.RemoveAnchorTag(divHtml)
                chatForm.txtSend.AppendText(divHtml)

                ' EditContent keeps the text that was loaded, and the current send box colour is
                ' saved before the edit background is applied and focus is set.
                xArg.EditContent = divHtml
                xArg.SendBoxBackColor = chatForm.txtSend.BackColor
                chatForm.ChangeSendBoxBGForEdit(True)
                chatForm.SetSendFocus(False)
            End If

        Catch ex As Exception
            ' Failures are logged and leave the edit state as far as it got.
            LogData(ex)
        End Try
    End Sub

End Class
