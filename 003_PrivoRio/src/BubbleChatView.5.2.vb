' Builds right-click menus for message bubbles shown in an embedded MSHTML chat view, and loads a
' bubble into the send box for editing. Each menu function starts at the event's source element
' and climbs parent elements, choosing how far from tag and class names, until it reaches the
' element carrying the message id. Actions then reads the message details from that element.
' ShowCURDMenu passes them to the chat form's ShowEditMessageMenu, while ShowViewLogCURDMenu sets
' the log viewer's item visibility itself and checks the log database. EditLastMessage cleans a
' bubble's markup, writes the text into the send box and records the edited id on the chat
' arguments.
#Region "Imports"
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.HtmlDocument
Imports mshtml

Imports OM
Imports OM.Common
Imports OM.Common.Modcommon
Imports OM.User
Imports OM.OMDB.DTO
Imports OM.OMDB.BO
Imports OM.packet.Packet

#End Region

Partial Public Class BubbleChatView
    Inherits IChatView

    ''' <summary>
    ''' Returns True when a menu was prepared or when no branch matched the element, and False when
    ''' no menu applies, ShowEditMessageMenu declines, or anything throws. The message id is written
    ''' back through messageID; isPinMessage is only ever set to True here, so the caller has to
    ''' reset it between calls.
    ''' </summary>
    Public Function ShowCURDMenu(chatForm As ChatMaster, pEvtObj As IHTMLEventObj, ByRef messageID As String, ByRef isPinMessage As Boolean) As Boolean
        Try
            Dim currentElement As IHTMLElement = pEvtObj.srcElement
            Dim j As Integer
            ' Climbs at most six levels while the element is a markdown marker tag as StringHelper
            ' classifies it, so a click on inline formatting resolves to its enclosing block. At
            ' most six parents are visited even if markers nest deeper.
            For j = 0 To 5
                If currentElement IsNot Nothing AndAlso StringHelper.IsMarkdownMarkerTag(currentElement) Then
                    currentElement = currentElement.parentElement
                Else
                    Exit For
                End If
            Next
            ' P, PRE and UL are content blocks one level inside the bubble. LI sits inside a list,
            ' so two steps are needed to reach the same bubble element.
            Select Case currentElement.tagName.ToUpper
                Case "P", "PRE", "UL"
                    currentElement = currentElement.parentElement
                Case "LI"
                    currentElement = currentElement.parentElement.parentElement
                Case Else
                    ' do nothing, just to stop the empty warning
            End Select
            Dim className As String = currentElement.getAttribute("className")
            If className Is Nothing Then className = String.Empty
            ' Elements classed exactly "middle" get no menu at all.
            If className = "middle" Then
                Return False
            End If
            Dim isMessageSendFailed As Boolean = False
            ' A "lock_bullet" marker in the bubble's markup flags a message whose send failed; the
            ' flag is passed on to ShowEditMessageMenu so the menu can reflect it.
            If currentElement.innerHTML IsNot Nothing AndAlso currentElement.innerHTML.Contains("bullet bullet lock_bullet") Then
                isMessageSendFailed = True
            End If
            Dim isMessageSending As Boolean
            Dim messageDetails As MessageDetails
            ' Lowercased for the substring tests below. Note that the value re-read at the next
            ' step, and later ones read from className properties, are not lowercased.
            className = className.ToString().ToLower()
            ' Emotion and file-description elements are children of the bubble. When that parent
            ' is a reply_container, two more levels are climbed to leave the quoted reply.
            If className.Contains("edit-bubble-emotion") OrElse className.Contains("file-description") Then
                currentElement = currentElement.parentElement
                If currentElement.className.Contains("reply_container") Then
                    currentElement = currentElement.parentElement.parentElement
                End If
                className = currentElement.getAttribute("className")
            End If

            ' to avoid null exception
            If String.IsNullOrEmpty(className) = False Then className = className.Trim()
            ' getAttribute can return Nothing after the re-read above, and the comparisons that
            ' follow need a string.
            If className Is Nothing Then className = String.Empty


            Dim tagName = currentElement.tagName.ToLower()
            ' A reply name or room id inside a video-call block is relabelled vc_container, so the
            ' media/container branch below treats it as a call message. The container check looks
            ' two levels up but only one level is climbed here.
            If className = "reply_name" Or className = "room-id" Then
                If currentElement.parentElement.parentElement.className.Contains("vc_container") Then
                    className = "vc_container"
                    currentElement = currentElement.parentElement
                End If
            ElseIf className = "vc_link" Then
                ' vc_link sits three levels below the call container. Two levels are climbed, and
                ' tagName is cleared so the anchor branch is skipped and the vc_container branch
                ' handles the click.
                If currentElement.parentElement.parentElement.parentElement.className.Contains("vc_container") Then
                    currentElement = currentElement.parentElement.parentElement
                    className = "vc_container"
                    tagName = String.Empty
                End If
            ElseIf className = "message-data-name" OrElse className = "message-data-time" Then
                ' The name and time header lines sit two levels below the bubble. The class is
                ' taken from that element unchanged (not lowercased).
                currentElement = currentElement.parentElement.parentElement
                className = currentElement.className
            End If
            ' Notification parts are normalised to "notify_container". Where the container is an
            ' ancestor, currentElement moves to it: two levels up for message text and nickname,
            ' one level up for the notify element itself.
            If className.Contains("notify-context") Then
                If className.Contains("msg_notify") OrElse className.Contains("nickname") Then
                    If currentElement.parentElement.parentElement.className.Contains("notify_container") Then
                        currentElement = currentElement.parentElement.parentElement
                        className = "notify_container"
                    End If

                ElseIf className.Contains("notify_container") Then
                    className = "notify_container"
                ElseIf className.Contains("notify") Then
                    If currentElement.parentElement.className.Contains("notify_container") Then
                        currentElement = currentElement.parentElement
                        className = "notify_container"
                    End If
                End If
            End If
            ' pin messages
            Dim pinMesseageClassName As String() = BrowserHelper.GetPinMessageClassNames()

            ' poll messages
            Dim pollMessageClassName = BrowserHelper.GetPollMessageClassNames()

            ' A link inside a pin description is redirected to the pin-desc element. The tagName
            ' read here is not lowercased, so the anchor branch below no longer matches and the
            ' pin branch can handle it.
            If tagName.Equals("a") AndAlso currentElement.parentElement.className = "pin-desc" Then
                currentElement = currentElement.parentElement
                tagName = currentElement.tagName
                className = currentElement.className
            End If
            ' Strips the "pin-full" modifier so the remaining class can match an entry of the pin
            ' list exactly. For example, "pin-message pin-full" becomes "pin-message".
            If Not String.IsNullOrEmpty(className) AndAlso className.Contains("pin-full") Then
                className = className.Replace("pin-full", "").Trim
            End If

            ' For links inside message text, the message element is two levels up. If that element
            ' is a forwarded message, three more levels are climbed to reach the outer bubble.
            If tagName.Equals("a") Then
                Dim parentElement As IHTMLElement = currentElement.parentElement.parentElement
                If parentElement.className.Contains("forward_message") Then
                    parentElement = parentElement.parentElement.parentElement.parentElement
                End If
                messageDetails = Actions.GetMessageDetails(chatForm, parentElement)
                messageID = messageDetails.MessageId
                If String.IsNullOrEmpty(messageID) Then Return False
                ' The failed-send marker is checked on the link's grandparent markup rather than
                ' on the clicked element.
                If currentElement.parentElement.parentElement.outerHTML.Contains("lock_bullet") Then
                    isMessageSendFailed = True
                End If
                chatForm.ShowEditMessageMenu(messageDetails.MessageId, messageDetails.MessageTime, messageDetails.DisplayName, messageDetails.ReadClassName, False, isMessageSendFailed, False, False, messageDetails)
            Else
                ' Covers bubble classes accepted by ClassContains and inline emoji icons. The
                ' three sub-cases are: empty text (emoji only), removed messages, and ordinary
                ' text bubbles.
                If className IsNot Nothing AndAlso (ClassContains(className.ToString()) OrElse className.ToString().Contains("icon-emoji")) Then
                    ' No inner text means the element holds only emoji. An icon itself resolves
                    ' two levels up. A container holding icon markup is instead parsed through a
                    ' fresh document built from its outerHTML.
                    If currentElement.innerText Is Nothing Then
                        If className.ToString().Contains("icon-emoji") Then
                            currentElement = currentElement.parentElement
                            messageDetails = Actions.GetMessageDetails(chatForm, currentElement.parentElement)
                        ElseIf currentElement.innerHTML.Contains("class=""icon-emoji") Then
                            messageDetails = Actions.GetMessageDetails(chatForm, chatForm.GetIHtmlDocument(currentElement.outerHTML))
                        End If
                        messageID = messageDetails.MessageId
                        chatForm.ShowEditMessageMenu(messageDetails.MessageId, messageDetails.MessageTime, messageDetails.DisplayName, messageDetails.ReadClassName, False, isMessageSendFailed, False, False, messageDetails)
                    ElseIf currentElement.innerText.Trim.Equals("This message has been removed") OrElse currentElement.innerHTML.Contains("delete-bubble-emotion") Then
                        chatForm.mnuChatReceive.Show(chatForm.webChat, New Point(pEvtObj.clientX, pEvtObj.clientY))
                        Return False
                    Else
                        messageDetails = Actions.GetMessageDetails(chatForm, currentElement)
                        If messageDetails.MessageId Is Nothing Then
                            Return False
                        End If
                        ' HtmlHelper.IsSentFile decides from the bubble markup whether the
                        ' file-specific menu items apply.
                        Dim isFileElement As Boolean = HtmlHelper.IsSentFile(currentElement.outerHTML)
                        messageID = messageDetails.MessageId
                        If currentElement.innerHTML.Contains("lock_bullet") Then
                            isMessageSendFailed = True
                        End If
                        If Not chatForm.ShowEditMessageMenu(messageDetails.MessageId, messageDetails.MessageTime, messageDetails.DisplayName, messageDetails.ReadClassName, isFileElement, isMessageSendFailed, False, False, messageDetails) Then
                            Return False
                        End If
                    End If
                ElseIf className.Contains("my-user-photo") Then


                    ' A profile photo in a tab header has an element id like "profile_X". The
                    ' prefix is stripped to give the tab key, which is stored in the shared
                    ' CLOSECHAT_KEY field and used to fetch that tab's chat arguments before the
                    ' close-tabs menu is shown.
                    CLOSECHAT_KEY = CStr(currentElement.parentElement.getAttribute("id")).Replace("profile_", "")
                    Dim arg = ICHAT_TABS.GetExtendsArg(CLOSECHAT_KEY)
                    ShowViewPhotoMenu(chatForm, arg, currentElement)

                    chatForm.mnuCloseTabs.Show(chatForm.webChat, pEvtObj.x, pEvtObj.y)
                    Return False
                ElseIf className.Contains("user-name") Then
                    ' Same as the photo case, but the user name sits two levels below an element
                    ' with a "tab_"-prefixed id. Its parent is passed on because ShowViewPhotoMenu
                    ' looks for a src attribute.
                    CLOSECHAT_KEY = CStr(currentElement.parentElement.parentElement.getAttribute("id")).Replace("tab_", "")
                    Dim arg = ICHAT_TABS.GetExtendsArg(CLOSECHAT_KEY)
                    ShowViewPhotoMenu(chatForm, arg, currentElement.parentElement)
                    chatForm.mnuCloseTabs.Show(chatForm.webChat, pEvtObj.x, pEvtObj.y)
                    Return False
                ElseIf tagName = "img" OrElse className = "forward_message" OrElse className = "vc_container" OrElse className = "notify_container" OrElse className = "reply_message" OrElse className = "reply_name" OrElse className = "reply_container" OrElse tagName = "audio" OrElse tagName = "td" Then
                    Dim isVideoCallMessage As Boolean = className.Equals("vc_container")
                    Dim isFileElement As Boolean
                    ' Images and audio count as files unless they belong to a video call. A
                    ' vc-lbox wrapper adds one level before the container check. Media inside a
                    ' quoted reply moves up one level.
                    If tagName = "img" OrElse tagName = "audio" Then
                        isFileElement = True
                        Dim parentclassname As String = currentElement.parentElement.getAttribute("classname")
                        If Not String.IsNullOrEmpty(parentclassname) Then
                            If parentclassname = "vc-lbox" Then
                                currentElement = currentElement.parentElement
                                parentclassname = currentElement.parentElement.className
                            End If
                            If parentclassname.Contains("vc_container") Then
                                isFileElement = False
                            ElseIf parentclassname.Contains("reply_message") Then
                                currentElement = currentElement.parentElement
                            End If
                        End If
                    End If
                    ' Notifications are flagged as sending and keep their element. reply_container
                    ' keeps its element too. Every other element climbs three levels and its class
                    ' is re-read raw, without lowercasing.
                    If className = "notify_container" Then
                        isMessageSending = True
                    ElseIf className = "reply_container" Then
                    Else
                        currentElement = currentElement.parentElement.parentElement.parentElement
                        className = currentElement.getAttribute("classname")
                    End If

                    ' A second climb is keyed on the re-read class. Forward and reply parts need
                    ' three more levels, mtable and reply_container two, and file groups one. The
                    ' top icon bar gets no menu.
                    Select Case className
                        Case "forward_message", "reply_message", "reply_name" : currentElement = currentElement.parentElement.parentElement.parentElement
                        Case "mtable", "reply_container" : currentElement = currentElement.parentElement.parentElement
                        Case "filegroup-container" : currentElement = currentElement.parentElement
                        Case "chat-top-icons" : Return False
                    End Select

                    ' The message element's id carries a "c_" prefix, e.g. "c_4812" becomes
                    ' "4812". The id from the message details then replaces this value.
                    messageID = CStr(currentElement.getAttribute("id"))
                    messageID = messageID.Replace("c_", "")
                    If String.IsNullOrEmpty(messageID) Then Return False
                    messageDetails = Actions.GetMessageDetails(chatForm, currentElement)
                    messageID = messageDetails.MessageId
                    If currentElement.innerHTML.Contains("lock_bullet") Then
                        isMessageSendFailed = True
                    End If
                    If Not chatForm.ShowEditMessageMenu(messageDetails.MessageId, messageDetails.MessageTime, messageDetails.DisplayName, messageDetails.ReadClassName, isFileElement, isMessageSendFailed, isVideoCallMessage, isMessageSending, messageDetails) Then
                        Return False
                    End If
                ElseIf className = "filename" Then
                    Dim eMessageElement As IHTMLElement
                    If currentElement.parentElement.parentElement.className.Contains("message") Then
                        eMessageElement = currentElement.parentElement.parentElement
                    Else
                        eMessageElement = currentElement.parentElement.parentElement.parentElement
                    End If
                    If eMessageElement Is Nothing Then Return False
                    messageID = eMessageElement.getAttribute("id")
                    If String.IsNullOrEmpty(messageID) Then Return False
                    messageID = messageID.Replace("c_", "")
                    messageDetails = Actions.GetMessageDetails(chatForm, eMessageElement)
                    If currentElement.parentElement.innerHTML.Contains("lock_bullet") Then
                        isMessageSendFailed = True
                    End If
                    If currentElement.parentElement.parentElement.innerHTML.Contains("lock_bullet") Then
                        isMessageSendFailed = True
                    End If
                    If Not chatForm.ShowEditMessageMenu(messageDetails.MessageId, messageDetails.MessageTime, messageDetails.DisplayName, messageDetails.ReadClassName, True, isMessageSendFailed, False, False, messageDetails) Then
                        Return False
                    End If
                ElseIf (pinMesseageClassName.Contains(className)) Then
                    ' For the pin container itself, the first LI descendant is chosen, so the next
                    ' step lands on the list. The "mid" attribute is read from that parent
                    ' element.
                    If className.Trim = "pin-message" Then
                        For Each ihtmlElement As IHTMLElement In currentElement.all
                            If ihtmlElement.tagName.ToUpper = "LI" Then
                                currentElement = ihtmlElement
                                Exit For
                            End If
                        Next
                    End If
                    currentElement = currentElement.parentElement
                    messageID = currentElement.getAttribute("mid")
                    messageDetails = Actions.GetMessageDetails(chatForm, currentElement)
                    If messageDetails.MessageId Is Nothing Then Return False
                    If Not chatForm.ShowEditMessageMenu(messageDetails.MessageId, messageDetails.MessageTime, messageDetails.DisplayName, messageDetails.ReadClassName, False, isMessageSendFailed, False, False, messageDetails) Then
                        Return False
                    End If
                    ' Set only after the menu was actually shown, so a declined menu leaves the
                    ' flag untouched.
                    isPinMessage = True
                ElseIf (pollMessageClassName.Contains(className)) Then
                    ' Poll parts find their bubble by searching ancestors for the "message " class
                    ' (with the trailing space). IsPollMessage is set on the details before the
                    ' menu sees them.
                    currentElement = BrowserHelper.GetParentElement(currentElement, "message ")
                    If currentElement Is Nothing Then Return False
                    messageDetails = Actions.GetMessageDetails(chatForm, currentElement)
                    If messageDetails.MessageId Is Nothing Then Return False
                    messageDetails.IsPollMessage = True
                    messageID = messageDetails.MessageId
                    If Not chatForm.ShowEditMessageMenu(messageDetails.MessageId, messageDetails.MessageTime, messageDetails.DisplayName, messageDetails.ReadClassName, False, isMessageSendFailed, False, False, messageDetails) Then
                        Return False
                    End If
                ElseIf Not currentElement.parentElement Is Nothing AndAlso currentElement.parentElement.getAttribute("classname") = "reply" Then
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every item is hidden and the Tag is cleared first, so nothing from an earlier right-click
    ''' survives. View profile appears only for a one-to-one chat, meaning none of the group, room
    ''' or plugin flags is set; with no chat arguments it stays hidden. View photo appears only when
    ''' the element's src passes IsValidProfilePhoto, and the Tag then holds that src.
    ''' </summary>
    Private Sub ShowViewPhotoMenu(chatForm As ChatMaster, xArg As ExtendsChatArgs, curElement As IHTMLElement)
        Try
            Dim photo As String
            chatForm.sepViewPhoto.Visible = False
            chatForm.mnuViewPhoto.Visible = False
            chatForm.mnuViewProfile.Visible = False
            chatForm.mnuViewPhoto.Tag = String.Empty
            If xArg IsNot Nothing AndAlso Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat AndAlso Not xArg.IsPlugin Then
                chatForm.sepViewPhoto.Visible = True
                chatForm.mnuViewProfile.Visible = True
            End If
            If CObj(curElement).hasAttribute("src") Then
                photo = curElement.getAttribute("src")
            End If
            If String.IsNullOrEmpty(photo) Then Return
            If HtmlHelper.IsValidProfilePhoto(photo) Then
                chatForm.sepViewPhoto.Visible = True
                chatForm.mnuViewPhoto.Visible = True
                chatForm.mnuViewPhoto.Tag = photo
            End If
        Catch ex As Exception
            ' Failures are logged, and the menu keeps whatever visibility was already set.
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Log-viewer variant. It resolves the message element much like ShowCURDMenu but sets the
    ''' viewer's menu items itself. It returns False for the document root, removed messages,
    ''' oversized files and errors, and True otherwise. vlog.IsChatRoom is reset up front and set
    ''' again only from a log record.
    ''' </summary>
    Public Function ShowViewLogCURDMenu(vlog As frmViewLog, pEvtObj As IHTMLEventObj, ByRef messageID As String) As Boolean
        Try
            vlog.IsChatRoom = False
            Dim currentElement As IHTMLElement = pEvtObj.srcElement
            Select Case currentElement.tagName.ToUpper
                Case "P", "PRE" : currentElement = currentElement.parentElement
                ' A click on the root element or an element with an empty tag has no message to
                ' act on.
                Case "HTML", "" : Return False
                Case Else
                    ' do nothing just to stop the empty warning
            End Select


            Dim className As String = currentElement.getAttribute("className")
            Dim isMessageSending As Boolean
            Dim isFileElement As Boolean
            Dim isDriveFile As Boolean
            Dim tempIsChatRoom As Boolean
            Dim messageDetails As MessageDetails
            ' to avoid null exception


            If className Is Nothing Then className = String.Empty
            className = className.ToString().ToLower()

            ' Unlike the chat view, plain "bubble-emotion" is also climbed out of here.
            If className.Contains("edit-bubble-emotion") OrElse className.Contains("bubble-emotion") OrElse className.Contains("file-description") Then
                currentElement = currentElement.parentElement
                If currentElement.className.Contains("reply_container") Then
                    currentElement = currentElement.parentElement.parentElement
                End If
                className = currentElement.getAttribute("className")
            End If
            Dim tagName = currentElement.tagName.ToLower()
            If className Is Nothing Then className = String.Empty
            className = className.Trim()
            If className.Contains("notify-context") Then
                If className.Contains("msg_notify") OrElse className.Contains("nickname") Then
                    If currentElement.parentElement.parentElement.className.Contains("notify_container") Then
                        currentElement = currentElement.parentElement.parentElement
                        className = "notify_container"
                    End If

                ElseIf className.Contains("notify_container") Then
                    className = "notify_container"
                ElseIf className.Contains("notify") Then
                    If currentElement.parentElement.className.Contains("notify_container") Then
                        currentElement = currentElement.parentElement
                        className = "notify_container"
                    End If
                End If
            End If
            ' ReplaceBigImageCss normalises the class before the comparisons below, so variant
            ' image classes fall into the same branches.
            className = Actions.ReplaceBigImageCss(className)
            If tagName.Equals("a") Then
                ' For links, the message element is taken as two levels up. The id is then filled
                ' in from the message details.
                currentElement = currentElement.parentElement.parentElement
            Else
                If className IsNot Nothing AndAlso (ClassContains(className.ToString()) OrElse className.ToString().Contains("icon-emoji")) Then
                    ' Emoji-only bubbles climb two levels. A removed message opens the viewer's
                    ' basic menu at the pointer and returns False.
                    If currentElement.innerText Is Nothing Then
                        If className.ToString().Contains("icon-emoji") Then
                            currentElement = currentElement.parentElement.parentElement
                        ElseIf currentElement.innerHTML.Contains("class=""icon-emoji") Then
                            currentElement = currentElement.parentElement.parentElement
                        End If
                    ElseIf currentElement.innerText.Equals("This message has been removed") Then
                        vlog.mnuViewLog1.Show(vlog.webViewLog, New Point(pEvtObj.clientX, pEvtObj.clientY))
                        Return False
                    End If

                ElseIf tagName = "img" OrElse className = "forward_message" OrElse className = "reply_message" OrElse className = "reply_name" OrElse tagName = "audio" Then
                    If tagName = "img" OrElse tagName = "audio" Then
                        isFileElement = True
                        Dim parentclassname As String = currentElement.parentElement.getAttribute("classname")
                        If Not String.IsNullOrEmpty(parentclassname) AndAlso parentclassname.Contains("reply_message") Then
                            currentElement = currentElement.parentElement
                        End If
                    End If

                    ' For media and reply parts, the id is read three levels up before moving
                    ' there; an empty id gives no menu.
                    messageID = currentElement.parentElement.parentElement.parentElement.getAttribute("id")
                    If String.IsNullOrEmpty(messageID) Then Return False
                    currentElement = currentElement.parentElement.parentElement.parentElement


                ElseIf className = "filename" Then
                    isFileElement = True
                    messageID = currentElement.parentElement.parentElement.getAttribute("id")
                    If String.IsNullOrEmpty(messageID) Then Return False
                    messageID = messageID.Replace("c_", "")
                    currentElement = currentElement.parentElement.parentElement
                ElseIf className = "small_file" Then
                    isFileElement = True
                    ' A small file is first looked for five levels up. If that ancestor has no id,
                    ' the element two levels up is used instead, and the "c_" prefix is removed in
                    ' either case.
                    messageID = currentElement.parentElement.parentElement.parentElement.parentElement.parentElement.getAttribute("id")
                    If String.IsNullOrEmpty(messageID) Then
                        messageID = currentElement.parentElement.parentElement.getAttribute("id")
                        currentElement = currentElement.parentElement.parentElement
                    Else
                        currentElement = currentElement.parentElement.parentElement.parentElement.parentElement.parentElement
                    End If

                    messageID = messageID.Replace("c_", "")
                ElseIf className = "notify_container" Then
                    ' A notification carries its own "c_"-prefixed id and is flagged so that a
                    ' private reply is not offered for it.
                    messageID = currentElement.getAttribute("id")
                    messageID = messageID.Replace("c_", "")
                    isMessageSending = True
                ElseIf Not currentElement.parentElement Is Nothing AndAlso currentElement.parentElement.getAttribute("classname") = "reply" Then
                    Return False
                End If
            End If
            ' For an "mbox" class, no detail lookup happens, so messageDetails stays Nothing and
            ' the id resolved above is used as is.
            If className <> "mbox" Then
                messageDetails = Actions.GetViewlogMessageDetails(vlog, currentElement)
            End If
            If messageDetails IsNot Nothing Then messageID = messageDetails.MessageId
            ' Menu items are made visible only when an id was resolved. Quote Selection depends on
            ' whether text is currently selected in the viewer.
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
                vlog.mnuReplyPrivateMessage.Visible = False ' by default hide
                vlog.mnuReactMessage.Visible = True

                If messageDetails IsNot Nothing Then
                    ' Oversized files return False after the basic items were already made
                    ' visible.
                    If messageDetails.IsLargerFileSize Then Return False
                    isDriveFile = messageDetails.IsDriveFile
                    If messageDetails.MessageTime IsNot Nothing Then
                        ' The log record is looked up by id in a table named from the message
                        ' time's date. It decides whether the chat was a group or room: a private
                        ' reply is offered there unless the message is a notification, and the
                        ' viewer's IsChatRoom is updated.
                        Dim objLogData As UserLog = Modcommon.OMLOGDB.GetLogMessage(Modcommon.OMLOGDB.CTableName(Common.Modcommon.ConvertDateString(messageDetails.MessageTime)), 0, messageID, "", False, False, False, 0)
                        If objLogData IsNot Nothing Then
                            tempIsChatRoom = objLogData.IsChatRoom
                            vlog.IsChatRoom = tempIsChatRoom

                            If (objLogData.IsGroupChat OrElse objLogData.IsChatRoom) AndAlso Not isMessageSending Then
                                vlog.mnuReplyPrivateMessage.Visible = True
                            End If
                        End If
                    End If

                    ' Drive files from chat rooms cannot be forwarded from the log.
                    If isDriveFile AndAlso tempIsChatRoom Then vlog.mnuForward.Visible = False
                End If
                ' Opening the containing folder and moving the file only apply to local files, not
                ' drive files.
                If isFileElement AndAlso isDriveFile = False Then
                    vlog.mnuOpenFileFolder.Visible = True
                    vlog.mnuMoveFile.Visible = True
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads a bubble's text into the send box for editing. An edit already in progress (non-empty
    ''' EditMsgID) is cancelled first. Removed messages are ignored. Only bubble classes accepted by
    ''' ClassContains, file names, emotions, or links whose grandparent qualifies are editable. The
    ''' chosen element gets a "select-message" class appended, and its id is stored in
    ''' xArg.EditMsgID.
    ''' </summary>
    Public Sub EditLastMessage(xArg As ExtendsChatArgs, chatForm As ChatMaster, element As HtmlElement)
        Try
            If element Is Nothing Then Exit Sub
            If Not xArg.EditMsgID.Equals("") Then chatForm.CancelEditMessage()
            Dim editElem As String = element.InnerHtml
            Dim className As String = element.GetAttribute("classname").ToLower
            If Not element.InnerText Is Nothing AndAlso element.InnerText.Contains("This message has been removed") Then Return
            xArg.ReplyMessage = String.Empty
            If ClassContains(className) OrElse className = "filename" OrElse className.StartsWith("emotion") OrElse (element.TagName.Equals("A") AndAlso ClassContains(element.Parent.Parent.GetAttribute("classname").ToLower())) Then
                chatForm.SetChatBlurToBodyClass(xArg, True)
                ' For an emotion DIV, the content and id come from its parent.
                If className.StartsWith("emotion") AndAlso element.TagName = "DIV" Then
                    editElem = element.Parent.InnerHtml
                    xArg.EditMsgID = element.Parent.GetAttribute("id")
                    element.SetAttribute("classname", element.GetAttribute("classname") & " select-message")
                Else
                    ' For a link, the grandparent supplies the id and its plain inner text, which
                    ' drops the anchor markup.
                    If element.TagName.Equals("A") Then
                        editElem = element.Parent.Parent.InnerText
                        xArg.EditMsgID = element.Parent.Parent.GetAttribute("id")
                        element.SetAttribute("classname", element.GetAttribute("classname") & " select-message")
                    Else
                        xArg.EditMsgID = element.GetAttribute("id")
                        ' Markdown PRE data is preferred. When present, any quoted reply is pulled
                        ' out into xArg.ReplyMessage so that only the message's own text is
                        ' edited.
                        Dim tempText As String = StringHelper.GetFirstPreTagDataMd(element)
                        If Not String.IsNullOrEmpty(tempText) Then
                            xArg.ReplyMessage = StringHelper.GetReplyMessageForBubble(editElem)
                            editElem = tempText
                        Else
                            ' Bubbles with links but no reply container use the PRE's plain inner
                            ' text. Otherwise the reply is extracted and the PRE's inner HTML is
                            ' used, which the cleanup chain below then reduces to text.
                            If editElem.ToLower.Contains("</a") AndAlso Not editElem.Contains("class=""reply_container""") Then
                                editElem = StringHelper.GetFirstPreTagInnerText(element)
                            Else
                                xArg.ReplyMessage = StringHelper.GetReplyMessageForBubble(editElem)
                                editElem = StringHelper.GetFirstPreTagInnerHtml(element)
                            End If
                        End If

                        If String.IsNullOrEmpty(editElem) Then editElem = String.Empty
                        element.SetAttribute("classname", element.GetAttribute("classname") & " select-message")
                    End If
                End If
                ' The send box is emptied first because the text is then appended, not assigned.
                chatForm.txtSend.Text = String.Empty
                ' Cleanup runs in order: emoji markup to symbols, line breaks normalised to CRLF,
                ' and a CRLF directly before an emotion DIV dropped. That last step only matches
                ' after the line-break conversion has run. Then PRE and reply markup are removed,
                ' entities are unescaped, and anchor tags are stripped.
                editElem = StringHelper.ReplaceHtmlEmojiToSymbol(editElem)
                editElem = StringHelper.ReplaceEmojiCodeToUniCode(editElem)
                editElem = StringHelper.ReplaceVblfToVbcrlf(editElem)
                editElem = editElem.Replace(vbCrLf & "<DIV class=emotion>", "<DIV class=emotion>")

                editElem = StringHelper.ReplacePREToEmpty(editElem)
                editElem = StringHelper.ReplaceReplyMessageToEmpty(editElem)
                editElem = StringHelper.ReplaceBRamp(editElem)
                editElem = StringHelper.ReplaceGTamp(editElem)
                editElem = StringHelper.ReplaceLTamp(editElem)
                editElem = Pathing.RemoveAnchorTag(editElem)
                chatForm.txtSend.AppendText(editElem)
                ' EditContent holds the cleaned text as it was loaded, so later code can compare
                ' it with what the user changes.
                xArg.EditContent = editElem
                ' The normal back color is saved before ChangeSendBoxBGForEdit switches the box to
                ' edit styling, so it can be restored afterwards.
                xArg.SendBoxBackColor = chatForm.txtSend.BackColor
                chatForm.ChangeSendBoxBGForEdit(True)
                chatForm.SetSendFocus(False)
            End If
        Catch ex As Exception
            ' Any failure is logged and the send box is left as far as it got.
            Func.LogData(ex)
        End Try
    End Sub

End Class
