Imports System.IO
Imports Newtonsoft.Json
Imports NAudio.Wave
Imports PrivoRio.SearchHighlighting
Imports PrivoRio.Codec
Imports OM
Imports OM.FileInfoList
Imports OM.Common
Imports OM.Common.language
Imports OM.OMDB.DTO
Imports OM.OMDB
Imports OM.RD
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region " Variables "
#End Region

#Region " Access variables from other form "

    Public Sub ScrollMessageInchat(ByVal messageID As String, ByVal xArg As ExtendsChatArgs, ByVal blinkarrow As Boolean)
        Try
            Dim element As HtmlElement = webChat.Document.GetElementById(String.Format("c_{0}", messageID))
            If element IsNot Nothing Then
                Dim rct As Rectangle = element.OffsetRectangle
                Dim bodyrct As Rectangle = ICHAT_TABS.GetBodyClientRectangle(Me, xArg)
                ' A message taller than the visible body minus 20 pixels is scrolled to its top so
                ' its start stays in view. Anything shorter, or a missing element, scrolls to the
                ' bottom.
                If rct.Height > (bodyrct.Height - 20) Then
                    ScrollToElement(xArg, element, 0)
                Else
                    ScrollToBottom(xArg, blinkarrow, False)
                End If
            Else
                ScrollToBottom(xArg, blinkarrow, False)
            End If
        Catch ex As Exception
            LogData("IncomingMessage", ex)
        End Try
    End Sub

    Public Sub DisplayDateHeader(ByVal cKey As String, ByVal sentDate As DateTime, Optional isEearlierMessage As Boolean = False, Optional isForward As Boolean = False)
        ICHAT_TABS.DisplayDateHeader(Me, cKey, sentDate, isEearlierMessage, isForward)
    End Sub

    Public Function IsExistsDateHeader(ByVal content As String, Optional needCheckToday As Boolean = True) As Boolean
        Try
            ' This matches a past-date header, or a today/yesterday header when needCheckToday is
            ' set. An exception falls through to False.
            If Not RegexHelper.RegexMatch("<span\s*class\s*=\s*[""']?datefont[""']?\s*>", content) Then
                If needCheckToday Then
                    Return RegexHelper.RegexMatch("<span\s*class\s*=\s*[""']?todaydatefont[""']?\s*>", content)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
        End Try
    End Function

    Public Function IsExistsDateHeader(ByVal content As String, ByVal dt As DateTime) As Boolean
        Try
            ' The day is matched as two digits (5 becomes "05"), then the month text from
            ' ToDateHeaderFormat.
            Return RegexHelper.RegexMatch("<span\s*class\s*=\s*[""']?datefont[""']?\s*>\s*" & dt.ToString("dd") & "\s*<br>\s*</span>\s*<span\s*class\s*=\s*[""']?monthfont[""']?\s*>\s*" + ToDateHeaderFormat(dt) + "\s*</span>", content)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    Public Function IsExistsDateHeaderTodayYesterday(ByVal content As String, ByVal dateinput As String) As Boolean
        Try
            ' dateinput is placed into the pattern as is, so it is read as regex. No whitespace is
            ' allowed before the closing span.
            Return RegexHelper.RegexMatch("<span\s*class\s*=\s*[""']?todaydatefont[""']?\s*>\s*" & dateinput & "</span>", content)
        Catch ex As Exception

        End Try
    End Function

    Private Function EditMessage(ByVal xArg As ExtendsChatArgs, ByVal msg As client.Message, ByVal content As String, ByVal dt As String, bulletStyle As String, txtformat As String, ByVal isFromNotification As Boolean, Optional replyMessage As String = "", Optional forwardMessage As String = "", Optional isOtherDevice As Boolean = False, Optional isAcknowledgement As Boolean = False, Optional ByVal msgDate As DateTime = #1/1/1900#) As Boolean
        Try
            Dim activeWin As Boolean = WinMod.IsActiveWindow(Me.Handle)
            Dim mesgID As String = msg.SelectSingleElement("replace").GetAttribute("id")
            Dim elementid As String = String.Format("c_{0}", mesgID)
            Dim bullet, bulletImage As String
            Dim bubbleBullet As String
            Dim MessageCreatedDate As DateTime
            Dim newMessageExists As Boolean
            Dim existingElement As HtmlElement
            Dim _snDisplayName As String
            Dim lineText As String = StringHelper.HtmlToPlainText(content)
            If msg.HasAttribute("dt") Then
                MessageCreatedDate = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime()
                ' A sender timestamp later than the local clock is clamped to now. This date also
                ' picks the log table below.
                If MessageCreatedDate > Now Then
                    MessageCreatedDate = Now
                End If
            Else
                MessageCreatedDate = Now
            End If

            Dim tableName As String = OMLOGDB.CTableName(MessageCreatedDate)
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                If frmMain.GetServerDisconnect OrElse ExClient.Client().IsPeerClient Then
                    If xArg.IsChatRoom AndAlso msg.From.Resource = ExClient.Client().Displayname Then
                        _snDisplayName = ExClient.Client().Displayname
                    Else
                        _snDisplayName = msg.From.Resource
                    End If
                Else
                    _snDisplayName = msg.From.Resource
                End If
                ' In group chats and rooms the preview line gets the sender name, for example
                ' "Sam: hello".
                lineText = String.Format("{0}: {1}", _snDisplayName, lineText)
            Else
                If msg.From.Bare = ExClient.Client().UserKey Then
                    _snDisplayName = ExClient.Client().Displayname
                Else
                    _snDisplayName = xArg.ToUser.Name
                End If
            End If
            Dim isLocalUser As Boolean = True
            ' "Local" is decided by display name alone, so it depends on the name resolution
            ' above.
            isLocalUser = _snDisplayName.Equals(ExClient.Client().Displayname)
            ' In the tabbed view, a focused window counts as active only when this chat's tab is
            ' the selected one.
            If activeWin AndAlso DEFAULTVIEW Then
                If ICHAT_TABS.IsActiveChatKey(xArg) Then
                    activeWin = True
                Else
                    activeWin = False
                End If
            End If
            ' An idle user is treated as away, so the edit is kept unread.
            If activeWin AndAlso IsUserIdle() Then
                activeWin = False
            End If
            existingElement = Me.webChat.Document.GetElementById(elementid)
            ' If no element exists for the message id, the edit is appended as a new block rather
            ' than replacing anything.
            If webChat.Document.Body.InnerHtml Is Nothing OrElse existingElement Is Nothing Then
                bulletImage = HtmlHelper.GetBulletImage("", IIf(activeWin, "edit", "o_edit"))
                bullet = ICHAT_DESIGN.GetEditMessage(mesgID, _snDisplayName, MessageCreatedDate, bulletStyle, bulletImage, txtformat, content, replyMessage, xArg.IsChatRoom, xArg.Key)
                AppendHtml(xArg.Key, bullet, "")
            ElseIf existingElement IsNot Nothing Then
                Dim editClassName As String = IIf(activeWin, "edit", "o_edit")
                Dim emotionClassName As String = "bubble-emotion"
                bubbleBullet = ICHAT_DESIGN.GetBubbleBulletMessage(mesgID, "edit_bullet", "", HtmlHelper.GetBulletImage("", editClassName), "", False, #1/1/1900#, "", "", False)
                ' This only updates the file description when the edit carries no reply or
                ' forward; otherwise the whole bubble is rebuilt.
                If IsContainsFileDescription(existingElement) AndAlso String.IsNullOrEmpty(replyMessage) AndAlso String.IsNullOrEmpty(forwardMessage) Then
                    If isLocalUser Then
                        editClassName = "edit"
                        bubbleBullet = ICHAT_DESIGN.GetBubbleBulletMessage("", "edit_bullet", "", HtmlHelper.GetBulletImage("", "edit"), "edit-bubble-emotion", False, #1/1/1900#, "", "", False)
                        emotionClassName = "edit-bubble-emotion"
                    End If
                    Dim bulletClassName As String = ICHAT_DESIGN.GetBulletNewClassName(editClassName, xArg.IsGroupChat OrElse xArg.IsChatRoom)
                    Dim bulletElement As HtmlElement = webChat.Document.GetElementById(String.Format("b_{0}", mesgID))
                    If bulletClassName = editClassName Then
                        bulletElement.SetAttribute("className", "bullet edit_bullet")
                    End If
                    bulletElement.GetElementsByTagName("img")(0).SetAttribute("className", bulletClassName)
                    webChat.Document.InvokeScript("updatefiledescription", New String() {elementid, content, bubbleBullet, emotionClassName})
                    xArg.IsEditFile = True
                Else
                    Dim bodyText As String = ""
                    ' The sender name markup is read before the element is cleared, then placed
                    ' back first in the rebuilt content.
                    Dim profileImage As String = StringHelper.GetNameHtml(existingElement.InnerHtml)
                    existingElement.InnerHtml = ""
                    content = ReplaceEmojiSymbolToImage(content)
                    If isLocalUser Then
                        bodyText = ICHAT_DESIGN.GetBubbleBulletMessage("", "edit_bullet", "", HtmlHelper.GetBulletImage("", "edit"), "edit-bubble-emotion", False, #1/1/1900#, "", "", False)
                        bubbleBullet = ICHAT_DESIGN.GetBubbleBulletMessage(mesgID, "", "", HtmlHelper.GetBulletImage("", "server-delivered"), "", xArg.IsChatRoom, msgDate, xArg.Key, _snDisplayName, xArg.IsGroupChat)
                    End If
                    Dim emojiHTML As String = BrowserHelper.GetReactEmojiHtml(xArg.Key)
                    Dim extraHTML As String = BrowserHelper.GetExtraMessageHtml(xArg, mesgID)
                    ' The order of the pieces is the layout order inside the bubble: name, edit
                    ' marker, reply, body, forward, status bullet, reactions, extras.
                    existingElement.InnerHtml = profileImage & bodyText & replyMessage & content & forwardMessage & bubbleBullet & emojiHTML & extraHTML
                End If
            End If
            If isAcknowledgement Then
                Dim acknowledgementElement As HtmlElement = webChat.Document.GetElementById(String.Format("a_{0}", mesgID))
                If acknowledgementElement Is Nothing Then
                    SetAcknowledgementMessage(xArg, mesgID, tableName, xArg.IsSeal, "", False, True)
                End If
            End If

            Dim bulletElem As HtmlElement = webChat.Document.GetElementById(String.Format("b_{0}", elementid.Split("_"c)(1)))
            ' The edit counts as new when the client is inactive, this chat is not in focus, or it
            ' is an acknowledgement outside a chat room. Lines below can still overturn the local
            ' flag.
            If Not ExClient.Client().IsActive OrElse Not activeWin OrElse (isAcknowledgement AndAlso Not xArg.IsChatRoom) Then
                newMessageExists = True
                xArg.NewMessageExists = True
            End If
            If isOtherDevice Then
                newMessageExists = True
            End If
            ' Own edits are never marked new, even from another device. This clears only the local
            ' flag; xArg.NewMessageExists keeps whatever was set above.
            If isLocalUser Then
                newMessageExists = False
            End If

            If bulletElem IsNot Nothing Then
                ' bubbleBullet is filled in whenever an existing element was rebuilt above, so
                ' this runs only when the edit was appended as a new block.
                If String.IsNullOrEmpty(bubbleBullet) Then
                    bulletElem.SetAttribute("className", "bullet edit_bullet")
                    If (isAcknowledgement = False AndAlso activeWin) OrElse isLocalUser OrElse (activeWin AndAlso isAcknowledgement AndAlso xArg.IsChatRoom) Then
                        bulletElem.GetElementsByTagName("img")(0).SetAttribute("className", IIf(isOtherDevice, "edit-server-delivered", "edit"))
                    Else
                        bulletElem.GetElementsByTagName("img")(0).SetAttribute("className", "o_edit")
                    End If
                End If
                ' The recent-chat list is refreshed only when the message's bullet element exists
                ' in the view.
                frmUsers.ChangeRecentTabUserGrid(xArg.Key, Not xArg.NewMessageExists, lineText, xArg.IsGroupChat, xArg.IsChatRoom, False, False, _snDisplayName, True, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
            End If
            ' A message marked saveddb is already stored, so only its unread flag is updated, and
            ' only when the edit counts as new.
            If Not msg.HasAttribute("saveddb") Then
                If xArg.MessageType = MessageType.GroupChat Then
                    EditGroupChatLog(xArg.Key, mesgID, msg.Body, MessageCreatedDate, newMessageExists, isAcknowledgement, xArg.IsEditFile, "")
                Else
                    EditLog(xArg.ToUser.UserId, mesgID, msg.Body, MessageCreatedDate, newMessageExists, False, True, isAcknowledgement, xArg.IsEditFile, "")
                End If
            Else
                If newMessageExists Then
                    If xArg.MessageType = MessageType.GroupChat Then
                        UpdateGroupUnreadMessage(xArg.Key, New String() {mesgID}, tableName, newMessageExists)
                    Else
                        UpdateUnreadMessage(xArg.ToUser.UserId, mesgID, tableName, newMessageExists)
                    End If
                End If
            End If

            If Not isLocalUser AndAlso xArg.IsNotification AndAlso Not xArg.IsSnooze AndAlso IS_PAUSE_NOTIFY = False Then ChangeEmojiMsgToCodeIntab(xArg, msg, False)

            ' Edits from this user's other devices change the view and the log only. No receipt is
            ' sent, no sound plays and msg.Id is left alone.
            If Not isOtherDevice Then
                msg.Id = mesgID
                If newMessageExists OrElse isAcknowledgement Then
                    ' An acknowledgement outside a chat room sends a delivery report but is not
                    ' queued as unread.
                    If Not isAcknowledgement OrElse xArg.IsChatRoom Then
                        UnreadMessageCollection.Add(xArg.Key, mesgID, MessageCreatedDate, False)
                    End If
                    ' Delivery reports go only to one-to-one chats; group and room edits are just
                    ' queued.
                    If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat Then
                        MessageAcknowledgement.SendDeliveryReport(msg)
                    End If
                Else
                    MessageAcknowledgement.SendDisplayedReport(msg)
                End If
                If Not isFromNotification AndAlso Not isLocalUser AndAlso xArg.IsNotification AndAlso Not xArg.IsSnooze AndAlso IS_PAUSE_NOTIFY = False Then
                    PlayMessageSound()
                End If
            End If

            If activeWin Then CheckNewMessageExists()
            webChat.Invalidate()
            Return True
        Catch ex As Exception
            LogData("EditMessage", ex)
        End Try
        Return False
    End Function

    Public Function PlayBuzzSound()
        Try
            ' A disabled buzz or Do Not Disturb status silences both the sound and the ringing.
            If IS_BUZZ_SOUND = False OrElse ExClient.Client().UserStatus = ShowType.DND Then Return Nothing
            If File.Exists(BUZZ_SOUND) Then
                IPLAY_SOUND.PlaySound(BUZZ_SOUND)
            End If
            ' Ringing starts even when the buzz sound file is missing.
            StartRingingForVoiceCall()
        Catch ex As Exception
            LogData("PlayBuzzSound", ex)
        End Try
    End Function

    Public Function CheckAutoReplyMsg(ByVal xArg As ExtendsChatArgs) As Boolean
        Try
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then Return False
            Dim cus As CustomStatus = CustomStatusHelper.GetCustomStatus(ExClient.Client().PersonalMessage)
            Chatwindow = String.Empty
            ' True only for one-to-one chats whose custom status has a non-blank reply and asks to
            ' minimize. It also resets Chatwindow as a side effect. Any exception is logged and
            ' the function falls through to False.
            If cus IsNot Nothing AndAlso Not cus.ReplyMessage.Trim.Equals("") AndAlso cus.ChatWindow.Equals("Minimize") Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub CheckForAutoReply(ByVal msgsent As Boolean, ByVal xArg As ExtendsChatArgs)
        Try
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then Return
            Dim cus As CustomStatus = CustomStatusHelper.GetCustomStatus(ExClient.Client().PersonalMessage)
            Chatwindow = String.Empty
            If cus IsNot Nothing AndAlso Not cus.ReplyMessage.Trim.Equals("") Then
                Chatwindow = cus.ChatWindow
                Dim automsg As String = "Auto Reply : " & cus.ReplyMessage
                ' Users already answered are skipped. A user is recorded only when a reply is
                ' actually sent, so the window state can change without using up the reply.
                If CustomStatusHelper.CanAutoReplyUser(xArg.ToUser.UserId) Then
                    If msgsent = True Then
                        CustomStatusHelper.AddAutoReplyUser(xArg.ToUser.UserId)
                    End If
                    ChangeChatwindowstateforAutoreply(automsg, msgsent, xArg)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ChangeChatwindowstateforAutoreply(ByVal aMsg As String, ByVal msgsent As Boolean, ByVal xArg As ExtendsChatArgs)
        Try
            If msgsent = True Then
                Dim msg As New client.Message
                msg.Type = xArg.MessageType
                ' The reply text has &lt; and &gt; substituted before it becomes the message body.
                aMsg = StringHelper.ReplaceAmpLT(aMsg)
                aMsg = StringHelper.ReplaceAmpGT(aMsg)
                msg.Body = aMsg
                msg.To = xArg.ToUser.JKey
                msg.Id = Func.GetUniqueAlphaNumericID
                ' The reply is shown and queued as unread locally before it goes to the server.
                OutgoingMessage(xArg, msg, False)
                AddUnReadMessageID(xArg, msg.Id, False)
                msg.Namespace = String.Empty
                If msg.FirstChild IsNot Nothing Then msg.FirstChild.Namespace = String.Empty
                ExClient.Client().Send(msg)
            End If
            ' In the tabbed view a hidden main form is first shown minimized, and moved back on
            ' screen if it sits at a negative position. This gives the state change below a
            ' visible window to act on.
            If DEFAULTVIEW AndAlso Not frmMain.Visible AndAlso Not Chatwindow.Equals("Close") Then
                If frmMain.Location.X < 0 OrElse frmMain.Location.Y < 0 Then frmMain.SetWindowSize()
                frmMain.WindowState = FormWindowState.Minimized
                frmMain.Visible = True
            End If
            Select Case Chatwindow
                Case "Open Normal"
                    If WINDOW_VIEW = WindowViewType.Popup Then
                        MyBase.WindowState = FormWindowState.Normal
                    Else
                        frmMain.WindowState = FormWindowState.Normal
                    End If
                Case "Close"
                    StartCloseTimer()
                Case "Minimize"
                    If WINDOW_VIEW = WindowViewType.Popup Then
                        MyBase.WindowState = FormWindowState.Minimized
                    Else
                        If frmMain.WindowState <> FormWindowState.Minimized Then
                            ' MinimizedNoFocus minimizes without taking focus from the window the
                            ' user is in.
                            WinMod.ExShowWindow(frmMain.Handle, AppWinStyle.MinimizedNoFocus)
                        End If
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub MakeActiveWindow(ByVal chatKey As String)
        Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
        Try
            Dim chatClass As ChatMaster
            If ICHAT_TABS.IsChatFormExsits(chatKey) Then
                chatClass = ICHAT_TABS.GetChatForm(chatKey)
                ' Group chats are looked up only when no one-to-one form is found for the key.
                If chatClass Is Nothing AndAlso ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                    chatClass = ICHAT_TABS.GetGroupChatForm(chatKey)
                End If
            End If
            If chatClass Is Nothing Then
                Dim _user As LUser = UserCollection.GetUser(UserID(chatKey))
                ' An unknown user means no window is opened.
                If _user Is Nothing Then Return
                chatClass = ICHAT_TABS.OpenChatWindow(_user, Nothing, True, False, False, False, False, False, False)
                chatClass.ScrollToBottom(xArg, False, False)
                Return
            End If
            If Not xArg.chatshown Then
                chatClass = ICHAT_TABS.GetChatForm(chatKey)
                xArg.chatshown = True
            End If
            SetActiveChatWindow(chatKey, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowNotifyBottom(ByVal xArg As ExtendsChatArgs)
        Try
            If MSG_NOTIFY_BOTTOM Then ShowNotification(xArg, "You have New Message", xArg.Key, "You have New Message", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowNotification(ByVal xArg As ExtendsChatArgs, ByVal displayMessage As String, ByVal chatKey As String, ByVal escapeMessage As String, Optional ByVal isBuzz As Boolean = False)
        Actions.ShowNotification(Me, chatKey, displayMessage, escapeMessage, isBuzz)
    End Sub
    Public Function GetDisplaynameHtml() As String
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        Return GetDisplaynameHtml(xArg, ExClient.Client().Displayname)
    End Function

    'Get Diaplayname html.
    Public Function GetDisplaynameHtml(ByVal xArg As ExtendsChatArgs, ByVal displayName As String) As String
        Dim dnamehtml As String = String.Empty
        Try
            ' The name header is left out while the same sender keeps writing within the same
            ' minute. PrevName and PrevDate are updated either way.
            If Not IsLastUser(xArg, displayName, Now) Then dnamehtml = ICHAT_DESIGN.GetDisplaynameHTML(displayName, Now, xArg.Gcolor(displayName))
            xArg.PrevName = displayName
            xArg.PrevDate = Now
            Return dnamehtml
        Catch ex As Exception
            LogData("GetDisplaynameHtml", ex)
        End Try
    End Function

    Public Function GetToUserDisplaynameHtml(ByVal xArg As ExtendsChatArgs, Optional displayName As String = "", Optional ByVal createdTime As Date = #1/1/1900#) As String
        Dim dnamehtml As String = String.Empty
        Try
            ' Year 1900 is the "no time given" default and means now.
            If createdTime.Year = 1900 Then
                createdTime = Now
            End If
            ' In one-to-one and peer chats the contact's name always replaces the name passed in.
            If xArg.MessageType = MessageType.SingleChat OrElse xArg.MessageType = MessageType.PeerMessage Then
                displayName = xArg.ToUser.Name
            End If
            If Not IsLastUser(xArg, displayName, createdTime) Then
                dnamehtml = ICHAT_DESIGN.GetToUserDisplaynameHTML(displayName, createdTime, xArg.Gcolor(displayName))
            End If
            xArg.PrevName = displayName
            xArg.PrevDate = createdTime
            Return dnamehtml
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    'Check the user is last user or not
    Public Function IsLastUser(ByVal xArg As ExtendsChatArgs, ByVal displayName As String, ByVal chatTime As DateTime) As Boolean
        Try
            If xArg.PrevName Is Nothing Then xArg.PrevName = ""
            If IsDBNull(xArg.PrevDate) Then xArg.PrevDate = #1/1/1900#
            Dim isContactblank As Boolean = False
            If String.IsNullOrEmpty(xArg.PrevName) OrElse xArg.PrevDate.Year = 1900 Then isContactblank = True
            ' This is true only for the same name within the same clock minute. 10:15:05 and
            ' 10:15:59 match, but 10:15:59 and 10:16:00 do not. A blank previous name or a
            ' year-1900 date never matches.
            Return False = isContactblank AndAlso xArg.PrevName.Equals(displayName) AndAlso xArg.PrevDate.ToString("yyyy/MM/dd hh:mm tt", System.Globalization.CultureInfo.InvariantCulture).Equals(chatTime.ToString("yyyy/MM/dd hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function IsGalleryLastUser(ByVal xArg As ExtendsChatArgs, ByVal displayName As String, ByVal chatTime As DateTime) As Boolean
        Try
            If xArg.GalleryPrevName Is Nothing Then xArg.GalleryPrevName = ""
            If IsDBNull(xArg.GalleryPrevDate) Then xArg.GalleryPrevDate = #1/1/1900#
            Dim isContactblank As Boolean = False
            If String.IsNullOrEmpty(xArg.GalleryPrevName) OrElse xArg.GalleryPrevDate.Year = 1900 Then isContactblank = True
            Return False = isContactblank AndAlso xArg.GalleryPrevName.Equals(displayName) AndAlso xArg.GalleryPrevDate.ToString("yyyy/MM/dd hh:mm tt", System.Globalization.CultureInfo.InvariantCulture).Equals(chatTime.ToString("yyyy/MM/dd hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetChatToolLocation(ByVal ctlW As Int16, ByVal ctlH As Int16) As Point
        Return ICHAT_TABS.GetChatToolLocation(Me, GetExtendsArg(), ctlW, ctlH)
    End Function

    Public Sub Load_Content(ByVal html As String, Optional isIncoming As Boolean = False, Optional ByVal messageID As String = "")
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        Load_Content(xArg, xArg.Key, html, isIncoming, messageID)
    End Sub

    Public Sub Load_Content(ByVal xArg As ExtendsChatArgs, ByVal cKey As String, ByVal html As String, Optional isIncoming As Boolean = False, Optional ByVal messageID As String = "")
        Try
            ' The message id is recorded as the latest history entry before display. It is written
            ' to the sync log for everything except chat rooms.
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

    Public Function LoadContentToElement(ByVal messageId As String, ByVal elementID As String, ByVal content As String, ByVal isImageFile As Boolean, ByVal fileDescription As String) As Boolean
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        Return LoadContentToElement(xArg.Key, messageId, elementID, content, isImageFile, fileDescription)
    End Function
#End Region
End Class
