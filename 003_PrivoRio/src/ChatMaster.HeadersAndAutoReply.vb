' Partial ChatMaster code that drives a chat window's HTML transcript. It scrolls to messages,
' detects date headers with regexes, applies edits to existing message bubbles, plays the buzz
' sound, sends auto-replies, raises notifications, groups display-name headers, and appends loaded
' content. Each message shares one id across its bubble "c_<id>", its bullet "b_<id>" and its
' acknowledgement marker "a_<id>". EditMessage uses all three, then writes the log and sends
' delivery or displayed reports. Per-chat state such as PrevName and PrevDate lives on
' ExtendsChatArgs. The Chatwindow field must be set by CheckForAutoReply before
' ChangeChatwindowstateforAutoreply reads it.
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports OM
Imports OM.Common
Imports OM.Communication
Imports OM.Controls.Design
Imports OM.Common.ReplyMessage
Imports OM.Chat.Design
Imports OM.Utils
Imports OM.Language.Translator
Imports OM.Common.ImagesPath
Imports OM.Message
Imports OM.Common.Modcommon
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.OMDB.bll
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "MainFunctions"

#Region "IncomingMessage"
    ''' <summary>
    ''' Looks up the bubble "c_&lt;id&gt;". If it is taller than the visible body less 20 px, the
    ''' view scrolls to the bubble's top so its start stays visible. Otherwise, or when the bubble
    ''' is not found, the view scrolls to the bottom. Example: body height 600 and bubble height 590
    ''' gives 590 &gt; 580, so ScrollToElement is used.
    ''' </summary>
    Public Sub ScrollMessageInchat(ByVal messageID As String, ByVal xArg As ExtendsChatArgs, ByVal blinkarrow As Boolean)
        Try
            Dim element As HtmlElement = webChat.Document.GetElementById(String.Format("c_{0}", messageID))
            If element IsNot Nothing Then
                Dim tR As Rectangle = element.OffsetRectangle
                Dim tWR As Rectangle = ICHAT_TABS.GetBodyClientRectangle(Me, xArg)
                If tR.Height > (tWR.Height - 20) Then
                    ScrollToElement(xArg, element, 0)
                Else
                    ScrollToBottom(xArg, blinkarrow, False)
                End If
            Else
                ScrollToBottom(xArg, blinkarrow, False)
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, so a failed scroll never reaches the caller.
            LogData("IncomingMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The header is inserted by ICHAT_TABS. This form only passes itself along with the arguments.
    ''' </summary>
    Public Sub DisplayDateHeader(ByVal cKey As String, ByVal sentDate As DateTime, Optional ByVal isEearlierMessage As Boolean = False, Optional ByVal isForward As Boolean = False)
        ICHAT_TABS.DisplayDateHeader(Me, cKey, sentDate, isEearlierMessage, isForward)
    End Sub

    ''' <summary>
    ''' Matches a span with class datefont; quotes around the class value are optional and
    ''' whitespace is tolerated. If none is found and needCheckToday is set, a todaydatefont span
    ''' also counts. On an exception the Catch leaves no Return, so the function yields the Boolean
    ''' default False.
    ''' </summary>
    Public Function IsExistsDateHeader(ByVal content As String, Optional ByVal needCheckToday As Boolean = True) As Boolean
        Try
            If Not (RegexHelper.RegexMatch("<span\s*class\s*=\s*[""']?datefont[""']?\s*>", content)) Then
                If needCheckToday Then
                    Return (RegexHelper.RegexMatch("<span\s*class\s*=\s*[""']?todaydatefont[""']?\s*>", content))
                Else
                    Return False
                End If
            End If
            Return True
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Matches one exact header: the day as two digits ("dd", so the 5th becomes "05"), then
    ''' "&lt;br&gt;", then a monthfont span holding ToDateHeaderFormat(dt). A header for another day
    ''' does not match. Exceptions are logged and give False.
    ''' </summary>
    Public Function IsExistsDateHeader(ByVal content As String, ByVal dt As Date) As Boolean
        Try
            Return (RegexHelper.RegexMatch("<span\s*class\s*=\s*[""']?datefont[""']?\s*>\s*" & dt.ToString("dd") & "\s*<br>\s*</span>\s*<span\s*class\s*=\s*[""']?monthfont[""']?\s*>\s*" & OM.Common.Modcommon.ToDateHeaderFormat(dt) & "\s*</span>", content))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Matches a todaydatefont span whose text is dateinput followed directly by "&lt;/span&gt;".
    ''' dateinput is placed into the pattern as given, and no whitespace is allowed before the
    ''' closing tag.
    ''' </summary>
    Public Function IsExistsDateHeaderTodayYesterday(ByVal content As String, ByVal dateinput As String) As Boolean
        Try
            Return (RegexHelper.RegexMatch("<span\s*class\s*=\s*[""']?todaydatefont[""']?\s*>\s*" & dateinput & "</span>", content))
        Catch
        End Try
    End Function

#Region "New Functions"
    ''' <summary>
    ''' Applies an edit carried by a "replace" child whose id names the edited message. If that
    ''' bubble is absent it appends a fresh edit bubble; otherwise it rewrites the bubble in place.
    ''' It then restyles the bullet, updates the recent-tab preview, log, unread state and reports.
    ''' Returns True when it finishes and False after a logged exception.
    ''' </summary>
    Private Function EditMessage(ByVal xArg As ExtendsChatArgs, ByVal msg As client.Message, ByVal content As String, ByVal dt As String, ByVal bulletStyle As String, ByVal txtformat As String, ByVal isFromNotification As Boolean, Optional ByVal replyMessage As String = "", Optional ByVal forwardMessage As String = "", Optional ByVal isOtherDevice As Boolean = False, Optional ByVal isAcknowledgement As Boolean = False, Optional ByVal msgDate As Date = #1/1/1900#) As Boolean
        Dim elemContent As String
        Dim isExists As Boolean
        Try
            Dim isIncomingMsg As Boolean
            Dim strHtml, bulletClass As String
            Dim isActiveChatWindow As Boolean = IsActiveWindow(Me.Handle.ToInt64)
            Dim msgID As String = msg.SelectSingleElement("replace").GetAttribute("id")
            Dim elemID As String = String.Format("c_{0}", msgID)
            Dim chatDate As Date
            Dim username As String
            Dim content_without_enter As String
            ' Plain-text copy of the edit, used only as the recent-tab preview.
            content_without_enter = StringHelper.HtmlToPlainText(content)

            ' The "dt" attribute is parsed as UTC and shown in local time. A future timestamp is
            ' clamped to Now. The resulting date also picks the log table name.
            If msg.HasAttribute("dt") Then
                chatDate = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime
                If chatDate > Now Then
                    chatDate = Now
                End If
            Else
                chatDate = Now
            End If
            Dim table As String = OMLOGDB.CTableName(chatDate)

            ' In rooms and group chats the sender name comes from the JID resource, and the
            ' preview becomes "name: text".
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                If frmMain.GetServerDisconnect() OrElse ExClient.Client.IsPeerClient Then
                    If xArg.IsChatRoom AndAlso msg.From.Resource = ExClient.Client.Displayname Then
                        username = ExClient.Client.Displayname
                    Else
                        username = msg.From.Resource
                    End If
                Else
                    username = msg.From.Resource
                End If
                content_without_enter = String.Format("{0}: {1}", username, content_without_enter)
            Else
                ' In one-to-one chats the name is the local user's display name when the bare JID
                ' is the local user's key; otherwise it is the contact's name.
                If msg.From.Bare = ExClient.Client.UserKey Then
                    username = ExClient.Client.Displayname
                Else
                    username = xArg.ToUser.Name
                End If
            End If
            ' Despite its name, this is True when the sender resolved to the local user's display
            ' name, so it marks the local user's own edits.
            isIncomingMsg = username.Equals(ExClient.Client.Displayname)
            ' In the default view the window counts as active only if this chat's tab is the
            ' active one. An idle user also makes it inactive. This decides between the "edit" and
            ' "o_edit" bullet classes and whether the edit counts as unread.
            If isActiveChatWindow AndAlso DEFAULTVIEW Then
                If ICHAT_TABS.IsActiveChatKey(xArg) Then
                    isActiveChatWindow = True
                Else
                    isActiveChatWindow = False
                End If
            End If
            If isActiveChatWindow AndAlso IsUserIdle() Then
                isActiveChatWindow = False
            End If
            Dim elemMsg As HtmlElement = webChat.Document.GetElementById(elemID)
            ' Without body HTML or an existing bubble, a complete edit message is built and
            ' appended. In that path elemContent stays unassigned, and the later bullet styling
            ' depends on that.
            If webChat.Document.Body.InnerHtml Is Nothing OrElse elemMsg Is Nothing Then
                bulletClass = HtmlHelper.GetBulletImage("", CStr(IIf(isActiveChatWindow, "edit", "o_edit")))
                strHtml = ICHAT_DESIGN.GetEditMessage(msgID, username, chatDate, bulletStyle, bulletClass, txtformat, content, replyMessage, xArg.IsChatRoom, xArg.Key)
                AppendHtml(xArg.Key, strHtml, "")
            Else
                If elemMsg IsNot Nothing Then
                    Dim ackType As String = IIf(isActiveChatWindow, "edit", "o_edit")
                    Dim filedescription_class As String = "bubble-emotion"
                    elemContent = CStr(ICHAT_DESIGN.GetBubbleBulletMessage(msgID, "edit_bullet", "", HtmlHelper.GetBulletImage("", ackType), "", False, #1/1/1900#, "", "", False))
                    ' A file bubble with a description and no reply or forward is updated through
                    ' the page script "updatefiledescription" instead of being rebuilt. For the
                    ' local user's own edits the bullet and emotion class switch to the edit
                    ' variants.
                    If IsContainsFileDescription(elemMsg) AndAlso String.IsNullOrEmpty(replyMessage) AndAlso String.IsNullOrEmpty(forwardMessage) Then
                        If isIncomingMsg Then
                            ackType = "edit"
                            elemContent = CStr(ICHAT_DESIGN.GetBubbleBulletMessage("", "edit_bullet", "", HtmlHelper.GetBulletImage("", "edit"), "edit-bubble-emotion", False, #1/1/1900#, "", "", False))
                            filedescription_class = "edit-bubble-emotion"
                        End If
                        Dim bulletClassName As String = ICHAT_DESIGN.GetBulletNewClassName(ackType, xArg.IsGroupChat OrElse xArg.IsChatRoom)
                        Dim elemBullet As HtmlElement = webChat.Document.GetElementById(String.Format("b_{0}", msgID))
                        ' The bullet container gets "bullet edit_bullet" only when
                        ' GetBulletNewClassName returns the ack type unchanged. The first img
                        ' inside the bullet is always restyled.
                        If bulletClassName = ackType Then
                            elemBullet.SetAttribute("className", "bullet edit_bullet")
                        End If
                        elemBullet.GetElementsByTagName("img")(0).SetAttribute("className", bulletClassName)
                        webChat.Document.InvokeScript("updatefiledescription", New String() {elemID, content, elemContent, filedescription_class})

                        ' This flag is passed to the log calls below so the edit is stored as a
                        ' file edit.
                        xArg.IsEditFile = True
                    Else
                        ' The bubble is rebuilt in this order: display-name header taken from the
                        ' old HTML, edit bullet, reply, content with emoji images, forward,
                        ' bullet, reactions, extras. The header is read before InnerHtml is
                        ' cleared, because clearing would lose it.
                        Dim editbullet As String = String.Empty
                        Dim displayname As String = StringHelper.GetNameHtml(elemMsg.InnerHtml)
                        elemMsg.InnerHtml = String.Empty
                        content = Modcommon.ReplaceEmojiSymbolToImage(content)
                        If isIncomingMsg Then
                            editbullet = CStr(ICHAT_DESIGN.GetBubbleBulletMessage("", "edit_bullet", "", HtmlHelper.GetBulletImage("", "edit"), "edit-bubble-emotion", False, #1/1/1900#, "", "", False))
                            ' For the local user's own edits elemContent is replaced by a
                            ' "server-delivered" bullet carrying the message date and sender, and
                            ' a separate edit bullet is placed before the content.
                            elemContent = CStr(ICHAT_DESIGN.GetBubbleBulletMessage(msgID, "", "", HtmlHelper.GetBulletImage("", "server-delivered"), "", xArg.IsChatRoom, msgDate, xArg.Key, username, xArg.IsGroupChat))
                        End If
                        Dim reaction As String = BrowserHelper.GetReactEmojiHtml(xArg.Key)
                        Dim extra As String = BrowserHelper.GetExtraMessageHtml(xArg, msgID)
                        elemMsg.InnerHtml = displayname & editbullet & replyMessage & content & forwardMessage & elemContent & reaction & extra
                    End If
                End If
            End If

            ' An acknowledgement marker is added only when requested and none exists yet for this
            ' message.
            If isAcknowledgement AndAlso webChat.Document.GetElementById(String.Format("a_{0}", msgID)) Is Nothing Then
                SetAcknowledgementMessage(xArg, msgID, table, xArg.IsSeal, "", False, True)
            End If


            ' The part after "_" in "c_<id>" is the message id, so this looks up the bullet
            ' "b_<id>".
            Dim elemBulletMaster As HtmlElement = webChat.Document.GetElementById(String.Format("b_{0}", elemID.Split("_"c)(1)))
            ' isExists means the edit counts as unread. That happens when the client is inactive,
            ' the window is not active, or it is an acknowledgement in a one-to-one chat; edits
            ' from another device also count. The local user's own edits are checked last and
            ' always clear the flag.
            If Not ExClient.Client.IsActive OrElse Not isActiveChatWindow OrElse (isAcknowledgement AndAlso Not xArg.IsChatRoom) Then
                isExists = True
                xArg.NewMessageExists = True
            End If
            If isOtherDevice Then
                isExists = True
            End If
            If isIncomingMsg Then
                isExists = False
            End If
            If elemBulletMaster IsNot Nothing Then
                ' This only runs when elemContent is empty, as after the append path. The bullet
                ' is then marked as edited, and the image class is "edit" (or
                ' "edit-server-delivered" for other devices) when seen or own, and "o_edit"
                ' otherwise.
                If String.IsNullOrEmpty(elemContent) Then
                    elemBulletMaster.SetAttribute("className", "bullet edit_bullet")
                    If (Not isAcknowledgement AndAlso isActiveChatWindow) OrElse (isIncomingMsg OrElse (isActiveChatWindow AndAlso isAcknowledgement AndAlso xArg.IsChatRoom)) Then
                        elemBulletMaster.GetElementsByTagName("img")(0).SetAttribute("className", IIf(isOtherDevice, "edit-server-delivered", "edit"))
                    Else
                        elemBulletMaster.GetElementsByTagName("img")(0).SetAttribute("className", "o_edit")
                    End If
                End If
                ' The recent-tab preview is refreshed only when the bullet exists. It shows as
                ' read when NewMessageExists is not set.
                frmUsers.ChangeRecentTabUserGrid(xArg.Key, Not xArg.NewMessageExists, content_without_enter, xArg.IsGroupChat, xArg.IsChatRoom, False, False, username, True, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
            End If
            ' Without the "saveddb" attribute the edit is written to the group or one-to-one log.
            ' With it, only the unread flag is updated, and only when the edit counts as unread.
            If Not msg.HasAttribute("saveddb") Then
                If xArg.MessageType = MessageType.groupchat Then
                    Actions.EditGroupChatLog(xArg.Key, msgID, msg.Body, chatDate, isExists, isAcknowledgement, xArg.IsEditFile, "")
                Else
                    Actions.EditLog(xArg.ToUser.UserId, msgID, msg.Body, chatDate, isExists, False, True, isAcknowledgement, xArg.IsEditFile, "")
                End If
            Else
                If isExists Then
                    If xArg.MessageType = MessageType.groupchat Then
                        Actions.UpdateGroupUnreadMessage(xArg.Key, {msgID}, table, isExists)
                    Else
                        Actions.UpdateUnreadMessage(xArg.ToUser.UserId, msgID, table, isExists)
                    End If

                End If
            End If

            ' Emoji in the tab text are converted only for others' edits while notifications are
            ' enabled, not snoozed and not paused.
            If Not isIncomingMsg AndAlso xArg.IsNotification AndAlso Not xArg.IsSnooze AndAlso Not IS_PAUSE_NOTIFY Then
                ChangeEmojiMsgToCodeIntab(xArg, msg, False)
            End If

            ' Edits from another device send no reports. The message id is set to the edited id so
            ' any report refers to the original message. Unread edits are recorded in the unread
            ' collection (acknowledgements only in chat rooms), and one-to-one chats get a
            ' delivery report; seen edits get a displayed report.
            If Not isOtherDevice Then
                msg.Id = msgID
                If isExists OrElse isAcknowledgement Then
                    If (Not isAcknowledgement OrElse xArg.IsChatRoom) Then UnreadMessageCollection.Add(xArg.Key, msgID, chatDate, False)
                    If Not (xArg.IsChatRoom OrElse xArg.IsGroupChat) Then MessageAcknowledgement.SendDeliveryReport(msg)
                Else
                    MessageAcknowledgement.SendDisplayedReport(msg)
                End If
                ' The sound plays under the same conditions as the emoji conversion above, except
                ' that it is also skipped when the call comes from a notification.
                If Not isFromNotification AndAlso Not isIncomingMsg AndAlso xArg.IsNotification AndAlso Not xArg.IsSnooze AndAlso Not IS_PAUSE_NOTIFY Then
                    PlayMessageSound()
                End If
            End If

            ' The page is repainted in every successful case. The new-message check runs only when
            ' the window is active.
            If isActiveChatWindow Then
                CheckNewMessageExists()
            End If
            webChat.Invalidate()
            Return True
        Catch ex As Exception
            LogData("EditMessage", ex)
        End Try
        Return False
    End Function
#End Region
#End Region
#End Region

#Region "Buzz"
    ''' <summary>
    ''' Nothing happens when buzz sound is off or the user is in do-not-disturb status. The sound
    ''' file plays only if it exists, but StartRingingForVoiceCall is called either way.
    ''' </summary>
    Public Function PlayBuzzSound()
        Try
            If Not IS_BUZZ_SOUND OrElse ExClient.Client.UserStatus = ShowType.dnd Then Exit Function
            If File.Exists(BUZZ_SOUND) Then IPLAY_SOUND.PlaySound(BUZZ_SOUND)
            StartRingingForVoiceCall()
        Catch ex As Exception
            LogData("PlayBuzzSound", ex)
        End Try

    End Function

#End Region

#Region "AutoReply"

    ''' <summary>
    ''' Returns True only for one-to-one chats whose custom status, read from the personal message,
    ''' has a non-blank reply with ChatWindow "Minimize". It clears Chatwindow as a side effect. An
    ''' exception is logged and yields False.
    ''' </summary>
    Public Function CheckAutoReplyMsg(xArg As ExtendsChatArgs) As Boolean
        Try
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                Return False
            End If

            Dim arstatus As CustomStatus
            arstatus = CustomStatusHelper.GetCustomStatus(ExClient.Client.PersonalMessage)
            Chatwindow = String.Empty
            If Not arstatus Is Nothing Then
                If Not arstatus.ReplyMessage.Trim.Equals("") Then
                    If arstatus.ChatWindow.Equals("Minimize") Then

                        Return True

                    End If
                End If

            End If
            Return False
        Catch ex As Exception
            LogData(ex)


        End Try

    End Function
    ''' <summary>
    ''' Runs only for one-to-one chats. It sets Chatwindow before calling
    ''' ChangeChatwindowstateforAutoreply, which reads that field, and prefixes the reply with "Auto
    ''' Reply : ".
    ''' </summary>
    Public Sub CheckForAutoReply(ByVal msgsent As Boolean, ByVal xArg As ExtendsChatArgs)

        Try
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                Return
            End If
            Dim arstatus As CustomStatus
            Dim amsg As String
            arstatus = CustomStatusHelper.GetCustomStatus(ExClient.Client.PersonalMessage)
            Chatwindow = String.Empty
            If Not arstatus Is Nothing Then
                If Not arstatus.ReplyMessage.Trim.Equals("") Then
                    Chatwindow = arstatus.ChatWindow
                    amsg = "Auto Reply : " & arstatus.ReplyMessage
                    ' Nothing happens unless CanAutoReplyUser allows this contact. The contact is
                    ' recorded only when msgsent is True, so a call with msgsent False changes the
                    ' window state without recording the contact or sending anything.
                    If CustomStatusHelper.CanAutoReplyUser(xArg.ToUser.UserId) Then
                        If msgsent Then CustomStatusHelper.AddAutoReplyUser(xArg.ToUser.UserId)
                        ChangeChatwindowstateforAutoreply(amsg, msgsent, xArg)
                    End If
                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' When msgsent is True, the reply is passed through ReplaceAmpLT and ReplaceAmpGT, shown
    ''' locally via OutgoingMessage and registered as unread. Its namespace and its first child's
    ''' namespace are cleared before it is sent.
    ''' </summary>
    Private Sub ChangeChatwindowstateforAutoreply(ByVal amsg As String, ByVal msgsent As Boolean, ByVal xArg As ExtendsChatArgs)
        Try
            If msgsent Then
                Dim msg As New client.Message
                msg.Type = xArg.MessageType
                amsg = StringHelper.ReplaceAmpLT(amsg)
                amsg = StringHelper.ReplaceAmpGT(amsg)

                msg.Body = amsg
                msg.To = xArg.ToUser.JKey
                msg.Id = GetUniqueAlphaNumericID
                OutgoingMessage(xArg, msg, False)

                AddUnReadMessageID(xArg, msg.Id, False)
                CType(msg, Node).Namespace = String.Empty
                If msg.FirstChild IsNot Nothing Then
                    CType(msg.FirstChild, Node).Namespace = String.Empty
                End If
                ExClient.Client.Send(msg)
            End If
            ' In the default view a hidden main form is shown minimized, unless the setting is
            ' "Close". An off-screen position is reset first.
            If DEFAULTVIEW AndAlso Not frmMain.Visible AndAlso Not Chatwindow.Equals("Close") Then
                If frmMain.Location.X < 0 OrElse frmMain.Location.Y < 0 Then frmMain.SetWindowSize()
                frmMain.WindowState = FormWindowState.Minimized
                frmMain.Visible = True
            End If
            ' The recognised settings are "Open Normal", "Close" and "Minimize"; any other value
            ' leaves the window as it is. The popup view acts on this form, the tabbed view on the
            ' main form.
            Select Case Chatwindow
                Case "Open Normal"
                    If WINDOW_VIEW = WindowViewType.Popup Then
                        Me.WindowState = FormWindowState.Normal
                    Else
                        frmMain.WindowState = FormWindowState.Normal
                    End If
                Case "Close"
                    ' The chat answered, not the tab in view, is the one the timer closes.
                    _closeTimerArg = xArg
                    StartCloseTimer()
                Case "Minimize"
                    If WINDOW_VIEW = WindowViewType.Popup Then
                        Me.WindowState = FormWindowState.Minimized
                    Else
                        ' The main form is minimized without taking focus, and only if it is not
                        ' already minimized.
                        If Not frmMain.WindowState = FormWindowState.Minimized Then
                            ExShowWindow(frmMain.Handle.ToInt64, AppWinStyle.MinimizedNoFocus)
                        End If
                    End If


            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the existing chat form, falling back to a group chat form. If neither exists, it opens
    ''' a window for the user derived from the chat key and scrolls it to the bottom; it exits
    ''' quietly when that user is unknown. Otherwise the tab is marked shown and made active.
    ''' </summary>
    Public Sub MakeActiveWindow(chatKey As String)
        Dim chatForm As ChatMaster
        Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
        Dim msg As client.Message
        Try
            If ICHAT_TABS.IsChatFormExsits(chatKey) Then
                chatForm = ICHAT_TABS.GetChatForm(chatKey)
                If chatForm Is Nothing AndAlso ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                    chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
                End If
            End If
            If chatForm Is Nothing Then
                Dim toUser As LUser = UserCollection.GetUser(Modcommon.UserID(chatKey))
                If toUser Is Nothing Then
                    Exit Sub
                End If
                chatForm = ICHAT_TABS.OpenChatWindow(toUser, msg, True, False, False, False, False, False, False)
                chatForm.ScrollToBottom(xArg, False, False)
            Else
                If Not xArg.chatshown Then
                    chatForm = ICHAT_TABS.GetChatForm(chatKey)
                    xArg.chatshown = True
                End If
                SetActiveChatWindow(chatKey, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
#Region "notifications"
    ''' <summary>
    ''' Shows a generic "You have New Message" text rather than the message content, and only when
    ''' MSG_NOTIFY_BOTTOM is set.
    ''' </summary>
    Public Sub ShowNotifyBottom(xArg As ExtendsChatArgs)
        Try
            If MSG_NOTIFY_BOTTOM Then ShowNotification(xArg, "You have New Message", xArg.Key, "You have New Message", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Forwards to Actions.ShowNotification with this form, the chat key, both texts and the buzz
    ''' flag.
    ''' </summary>
    Public Sub ShowNotification(xArg As ExtendsChatArgs, ByVal displayMessage As String, ByVal chatKey As String, ByVal escapeMessage As String, Optional ByVal isBuzz As Boolean = False)
        Actions.ShowNotification(Me, chatKey, displayMessage, escapeMessage, isBuzz)
    End Sub
#End Region

#Region "ForGetDisplayHtml"

    ''' <summary>
    ''' Uses the current tab's arguments and the local user's own display name.
    ''' </summary>
    Public Function GetDisplaynameHtml() As String
        Dim xArg = GetExtendsArg()
        Return GetDisplaynameHtml(xArg, ExClient.Client.Displayname)
    End Function
    ''' <summary>
    ''' Emits a name header only when the sender or minute differs from the previous message.
    ''' PrevName and PrevDate are always updated, so messages from one name within one minute share
    ''' a single header.
    ''' </summary>
    Public Function GetDisplaynameHtml(ByVal xArg As ExtendsChatArgs, ByVal displayName As String) As String
        Dim html As String = String.Empty
        Try
            If Not IsLastUser(xArg, displayName, Now) Then
                html = ICHAT_DESIGN.GetDisplaynameHTML(displayName, Now, CStr(xArg.Gcolor(displayName)))
            End If
            xArg.PrevName = displayName
            xArg.PrevDate = Now
            Return html
        Catch ex As Exception
            LogData("GetDisplaynameHtml", ex)
        End Try
    End Function
    ''' <summary>
    ''' The 1900 default date means "now". In chat and broadcast conversations the name is always
    ''' forced to the contact's name.
    ''' </summary>
    Public Function GetToUserDisplaynameHtml(ByVal xArg As ExtendsChatArgs, Optional ByVal displayName As String = "", Optional ByVal createdTime As Date = #1/1/1900#) As String
        Dim html As String = String.Empty
        Try
            If createdTime.Year = 1900 Then createdTime = Now
            If xArg.MessageType = MessageType.chat OrElse xArg.MessageType = MessageType.broadcast Then displayName = xArg.ToUser.Name
            If Not IsLastUser(xArg, displayName, createdTime) Then
                html = ICHAT_DESIGN.GetToUserDisplaynameHTML(displayName, createdTime, CStr(xArg.Gcolor(displayName)))
            End If
            xArg.PrevName = displayName
            xArg.PrevDate = createdTime
            Return html
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns False when there is no previous name or the previous date is the 1900 placeholder.
    ''' Otherwise times are compared to the minute, so 10:15:05 and 10:15:55 match while 10:15:59
    ''' and 10:16:00 do not.
    ''' </summary>
    Public Function IsLastUser(ByVal xArg As ExtendsChatArgs, ByVal displayName As String, ByVal chatTime As Date) As Boolean
        Try
            If xArg.PrevName Is Nothing Then xArg.PrevName = String.Empty
            If IsDBNull(xArg.PrevDate) Then xArg.PrevDate = #1/1/1900#
            Dim isReset As Boolean
            If String.IsNullOrEmpty(xArg.PrevName) OrElse xArg.PrevDate.Year = 1900 Then isReset = True
            Return (Not isReset AndAlso xArg.PrevName.Equals(displayName) AndAlso xArg.PrevDate.ToString("yyyy/MM/dd hh:mm tt", CultureInfo.InvariantCulture).Equals(chatTime.ToString("yyyy/MM/dd hh:mm tt", CultureInfo.InvariantCulture)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Same rule as IsLastUser, but it uses separate gallery fields, so gallery grouping does not
    ''' disturb transcript grouping.
    ''' </summary>
    Public Function IsGalleryLastUser(ByVal xArg As ExtendsChatArgs, ByVal displayName As String, ByVal chatTime As Date) As Boolean
        Try
            If xArg.GalleryPrevName Is Nothing Then xArg.GalleryPrevName = String.Empty
            If IsDBNull(xArg.GalleryPrevDate) Then xArg.GalleryPrevDate = #1/1/1900#
            Dim isReset As Boolean
            If String.IsNullOrEmpty(xArg.GalleryPrevName) OrElse xArg.GalleryPrevDate.Year = 1900 Then isReset = True
            Return (Not isReset AndAlso xArg.GalleryPrevName.Equals(displayName) AndAlso xArg.GalleryPrevDate.ToString("yyyy/MM/dd hh:mm tt", CultureInfo.InvariantCulture).Equals(chatTime.ToString("yyyy/MM/dd hh:mm tt", CultureInfo.InvariantCulture)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The location is computed by ICHAT_TABS from this form and the current tab's arguments.
    ''' </summary>
    Public Function GetChatToolLocation(ctlW As Short, ctlH As Short) As Point
        Return ICHAT_TABS.GetChatToolLocation(Me, GetExtendsArg, ctlW, ctlH)
    End Function
#End Region


#Region "Load Content"


    ''' <summary>
    ''' Targets the current tab's arguments and key.
    ''' </summary>
    Public Sub Load_Content(ByVal html As String, Optional ByVal isIncoming As Boolean = False, Optional ByVal messageID As String = "")
        Dim xArg = GetExtendsArg()
        Load_Content(xArg, xArg.Key, html, isIncoming, messageID)
    End Sub

    ''' <summary>
    ''' With a message id, it records the id with the current time as the latest history message
    ''' and, outside chat rooms, writes it to SyncMessageLog. It then appends the HTML and scrolls
    ''' to the bottom, with isIncoming passed as the blink flag.
    ''' </summary>
    Public Sub Load_Content(ByVal xArg As ExtendsChatArgs, ByVal cKey As String, ByVal html As String, Optional ByVal isIncoming As Boolean = False, Optional ByVal messageID As String = "")
        Try
            If Not String.IsNullOrEmpty(messageID) Then
                xArg.SetHistoryLatestMessageIDs(messageID, Now)
                If Not xArg.IsChatRoom Then
                    SyncMessageLog.Write(messageID)
                End If
            End If
            AppendHtml(cKey, html, "")
            ScrollToBottom(xArg, isIncoming, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the current tab's key and defers to the key-based overload.
    ''' </summary>
    Public Function LoadContentToElement(ByVal messageId As String, ByVal elementID As String, ByVal content As String, ByVal isImageFile As Boolean, ByVal fileDescription As String) As Boolean
        Dim xArg = GetExtendsArg()
        Return LoadContentToElement(xArg.Key, messageId, elementID, content, isImageFile, fileDescription)
    End Function

#End Region

    ''' <summary>A file bubble that carries a description (edited in place, not rebuilt).</summary>
    Private Function IsContainsFileDescription(elem As HtmlElement) As Boolean
        ' Checks for Nothing first. Any occurrence of the text "file-description" in the inner
        ' HTML counts.
        Return elem IsNot Nothing AndAlso elem.InnerHtml IsNot Nothing AndAlso elem.InnerHtml.Contains("file-description")
    End Function

End Class
