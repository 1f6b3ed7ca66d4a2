' Renders a message this user sends into the chat web view and records it, then keeps the view's
' scroll position and "new message" arrows in step with it. OutgoingMessage reads the packet's
' attributes, turns the body into HTML and appends it through AppendHtml. It saves the message to
' the log unless the chat is sealed or the message is a buzz, and it stores it as offline when the
' client is not authenticated. It then calls ScrollToBottom, which decides whether to scroll or to
' start the blinking arrow. The arrow routines share the pictures, TmrArrowBlink and the flags on
' the ExtendsChatArgs, so each start or stop must set the flags and the controls together.
Imports System.ComponentModel
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Timers
Imports System.Web
Imports System.Web.HttpUtility
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.Devices
Imports Microsoft.Win32
Imports NAudio.CoreAudioApi
Imports NAudio.Dsp
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports NHunspell
Imports OM.ChatCommands
Imports OM.Client
Imports OM.Common
Imports OM.DragDrop
Imports OM.File
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq.roster
Imports OM.Packet.protocol.server
Imports OM.Plugin
Imports OM.RD
Imports OM.Snip
Imports OM.User
Imports PrivoRio.Forms
Imports OM.OMDB
Imports PrivoRio.DBModel.OMDB
Imports System.Media

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Other Events and functions"

    ''' <summary>
    ''' Builds the HTML for an outgoing packet, which may come from this device or from another
    ''' device (isOtherDevice), and records it. A "replace" child edits or deletes an existing
    ''' message instead of appending a new one. Any exception is logged and the message is dropped
    ''' from the view.
    ''' </summary>
    Private Sub OutgoingMessage(ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message, Optional isOtherDevice As Boolean = False)
        Dim color As String
        Dim headingSize As String
        Dim isBlueMessage As Boolean
        Dim isHeadingRemoved As Boolean
        Dim js As JsonMessage
        Dim isSuccess As Boolean
        Dim isfailed As Boolean
        Dim mobileTimeText As String
        ' The default bullet is "read". The one-to-one branch replaces it with a delivery bullet
        ' only while SuccClass is True.
        Dim ack As String = HtmlHelper.GetBulletImage(String.Empty, "read")
        xArg.ChatTime = Now
        ' Tells the design helpers whether this sender also wrote the previous message, so
        ' consecutive messages can be grouped.
        Dim isLastSender As Boolean = IsLastUser(xArg, ExClient.Client.Displayname, xArg.ChatTime)
        Dim msgText = msg.Body
        Dim errorMessage As String = String.Empty
        Dim isCall As Boolean = False
        Dim replyMessage As String = String.Empty
        Dim repliedMessage As String = String.Empty
        Dim replyMsgID As String = String.Empty
        Dim SuccClass As Boolean = True
        Dim clientFiles As String = String.Empty
        Dim msgack As String = String.Empty
        ' A "notify" attribute marks an API notification, which is rendered with its own title and
        ' colour instead of the normal bubble.
        Dim notify As Boolean = msg.HasAttribute("notify")
        Dim apiTitle As String = String.Empty
        Dim notifyColor As String = String.Empty
        Dim doUTF8 As Boolean = True

        Try
            If notify Then
                apiTitle = msg.GetAttribute("apititle")
                notifyColor = msg.GetAttribute("color")
                If msg.HasAttribute("otr") Then
                    ' doUTF8 is True only when "otr" is exactly "0". A notification without "otr"
                    ' gets False, so it is not written to the log and is rendered with Not doUTF8
                    ' = True.
                    doUTF8 = msg.GetAttribute("otr").Equals("0")
                Else
                    doUTF8 = False
                End If
                If notifyColor Is Nothing Then
                    notifyColor = String.Empty
                End If
                ' A notification without a title shows the user's own display name.
                If String.IsNullOrEmpty(apiTitle) Then
                    apiTitle = ExClient.Client.Displayname
                End If
            End If

            If msg.HasAttribute("files") Then
                clientFiles = msg.GetAttribute("files")
            End If

            If msg.HasAttribute("fdescription") Then
                mobileTimeText = msg.GetAttribute("fdescription")
            End If

            If msg.HasAttribute("ack") Then
                isSuccess = msg.GetAttribute("ack").Equals("1")
                ' SuccClass is still True at this point, so IIf picks "s-inactive" whatever "ack"
                ' holds. isSuccess carries the actual ack value ("1") into the log and the edit
                ' path.
                msgack = ICHAT_DESIGN.GetAcknowledgementBulletImage(IIf(SuccClass = False, "s-active", "s-inactive"))
            End If
            If msg.HasAttribute("rid") Then
                replyMsgID = msg.GetAttribute("rid")
                ' GetReplyMessage fills js by reference. When it returns a JsonMessage, its
                ' Message replaces the body as the text to display.
                replyMessage = HtmlHelper.GetReplyMessage(xArg, js, msg.Body, UserID(xArg.Key), xArg.Key, replyMsgID, xArg.Gcolor, "", Me, Nothing, "S", clientFiles, msg.Id, False, False, 0L, "", "", "", False)
                ' An "rid" of "1" moves the built HTML into repliedMessage and clears
                ' replyMessage. An "rid" of "4" marks the message as failed, which skips
                ' local-path conversion further down.
                If Not replyMsgID = "1" Then
                    If replyMsgID = "4" Then
                        isfailed = True
                    End If
                Else
                    repliedMessage = replyMessage
                    replyMessage = String.Empty
                End If
                If js IsNot Nothing Then
                    msgText = js.Message
                End If
            End If

            If msg.HasAttribute("call") Then
                ' Call text is rewritten only in one-to-one chats, where msg.To names the other
                ' user.
                If xArg.IsGroupChat = False Then
                    If Not msg.Body.ToString.Contains(":") Then
                        msgText = ChangeLanguageForText("Call to") & " " & UserCollection.GetUser(UserID(msg.To)).Name
                    Else
                        ' A body containing ":" is treated as carrying a duration in its last five
                        ' characters. A body ending in "01:23" becomes "Call to <name> (01:23)".
                        msgText = ChangeLanguageForText("Call to") & " " & UserCollection.GetUser(UserID(msg.To)).Name & " (" & Microsoft.VisualBasic.Right(msg.Body.ToString, 5) & ")"
                    End If
                    isCall = True
                End If
            End If

            If msg.HasAttribute("buzz") Then
                PlayBuzzSound()
                StartBuzzTimer(True)
                ' A buzz is flagged as a blue message, and the logging block below skips blue
                ' messages.
                isBlueMessage = True
            End If

            msgText = ReplaceEmojiSymbolToImage(msgText)

            ' isHtml is not local and is passed to SaveLog and Saveofflinemsg further down.
            If msg.HasAttribute("ishtml") AndAlso msg.GetAttribute("ishtml").Equals("1") Then
                isHtml = True
            Else
                isHtml = False
            End If

            If isCall = False Then
                ' Call text is left out of PRE conversion. ReplaceToPRE fills color and
                ' isHeadingRemoved by reference, and both are used in the design calls.
                msgText = StringHelper.ReplaceToPRE(msgText, color, isHeadingRemoved)
            End If

            msgText = Pathing.ConvertUrlsToLinks(msgText)

            ' A failed reply (rid "4") keeps local paths as plain text.
            If isfailed = False Then
                msgText = Pathing.ConvertLocalPath(msgText)
            End If

            msgText = PluginReplaceMessage.ReplaceMessage(msgText)

            If notify Then
                msgText = Pathing.ConvertNameToLink(msgText)
            End If

            msgText = StringHelper.ReplaceAMP(msgText)
            msgText = StringHelper.ReplaceCurrencySign(msgText)
            'replace registarion sign
            msgText = StringHelper.ReplaceRegisteredSign(msgText)

            ' The preview fallback keeps the raw body with &amp; and &nbsp; decoded, taken before
            ' any HTML conversion.
            xArg.LastMessage = msg.Body
            xArg.LastMessage = xArg.LastMessage.Replace("&amp;", "&")
            xArg.LastMessage = xArg.LastMessage.Replace("&nbsp;", " ")

            ' headingSize is never set earlier, so it is always "10" here. IIf then gives 10 + 2 =
            ' 12, and style becomes "height:12pt".
            If String.IsNullOrEmpty(headingSize) Then
                headingSize = "10"
            End If

            Dim style As String = String.Format("height:{0}pt", IIf(headingSize > 9, CInt(headingSize) + 2, 12))

            Dim imageHtml As String = String.Empty
            Dim sendTime As String
            Dim chatTime As Date = Now

            If msg.HasAttribute("dt") Then
                ' A sender timestamp "dt" is read as UTC and shown in local time. A time in the
                ' future is clamped to now, so the message is not placed after later ones.
                chatTime = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime()
                If chatTime > Now Then
                    chatTime = Now
                End If
            End If
            ' The time uses the invariant 12-hour format, so 14:05 becomes "02:05 PM".
            sendTime = chatTime.ToString("hh:mm tt", CultureInfo.InvariantCulture)

            If msg.SelectSingleElement("replace") IsNot Nothing Then
                ' An edit with an empty body deletes the original. Otherwise EditMessage decides:
                ' True means the existing element was updated and nothing new should be appended.
                If String.IsNullOrEmpty(msg.Body) Then
                    DeleteMessage(xArg, msg, False)
                    Exit Sub
                Else
                    If EditMessage(xArg, msg, msgText, sendTime, style, color, True, replyMessage, repliedMessage, isOtherDevice, isSuccess, chatTime) Then
                        Exit Sub
                    End If
                End If
            End If

            ' Adds a date separator before the message when chatTime starts a new day in this
            ' chat.
            DisplayDateHeader(xArg.Key, chatTime, False, False)

            ' Group chats use the group layout with no delivery bullet, and they log through the
            ' shorter SaveLog overload.
            If xArg.MessageType = MessageType.GroupChat Then
                If notify Then
                    imageHtml = ApiNotification.GetNotificationMessage(apiTitle, chatTime, msgText, notifyColor, String.Format("c_{0}", msg.Id), True, msg.Id, "", "", "", "", Not doUTF8)
                Else
                    imageHtml = ICHAT_DESIGN.GetGroupchatOutgoingMessage(Me, xArg, msg.Id, isLastSender, ExClient.Client.Displayname, chatTime, style, ack, color, msgText, replyMessage, msgack, isHeadingRemoved, mobileTimeText, "shown animated zoomIn fadeInUp", replyMsgID)

                End If
                ' A call message always uses the voice layout, overriding the notification or
                ' bubble HTML.
                If isCall Then
                    imageHtml = ICHAT_DESIGN.GetVoiceMessage(msgText, chatTime)
                End If
                AppendHtml(xArg.Key, imageHtml, msg.Id)
                ' Unencrypted notifications (doUTF8 False) are displayed but not logged.
                If notify = False OrElse doUTF8 Then
                    Actions.SaveLog(chatTime, ExClient.Client.Displayname, xArg.Key, msg.Body, msg.Id, xArg.IsChatRoom, "", False, notify, notifyColor, apiTitle, "", "", False, False, True, False, False, replyMsgID, False, False, isSuccess, "")
                End If
            Else

                ' A "cmd" message keeps the plain "read" bullet unless it also carries "sunread".
                If msg.HasAttribute("cmd") Then
                    SuccClass = False
                    If msg.HasAttribute("sunread") Then
                        SuccClass = True
                    End If
                End If

                Dim bulletText As String

                ' Sealed chats use the lock bullet class and the lock delivery images. Messages
                ' from another device start as "server-delivered" instead of "non-delivered".
                If xArg.IsSeal = False Then
                    bulletText = "bullet"
                    If SuccClass Then
                        ack = HtmlHelper.GetBulletImage(String.Empty, IIf(isOtherDevice, "server-delivered", "non-delivered"))
                    End If
                Else
                    bulletText = "bullet lock_bullet"
                    If SuccClass Then
                        ack = HtmlHelper.GetBulletImage(String.Empty, IIf(isOtherDevice, "lock-server-delivered", "lock-non-delivered"))
                    End If
                End If

                If notify Then
                    imageHtml = ApiNotification.GetNotificationMessage(apiTitle, chatTime, msgText, notifyColor, String.Format("c_{0}", msg.Id), True, msg.Id, "", "", "", "", Not doUTF8)

                Else
                    imageHtml = ICHAT_DESIGN.GetOutgoingMessage(xArg, msg.Id, isLastSender, ExClient.Client.Displayname, chatTime, bulletText, style, ack, color, msgText, replyMessage, repliedMessage, "", msgack, isHeadingRemoved, mobileTimeText, "shown animated zoomIn fadeInUp", replyMsgID)
                End If
                If isCall Then
                    imageHtml = ICHAT_DESIGN.GetVoiceMessage(msgText, chatTime)
                End If
                AppendHtml(xArg.Key, imageHtml, msg.Id)

                ' Sealed chats and buzz messages are never written to the message log.
                If xArg.IsSeal = False AndAlso isBlueMessage = False Then
                    If notify = False OrElse doUTF8 Then
                        Dim isInsert As Boolean = False
                        ' "sunread" marks a copy sent from another device. isInsert is set only
                        ' when the recipient is not Offline or Unavailable.
                        If msg.HasAttribute("sunread") Then
                            isOtherDevice = True
                            Select Case xArg.ToUser.UserStatus
                                Case UserStatus.Offline, UserStatus.Unavailable

                                Case Else
                                    isInsert = True
                            End Select
                        End If
                        ' For a call whose text was rewritten, the readable "Call to …" text is
                        ' logged instead of the raw body.
                        If isCall AndAlso xArg.IsGroupChat = False AndAlso Not msgText = msg.Body Then
                            Actions.SaveLog(chatTime, xArg.ToUser.UserId, "S", xArg.ToUser.Name.ToString(), ExClient.Client.Displayname, msg.Id, msgText, False, False, SuccClass, notify, notifyColor, apiTitle, "", "", isOtherDevice, False, isCall, False, ConvertTextFormat(color), replyMsgID, isInsert, clientFiles, isSuccess, False, "", False, False, False, False, "", isHtml, 0L)
                        Else
                            Actions.SaveLog(chatTime, xArg.ToUser.UserId, "S", xArg.ToUser.Name.ToString(), ExClient.Client.Displayname, msg.Id, msg.Body, False, False, SuccClass, notify, notifyColor, apiTitle, "", "", isOtherDevice, False, isCall, False, ConvertTextFormat(color), replyMsgID, isInsert, clientFiles, isSuccess, False, "", False, False, False, False, "", isHtml, 0L)
                        End If
                    End If
                End If

                ' While disconnected, the bullet is switched to sealed or non-delivered, the
                ' message is flagged unread in the current log table, and it is stored for
                ' resending through Saveofflinemsg.
                If ExClient.Client.Authenticated = False Then
                    If xArg.IsSeal Then
                        SetsealedMessage(xArg, msg.Id)
                    Else
                        SetNondeliveredMessage(xArg, msg.Id)
                    End If
                    OMLOGDB.UpdateUnreadMessage(OMLOGDB.CTableName(Now), CInt(xArg.ToUser.UserId), msg.Id, True)

                    frmMain.Saveofflinemsg(Now, ExClient.Client.UserId, xArg.ToUser.UserId, xArg.ToUser.Name.ToString(), ExClient.Client.Displayname, msg.Id, msg.Body, errorMessage, "", "", "", True, False, False, False, clientFiles, "", "", "", "", 0L, "", True, "", "", "", False, "", False, replyMsgID, isSuccess, isHtml)
                End If
            End If

            ' PrevName and PrevDate feed the next IsLastUser check, so the next message can be
            ' grouped with this one.
            xArg.PrevName = ExClient.Client.Displayname
            xArg.PrevDate = Now
            ScrollToBottom(xArg, False, False)

            If SHOW_RECENT_USERS Then
                Dim DisplayLastMessage As String = GetLastMessage(xArg)
                ' The recent-users row shows msgText with its HTML stripped, unless it already
                ' equals the stored last message. When stripping leaves nothing (for example an
                ' image only), the trimmed raw body is used.
                If msgText <> DisplayLastMessage Then
                    DisplayLastMessage = RegexHelper.RemoveHTMLTag(msgText, True)
                    If DisplayLastMessage = String.Empty Then
                        DisplayLastMessage = xArg.LastMessage.Trim
                    End If
                End If

                frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, DisplayLastMessage, xArg.IsGroupChat, xArg.IsChatRoom, True, False, ExClient.Client.Displayname, False, replyMsgID, False, "", isSuccess, False, Nothing, "", False, True, False, False, False, False, False)
            End If

            xArg.SetHistoryLatestMessageIDs(msg.Id, Now)

            ' Reply previews are shortened by a script in the page. The disposed check guards
            ' against the form closing during the calls above.
            If String.IsNullOrEmpty(replyMsgID) = False Then
                If Me.IsDisposed Then
                    Exit Sub
                End If
                webChat.Document.InvokeScript("ellipsizetextlastelement", New String() {"reply_message"})
            End If
        Catch ex As Exception
            LogData("OutgoingMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each tick toggles picArrowBlink to make it blink. Blinking stops once the view is at the
    ''' bottom.
    ''' </summary>
    Private Sub TmrArrowBlink_Tick(sender As Object, e As System.EventArgs) Handles TmrArrowBlink.Tick


        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If IsWebBrowserDisposed(True) OrElse webChat.Document Is Nothing OrElse webChat.Document.Body Is Nothing Then
                StopBlinkingArrow(xArg, True, True)
                Exit Sub
            End If
            Dim bodyScrollRect As Rectangle = ICHAT_TABS.GetBodyScrollRectangle(Me, xArg)
            Dim bodyClientRect As Rectangle = ICHAT_TABS.GetBodyClientRectangle(Me, xArg)
            Dim scrollTop As Integer = bodyScrollRect.Top
            Dim scrollHeight As Integer = bodyScrollRect.Height
            Dim bodyClientHeight As Integer = bodyClientRect.Height
            ' With scrollHeight 1000, client height 400 and scrollTop 600, the view is at the
            ' bottom and blinking stops. A negative difference means the content is shorter than
            ' the view.
            If scrollTop = (scrollHeight - bodyClientHeight) OrElse scrollTop = (scrollHeight - webChat.Height) OrElse (scrollHeight - bodyClientHeight) < 0 Then
                StopBlinkingArrow(xArg, True, True)
                SetScrollPosition(xArg)

            Else
                If picArrowBlink.Visible = False Then
                    picArrowBlink.Visible = True
                Else

                    picArrowBlink.Visible = False
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Turns off the blink timer and arrow. The reply arrow and the scroll-bottom arrow are each
    ''' hidden only when their flag asks for it, and each matching xArg flag is cleared with it.
    ''' </summary>
    Public Sub StopBlinkingArrow(ByVal xArg As ExtendsChatArgs, Optional ByVal replyArrow As Boolean = True, Optional ByVal ScrollBottomArrow As Boolean = True)
        Try
            TmrArrowBlink.Enabled = False
            picArrowBlink.Visible = False
            If replyArrow Then
                picReplyMsgArrow.Visible = False
                If xArg IsNot Nothing Then
                    xArg.IsReplyMsgArrow = False
                End If
            End If

            If ScrollBottomArrow Then
                picScrollBottomArrow.Visible = False

                If xArg IsNot Nothing Then
                    xArg.IsScrollBottomArrow = False
                End If
            End If
            ' DoEvents lets queued UI messages run, and the form can be closed during them, so
            ' disposal is checked straight after.
            Application.DoEvents()
            If Me.IsDisposed Then
                Exit Sub
            End If
            If xArg IsNot Nothing Then
                xArg.IsBlinkingArrow = False

                ' When xArg is given, new-message checking runs only for the active tab in the
                ' active window. A Nothing xArg goes straight to the check.
                If IsActiveChatTab(xArg.Key) = False Then
                    Exit Sub
                End If

                If IsActiveWindow(Me.Handle) = False Then
                    Exit Sub
                End If
            End If
            CheckNewMessageExists()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The blinking arrow takes the place of the reply arrow. The reply and scroll-bottom flags are
    ''' cleared so only IsBlinkingArrow stays set.
    ''' </summary>
    Public Sub StartBlinkingArrow(ByVal xArg As ExtendsChatArgs)
        Try
            picReplyMsgArrow.Visible = False
            picArrowBlink.Visible = True
            picArrowBlink.BringToFront()
            TmrArrowBlink.Enabled = True

            If xArg IsNot Nothing Then
                xArg.IsBlinkingArrow = True
                If xArg.IsReplyMsgArrow Then
                    xArg.IsReplyMsgArrow = False
                End If

                If xArg.IsScrollBottomArrow Then
                    xArg.IsScrollBottomArrow = False
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The view counts as scrolled up when the body's scroll bottom is below the stored ScrollBot
    ''' or the scroll-bottom arrow is shown. A bottom of 0 falls back to LastScrollBottom. An
    ''' exception returns False.
    ''' </summary>
    Public Function IsScrollInMiddle(ByVal xArg As ExtendsChatArgs) As Boolean
        Try

            Dim wbHeight As Long = ICHAT_TABS.GetBodyScrollBottom(Me, xArg)
            If wbHeight = 0 Then
                wbHeight = xArg.LastScrollBottom
            End If
            Return (wbHeight < xArg.ScrollBot OrElse xArg.IsScrollBottomArrow)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' True only when xArg's key matches the bare address held in _sendKey. Nothing gives False.
    ''' </summary>
    Private Function IsActiveChatKey(ByVal xArg As ExtendsChatArgs) As Boolean
        Try
            If xArg IsNot Nothing Then
                Return xArg.Key = _sendKey.Bare
            Else
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Scrolls the chat to the newest message, unless an incoming message arrives while the reader
    ''' is scrolled up. In that case a blinking arrow is shown instead and the position is kept.
    ''' </summary>
    Public Sub ScrollToBottom(ByVal xArg As ExtendsChatArgs, Optional ByVal isIncoming As Boolean = False, Optional ByVal isSameUser As Boolean = False)
        Try
            If IsWebBrowserDisposed(True) OrElse xArg Is Nothing Then
                Exit Sub
            End If
            If xArg.IsReplyMsgArrow Then
                xArg.IsReplyMsgArrow = False
                picReplyMsgArrow.Visible = False
            End If
            ' The first call with no scroll timer and an active window records the position once
            ' and sets _isScrollTimerEnd. Incoming messages are only checked for the arrow after
            ' that.
            If _isScrollTimerEnd = False AndAlso _tmrScroll Is Nothing Then
                If IsActiveWindow(Me.Handle) Then
                    SetScrollPosition(xArg)
                    _isScrollTimerEnd = True
                End If
            End If

            If ICHAT_TABS.IsActiveChatKey(xArg) OrElse IS_CUSTOM_CLIENT Then
                If isIncoming AndAlso _isScrollTimerEnd Then

                    If IsActiveWindow(Me.Handle) OrElse IS_CUSTOM_CLIENT Then
                        If webChat.Document IsNot Nothing AndAlso IsScrollInMiddle(xArg) Then
                            ' A further message from the same sender leaves the current arrow
                            ' state and scroll position as they are.
                            If isSameUser Then
                                Exit Sub
                            End If
                            If IsActiveChatKey(xArg) Then
                                xArg.IsScrollBottomArrow = False
                                picScrollBottomArrow.Visible = False
                                StartBlinkingArrow(xArg)
                            Else
                                xArg.IsBlinkingArrow = True
                                xArg.IsScrollBottomArrow = False
                                picScrollBottomArrow.Visible = False
                                Exit Sub
                            End If
                        Else
                            ' Not scrolled up, so every arrow is cleared before scrolling.
                            picArrowBlink.Visible = False
                            picReplyMsgArrow.Visible = False
                            xArg.IsReplyMsgArrow = False
                            picScrollBottomArrow.Visible = False
                            xArg.IsScrollBottomArrow = False
                        End If
                    End If
                End If
            End If
            Try
                ' Scrolls when no blinking arrow is showing, or when the message is outgoing. An
                ' empty body is not scrolled, and the stored scroll top is reset to 0.
                If picArrowBlink.Visible = False OrElse Not isIncoming Then

                    If webChat.Document IsNot Nothing AndAlso webChat.Document.Body IsNot Nothing AndAlso webChat.Document.Body.All.Count > 0 Then
                        If xArg.IsScrollBottomArrow Then
                            picScrollBottomArrow.Visible = False
                            xArg.IsScrollBottomArrow = False
                            xArg.ScrollTop = 0
                        End If

                        ICHAT_TABS.ScrollToBottom(Me, xArg)
                        SetScrollTopToXrg(xArg, 0)
                    End If

                End If

            Catch ex As Exception
                LogData("ScrollToBottom1", ex)
            End Try
            ' The position is saved only when no blinking arrow is visible, so a reader who has
            ' scrolled up keeps the old saved position.
            If picArrowBlink.Visible = False Then
                SetScrollPosition(xArg)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the live scroll top, stores it on xArg, and then updates the reply and scroll-bottom
    ''' arrows for the new position.
    ''' </summary>
    Public Sub SetScrollTopToXrg(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing OrElse webChat.Document Is Nothing Then
                Exit Sub
            End If
            If webChat.Created = False Then
                Exit Sub
            End If
            Dim SChatScrollTop As Integer = ICHAT_TABS.GetBodyScrollTop(Me, xArg)
            SetScrollTopToXrg(xArg, SChatScrollTop)
            CheckReplyMessageArrow(xArg)
            CheckScrollBottomMessageArrow(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub CheckReplyMessageArrow(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg.IsReplyMsgArrow Then
                HideReplyArrowOnScroll(xArg)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the scroll-bottom arrow when it is showing. Otherwise lets ShowScrollBottomArrow
    ''' decide whether it should appear.
    ''' </summary>
    Public Sub CheckScrollBottomMessageArrow(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg.IsScrollBottomArrow Then
                HideScrollBottomArrowOnScroll(xArg)
            Else
                'Here check the display of the arrow if it isn't visible and need to show arrow
                ShowScrollBottomArrow(xArg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetScrollTopToXrg(ByVal xArg As ExtendsChatArgs, ByVal scrollTop As Long)
        Try
            xArg.ScrollTop = scrollTop
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ScrollToTop(ByVal xArg As ExtendsChatArgs)
        Try
            ICHAT_TABS.ScrollToTop(Me, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ScrollToElement(ByVal xArg As ExtendsChatArgs, ByVal elem As HtmlElement, Optional increaseHeight As Int16 = 0)
        ICHAT_TABS.ScrollToElement(Me, xArg, elem, increaseHeight)
    End Sub
    ''' <summary>
    ''' Sums OffsetRectangle.Left up the OffsetParent chain to get the page X position. For example,
    ''' 10 inside a parent at 20 inside a body at 0 gives 30. The loop ends when reading the parent
    ''' throws, which happens once the top of the chain is passed.
    ''' </summary>
    Public Function GetXOffSet(ByVal elem As HtmlElement) As Integer
        Try
            Dim offset As Integer = elem.OffsetRectangle.Left
            Dim parent As HtmlElement = elem.OffsetParent
            Dim finished As Boolean = False
            While Not finished
                Try
                    offset += parent.OffsetRectangle.Left
                    parent = parent.OffsetParent
                Catch
                    finished = True
                End Try
            End While
            Return offset
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same walk as GetXOffSet, using Top. An exception outside the loop returns 0 without logging.
    ''' </summary>
    Public Function GetYOffSet(ByVal elem As HtmlElement) As Integer
        Try
            Dim offset As Integer = elem.OffsetRectangle.Top
            Dim parent As HtmlElement = elem.OffsetParent
            Dim finished As Boolean = False
            While Not finished
                Try
                    offset += parent.OffsetRectangle.Top
                    parent = parent.OffsetParent
                Catch
                    finished = True
                End Try
            End While
            Return offset
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Points every image at the Emotions folder next to the executable and keeps only the text
    ''' after the last "/". So "images/smile.gif" becomes "&lt;exe dir&gt;\Emotions\smile.gif", and
    ''' a src without "/" is kept whole.
    ''' </summary>
    Private Function ReplaceImgTag(ByVal document As HtmlDocument) As HtmlDocument
        Try
            Dim uFileName As String
            Dim strFilePath As String = Path.GetDirectoryName(Application.ExecutablePath) + "\Emotions\"
            Dim Images As HtmlElement
            For Each Images In document.Images
                uFileName = Mid(Images.GetAttribute("src"), InStrRev(Images.GetAttribute("src"), "/") + 1)
                Images.SetAttribute("src", strFilePath + uFileName)
            Next

            Return document
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Marks this chat's pending orange messages as read (or "lock" in sealed chats). It then drops
    ''' them from the collection so they are not processed again, and clears the chat from the
    ''' title-bar count and OrangeChatHelper.
    ''' </summary>
    Public Sub ChangeMsgtimeColor(ByVal xArg As ExtendsChatArgs)
        Try
            If IsWebBrowserDisposed(True) Then
                Exit Sub
            End If
            Dim orangeMessage As List(Of String)
            If ICHAT_TABS.GetDocumentBody(Me, xArg) IsNot Nothing Then
                orangeMessage = OrangeMessageCollection.GetOrangeMessages(xArg.Key)
                If orangeMessage IsNot Nothing Then
                    Dim imgCls As String = IIf(xArg.IsSeal, "lock", "read")
                    For Each d As String In orangeMessage
                        ChangeBulletStatus(xArg, d, imgCls)
                    Next
                    OrangeMessageCollection.RemoveUser(xArg.Key)
                End If

            End If
            If TitlebarChatCount.CheckUserExists(xArg.Key) Then
                TitlebarChatCount.ReplaceUser(xArg.Key)
                frmMain.ChangeTitleInTaskBar(False)
            End If
            OrangeChatHelper.RemoveChat(xArg.Key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Changes the bullet element "b_&lt;id&gt;" to the sealed lock style. A missing element is
    ''' ignored.
    ''' </summary>
    Private Sub SetsealedMessage(ByVal xArg As ExtendsChatArgs, ByVal id As String)
        Try

            webChat.Document.Body.Document.GetElementById("b_" & id).SetAttribute("className", "bullet lock_bullet")
            webChat.Document.Body.Document.GetElementById("b_" & id).InnerHtml = HtmlHelper.GetBulletImage(String.Empty, "lock")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Shows the not-delivered bullet with its tooltip on element "b_&lt;id&gt;". A missing element
    ''' is ignored.
    ''' </summary>
    Private Sub SetNondeliveredMessage(ByVal xArg As ExtendsChatArgs, ByVal id As String)
        Try
            webChat.Document.Body.Document.GetElementById("b_" & id).InnerHtml = HtmlHelper.GetBulletImage("Not delivered yet!", "non-delivered")
        Catch
        End Try
    End Sub
#End Region

End Class
