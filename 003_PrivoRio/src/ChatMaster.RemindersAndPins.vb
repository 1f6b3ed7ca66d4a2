' Covers the chat window's reminder, task and leave menus, reaction and pin banners, multi-message
' selection, call-cancel handling and scroll, emoji and tool-icon helpers. Nearly every handler
' reads the current chat's ExtendsChatArgs through GetExtendsArg or GetXArg and then either calls
' into the page in webChat via InvokeScript with the chat key as the first argument, or sends a
' protocol Message to a plug-in through PluginServices. DEFAULTVIEW picks between the tabbed main
' form and this form acting alone, which changes whose window state is read and whether sizes are
' saved. Failures are caught and passed to LogData, so a missing document or chat state ends the
' action quietly.
Imports System.Text
Imports Newtonsoft.Json
Imports OM.Common
Imports OM.OMDB.DTO

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' In the tabbed default view the window state comes from frmMain, otherwise from this form. If
    ''' an exception is caught, the function falls through and returns False, the Boolean default.
    ''' </summary>
    Private Function IsMaximizedState() As Boolean
        Try
            If DEFAULTVIEW Then
                Return frmMain.WindowState = FormWindowState.Maximized
            Else
                Return Me.WindowState = FormWindowState.Maximized
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub OnSetUserLeaves(userIDs As List(Of Long))
        Try
            If DEFAULTVIEW Then
                ' In the tabbed view every open chat is refreshed, skipping keys whose text
                ' contains "conference"; alone, only this form's own send key is checked.
                Dim chatKeys As String() = BrowserChatCollection.GetChatKesys()

                If (chatKeys IsNot Nothing AndAlso chatKeys.Count > 0) Then
                    For i = 0 To chatKeys.Count - 1
                        If Not chatKeys(i).Contains("conference") Then
                            OnSetUserLeave(Modcommon.UserID(chatKeys(i)))
                        End If
                    Next
                End If
            Else
                If Not Me._sendKey.Bare.Contains("conference") Then
                    OnSetUserLeave(Modcommon.UserID(Me._sendKey))
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnSetUserLeave(userID As Long)
        Try
            ' Unknown users and chats with no extended args end the refresh before the page is
            ' touched.
            Dim u As LUser = UserCollection.GetUser(userID)
            If u Is Nothing Then Exit Sub

            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetChatExtendsArg(Me, u.Key)

            If xArg Is Nothing Then
                Exit Sub
            End If

            Dim elementHtml As String = String.Empty
            Dim elementLeaveTitle As String = String.Empty
            ' Both strings are filled by the helper through ByRef arguments; they stay empty if it
            ' finds no leave for the user.
            UserLeavesHelper.GetLeavesCSSClassAndTitle(u.UserId, elementHtml, elementLeaveTitle)

            Dim src = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20_2, "load_20_2.gif")
            ' An embedded loading GIF goes along as the fourth script argument so the page can
            ' show it next to the leave icon.
            Dim html = String.Format("<img class='load' src='{0}' />", src)

            Me.webChat.Document.InvokeScript("changeuserleaveicon", New String() {xArg.Key, elementHtml, elementLeaveTitle, html})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuNewReminder_Click(sender As Object, e As EventArgs) Handles mnuNewReminder.Click
        Try
            Dim xArg = Me.GetExtendsArg()
            ' userId stays 0 for chat rooms, group chats or when ToUser is Nothing, so the
            ' reminder form opens without a preset user.
            Dim userId As Long

            If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat AndAlso xArg.ToUser IsNot Nothing Then
                userId = xArg.ToUser.UserId
            End If

            Actions.OpenNewReminder(userId)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub mnuNewTask_Click(sender As Object, e As EventArgs) Handles mnuNewTask.Click
        Try
            Dim xArg = Me.GetExtendsArg()
            Dim userId As Long
            ' chatroomKey is only assigned for chat rooms; in one-to-one and group chats
            ' OpenNewTask gets Nothing for it, and userId stays 0 outside one-to-one chats.
            Dim chatroomKey As String

            If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat AndAlso xArg.ToUser IsNot Nothing Then
                userId = xArg.ToUser.UserId
            End If

            If xArg.IsChatRoom Then
                chatroomKey = xArg.Key
            End If

            Actions.OpenNewTask(userId, chatroomKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuNewLeave_Click(sender As Object, e As EventArgs) Handles mnuNewLeave.Click
        Try
            OpenNewLeave()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ChatMaster_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        Try
            ' Only the standalone window keeps its own size; in the tabbed view frmMain owns the
            ' layout.
            If Not DEFAULTVIEW Then
                Me.SaveChatSize()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtSend_DragEnter(sender As Object, e As DragEventArgs) Handles txtSend.DragEnter
        Try
            If e.Data.GetDataPresent(DataFormats.Html) Then
                e.Effect = DragDropEffects.Move

                Dim html As String = e.Data.GetData(DataFormats.Html, True)
                ' The flag is reset on every HTML drag so a previous drop cannot leak into this
                ' one.
                isfiledrop = False

                ' The HTML drag format puts a header before the markup, so the tag is found past
                ' index 0. A match at index 0 or none leaves isfiledrop False.
                Dim fragment As Integer = html.ToString().IndexOf("<html>", StringComparison.InvariantCultureIgnoreCase)
                If fragment > 0 Then
                    isfiledrop = True
                    Dim htmlfragment As String = html.ToString().Substring(fragment)
                    ' The final value is whatever GetHtmlImages reports for the fragment,
                    ' replacing the provisional True set just above.
                    isfiledrop = GetHtmlImages(htmlfragment)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblCallCancel_Click(sender As Object, e As EventArgs) Handles lblCallCancel.Click
        Try
            ' The RDPro check runs first and returns, so a pending remote-share request is
            ' cancelled before any voice, remote-desktop or video tags are examined.
            Dim xArg As ExtendsChatArgs = Me.GetExtendsArg()

            ' RDPro: cancel a pending share request for this session.
            If xArg IsNot Nothing AndAlso BELREDOR.RDPro.RdProSettings.Enabled AndAlso BELREDOR.RDPro.RdProSessions.IsActive(xArg.Key) Then
                HideChatStatus(False)
                StopVoiceRequestTimer()
                ' Group chats and rooms stop the shared session with the caller's role (host or
                ' not); one-to-one chats stop it as host with reason "cancelled" and close the
                ' calling UI for that key.
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    Dim isHost = BELREDOR.RDPro.RdProSessions.RoleOf(xArg.Key) = BELREDOR.RDPro.RdProRole.Host
                    StopRDProGroup(xArg, isHost)
                Else
                    StopRDProSession(xArg, True, "cancelled", "", BELREDOR.RDPro.RdProRole.Host)
                    EndRDProCallingUi(xArg.Key)
                End If
                LogData("RDPro: pending share cancelled via Cancel label for " & xArg.Key)
                Return
            End If


            ' Only one branch runs, in this order: voice, then remote desktop, then video, each
            ' chosen when its tag is "R".
            If xArg.VoiceChatTag.Equals("R") Then
                Me.HideChatStatus(False)
                Me.pnlChatToolContainer.Controls.Remove(lblChatStatus)
                Me.StopVoiceRequestTimer()
                CancelVoiceChatcmd(xArg)
                ' The cancel message, icon reset and ringing stop only happen while the shared
                ' CALLREQUEST flag is set, and the flag is cleared so a second click does not send
                ' again.
                If Modcommon.CALLREQUEST = True Then
                    SendVoiceVideocallMessage(False, OM.User.UserServices.GetCurrentUser().Name, True, "")
                    xArg.Iscallmsg = False
                    ChangeVoicechatImage(xArg, "", False, False)
                    CALLREQUEST = False
                    StopRinging()
                End If


            ElseIf xArg.remotedesktopTag.Equals("R") Then

                Me.HideChatStatus(False)
                Me.pnlChatToolContainer.Controls.Remove(lblChatStatus)
                Me.StopVoiceRequestTimer()
                CancelRemoteDesktopcmd(xArg)
                ' Same cleanup as voice but without a cancel chat message; CALLREQUEST is cleared
                ' so the request is treated as finished.
                If CALLREQUEST = True Then
                    xArg.Iscallmsg = False
                    ChangeRemoteDesktopImage(xArg, "", False, False)
                    CALLREQUEST = False
                    StopRinging()
                End If

            ElseIf xArg.VideoChatTag.Equals("R") Then

                ' A pending video request is cancelled by running the same path as the video
                ' button click.
                Video_click(xArg)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblCallCancel_MouseHover(sender As Object, e As EventArgs) Handles lblCallCancel.MouseHover
        Dim textType As Font = lblCallCancel.Font
        lblCallCancel.Font = New Font(textType, FontStyle.Underline)
        ' The old font is disposed only when it was replaced and is not the parent's font, since a
        ' label without its own font shares the parent's instance and disposing it would break the
        ' parent.
        If lblCallCancel.Font IsNot textType AndAlso (lblCallCancel.Parent Is Nothing OrElse textType IsNot lblCallCancel.Parent.Font) Then textType.Dispose()
    End Sub

    Private Sub lblCallCancel_MouseLeave(sender As Object, e As EventArgs) Handles lblCallCancel.MouseLeave
        Dim textType As Font = lblCallCancel.Font
        lblCallCancel.Font = New Font(textType, FontStyle.Regular)
        ' Same replace-and-dispose rule as the hover handler, restoring a regular style.
        If lblCallCancel.Font IsNot textType AndAlso (lblCallCancel.Parent Is Nothing OrElse textType IsNot lblCallCancel.Parent.Font) Then textType.Dispose()
    End Sub

    Public Sub ShowReactNotify(xArg As ExtendsChatArgs, messageID As String, name As String, content As String, monthTable As String, Optional isActive? As Boolean = Nothing, Optional isVoteNotify As Boolean = False)
        Try
            ' Activity is worked out only when the caller passes none. The window must be active,
            ' and outside popup view the chat's tab must also be the active one; otherwise the
            ' chat is flagged as having new messages.
            If Not isActive.HasValue Then
                isActive = WinMod.IsActiveWindow(Me.Handle)
                If WINDOW_VIEW <> WindowViewType.Popup AndAlso isActive Then
                    isActive = ICHAT_TABS.IsActiveChatKey(xArg)
                End If

                If Not isActive Then
                    xArg.NewMessageExists = True
                End If
            End If

            ' When the chat is in view and the page reports the message is already visible, no
            ' banner is shown.
            If isActive AndAlso CBitToBoolean(webChat.Document.InvokeScript("ismessagevisible", {xArg.Key, messageID})) Then
                ' No need to show notify for this message
                Exit Sub
            End If

            If String.IsNullOrEmpty(monthTable) Then
                ' Without a table name the current month's table is used, so reacts on older
                ' messages need the caller to pass their month.
                monthTable = OMLOGDB.CTableName(Now)
            End If

            Dim content2 As String = String.Empty
            Dim isFile As Boolean
            Dim originalDate As Date

            If isVoteNotify Then
                ' Both formatters fill isFile and originalDate by reference; an empty result means
                ' nothing is shown, but auto-close below can still run.
                content2 = Actions.FormatVoteMessage(monthTable, messageID, name, content, isFile, originalDate)
            Else
                content2 = Actions.FormatReactMessage(monthTable, messageID, name, content, isFile, True, originalDate, False)
            End If

            If Not String.IsNullOrEmpty(content2) Then
                Dim imagSource = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc, "closegc.png")
                Dim imagSource_hover = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc1, "closegc1.png")

                Dim html As New StringBuilder()

                Dim date2 As String = String.Empty
                ' originalDate keeps the Date default (year 1) when the formatter sets none, so
                ' the year test leaves date2 empty and the scroll call gets no date.
                If originalDate.Year > 1900 Then
                    date2 = ToStandardDateString(originalDate)
                End If

                ' Clicking the banner text scrolls to the element "c_" plus the message ID in this
                ' chat, passing the date so the page can find older messages.
                Dim attributes As String = String.Format("onclick='javascript:scrolltoelement(""c_{0}"",""{1}"",1,"""",""{2}"")'", messageID, xArg.Key, date2)
                html.AppendFormat("<span {1}>{0}</span>", content2, attributes)
                ' The close icon swaps between the two embedded images on hover and hides this
                ' chat's banner on click.
                html.AppendFormat("<img class='react-notify-close' onmouseover=""mouseoveroutimg(this, '{1}')"" onmouseout=""mouseoveroutimg(this, '{0}')"" onclick=""hidereactnotify('{2}');"" src='{0}'>", imagSource, imagSource_hover, xArg.Key)

                Me.webChat.Document.InvokeScript("showreactnotify", {xArg.Key, html.ToString()})
            End If

            If isActive Then
                ' Only a banner shown in the active chat is scheduled to hide itself; in inactive
                ' chats it stays until closed.
                AutoCloseReactNotify(xArg)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AutoCloseReactNotify(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing OrElse webChat.Document Is Nothing Then
                Exit Sub
            End If

            webChat.Document.InvokeScript("autohidereactnotify", {xArg.Key})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnCustomizeReactEmojisChanged()
        Try
            ' The browser may already be disposed when the emoji settings change; then the page is
            ' left alone.
            If webChat.IsDisposed Then
                Exit Sub
            End If

            webChat.Document.InvokeScript("deletereactelement")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DisplayPinMessage(xArg As ExtendsChatArgs, message As String, Optional chat As Boolean = False)
        Try
            Dim pinMessageInnerHtml As String = String.Empty
            ' An empty message passes an empty string to the page, which clears the pin banner.
            If Not String.IsNullOrEmpty(message) Then
                Dim pinMessage As PinMessageDetails = JsonConvert.DeserializeObject(Of PinMessageDetails)(message)
                If pinMessage Is Nothing Then
                    Exit Sub
                End If

                Dim displayName As String = pinMessage.DisplayName
                ' When the pin has no display name, the user's current name is looked up by
                ' UserID; an unknown user leaves the name empty.
                If String.IsNullOrEmpty(displayName) Then
                    Dim pinnedUser = UserCollection.GetUser(pinMessage.UserID)
                    If pinnedUser IsNot Nothing Then displayName = pinnedUser.Name
                End If

                ' MessageDate is converted with ToDateTime and then to local time before being
                ' placed in the banner HTML.
                pinMessageInnerHtml = BrowserHelper.GetPinMessageInnerHtml(xArg, xArg.Key, displayName, pinMessage.MessageID, pinMessage.Message, ToDateTime(pinMessage.MessageDate).ToLocalTime())
            End If

            ' The chat flag picks which page function shows the banner.
            If chat Then
                Me.webChat.Document.InvokeScript("showpinmessageinchat", {xArg.Key, pinMessageInnerHtml})
            Else
                Me.webChat.Document.InvokeScript("showpinmessage", {xArg.Key, pinMessageInnerHtml})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetPinMessage(xArg As ExtendsChatArgs) As String
        Dim message As String
        Try
            ' The page's answer is trimmed; if the script call throws, the function falls through
            ' and returns Nothing.
            message = Me.webChat.Document.InvokeScript("getpinmessage", {xArg.Key})
            If message IsNot Nothing Then message = message.Trim()
            Return message
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Function GetPinMessageDetails(ele As HtmlElement) As MessageDetails
        Dim pinToUnpinDetails As New MessageDetails()
        Try
            ' ID, name and time come from the attributes "mid", "un" and "tm" of the clicked
            ' banner element.
            pinToUnpinDetails.MessageId = ele.GetAttribute("mid")
            pinToUnpinDetails.DisplayName = ele.GetAttribute("un")
            pinToUnpinDetails.MessageTime = ele.GetAttribute("tm")
            pinToUnpinDetails.IsPinMessage = True

            ' The banner text is used first and is replaced below by the log record when one is
            ' found.
            pinToUnpinDetails.Message = GetPinMessage(Me.GetXArg())

            ' The log is looked up in the month table derived from the banner time, so the "tm"
            ' attribute must parse as a date.
            Dim log As UserLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(ToDateTime(pinToUnpinDetails.MessageTime)), 0, pinToUnpinDetails.MessageId, "", False, False, False, 0)
            If log IsNot Nothing Then
                If log.IsFile.GetValueOrDefault Then
                    pinToUnpinDetails.IsFile = True
                    pinToUnpinDetails.FileDescription = log.FileDescription
                    ' For files the stored path replaces the text only when it is not empty.
                    If Not String.IsNullOrEmpty(log.FilePath) Then
                        pinToUnpinDetails.Message = log.FilePath
                    End If
                Else
                    If String.IsNullOrEmpty(log.ReplyMessageID) Then
                        pinToUnpinDetails.Message = log.Message
                    Else
                        ' A ReplyMessageID of "3" marks the pin as a drive file; any other
                        ' non-empty value keeps the text taken from the banner.
                        Select Case log.ReplyMessageID
                            Case "3"
                                pinToUnpinDetails.IsDriveFile = True
                                pinToUnpinDetails.IsFile = True
                        End Select
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return pinToUnpinDetails
    End Function

    Private Sub picPoll_Click(sender As Object, e As EventArgs) Handles picPoll.Click
        Try
            Dim xArg = GetExtendsArg()
            ' The poll form gets a key of "PN_" plus the chat key.
            Dim pollKey As String = String.Format("PN_{0}", xArg.Key)

            Actions.OpenPollForm(xArg, pollKey, False, "", #1/1/1900#, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSelectMessages_Click(sender As Object, e As EventArgs) Handles mnuSelectMessages.Click
        Try
            Dim xArg = GetExtendsArg()
            If xArg Is Nothing Then
                Exit Sub
            End If

            ' The search panel is closed first, and the flag is set before the page is told, so
            ' the page switches on selection mode with the new value.
            CloseSearchPanel()

            xArg.IsEnabledSelecteMessages = True

            ToggleMultiMessageSelection(xArg)

            Dim msgDetails As SelectMessageArg = GetSelectMessageDetails(False)
            ' The pre-selected message is the parent ID for forwarded messages and the original ID
            ' otherwise; IIf evaluates both before choosing.
            webChat.Document.InvokeScript("selectmscbox", {xArg.Key, CStr(IIf(msgDetails.IsForward, msgDetails.ParentID, msgDetails.OrgMessageID))})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ToggleMultiMessageSelection(xArg As ExtendsChatArgs)
        Try
            ' The Boolean flag is passed as text through CBit, so the page gets the same on or off
            ' value.
            webChat.Document.InvokeScript("setmultimsgselectionchat", {xArg.Key, CStr(CBit(xArg.IsEnabledSelecteMessages))})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CopyMultiSelectedMessage(xArg As ExtendsChatArgs)
        Try
            webChat.Document.InvokeScript("copyselectedmessages", {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ForwardMultiSelectedMessage(xArg As ExtendsChatArgs)
        Try
            webChat.Document.InvokeScript("forwardselectedmessages", {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowUserNotify(msg As String)
        Try
            ' Both notify methods translate the text through ChangeLanguageForText before the page
            ' shows it; they differ only in the page function called.
            webChat.Document.InvokeScript("showjustnotify", {ChangeLanguageForText(msg)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowErrornotification(msg As String)
        Try
            Me.webChat.Document.InvokeScript("showusernotification", {Modcommon.ChangeLanguageForText(msg)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuReminderMsg5mins_Click(sender As Object, e As EventArgs) Handles mnuReminderMsg5mins.Click
        ' Each menu item passes a fixed period string, with isForAll False, to ReminderMessage.
        ReminderMessage("5mins", False)
    End Sub

    Private Sub mnuReminderMsg15mins_Click(sender As Object, e As EventArgs) Handles mnuReminderMsg15mins.Click
        ReminderMessage("15mins", False)
    End Sub

    Private Sub mnuReminderMsg30mins_Click(sender As Object, e As EventArgs) Handles mnuReminderMsg30mins.Click
        ReminderMessage("30mins", False)
    End Sub

    Private Sub mnuReminderMsg1hr_Click(sender As Object, e As EventArgs) Handles mnuReminderMsg1hr.Click
        ReminderMessage("1hr", False)
    End Sub

    Private Sub mnuReminderMsgCustom_Click(sender As Object, e As EventArgs) Handles mnuReminderMsgCustom.Click
        ReminderMessage("Custom", False)
    End Sub

    Private Sub mnuReminderMsg10mins_Click(sender As Object, e As EventArgs) Handles mnuReminderMsg10mins.Click
        ReminderMessage("10mins", False)
    End Sub

    ''' <summary>
    ''' A reminder of the selected message after the period ("5mins" ... "1hr"; "Custom" lets the
    ''' reminder form ask), made by the Meeting plug-in like a new reminder.
    ''' </summary>
    Private Sub ReminderMessage(period As String, isForAll As Boolean)
        Try
            Dim selected = GetSelectMessageDetails(False)
            ' Nothing is sent unless a valid message is selected.
            If Not selected.IsValid Then Exit Sub
            Dim xArg = GetExtendsArg()
            Dim m As New OM.Packet.protocol.client.Message
            m.Id = selected.MessageID
            ' The packet carries the message ID and cleaned-up content, plus newreminder, period
            ' and forall flags as attributes.
            m.Body = StringHelper.FullReplaceMessage(selected.Content)
            m.SetAttribute("newreminder", 1)
            m.SetAttribute("period", period)
            m.SetAttribute("forall", If(isForAll, 1, 0))
            ' The chat key is attached only when extended args exist, so the plug-in can tie the
            ' reminder to the chat.
            If xArg IsNot Nothing Then m.SetAttribute("key", xArg.Key)
            PluginServices.SendMessageToPlugin("Meeting", m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub MoveToNextTab()
        Try
            ICHAT_TABS.MoveToNextTab(Me, GetExtendsArg())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub picScrollBottomArrow_Click(sender As Object, e As EventArgs) Handles picScrollBottomArrow.Click
        Try
            ' The arrow and its flag are cleared before scrolling so the arrow is not shown again
            ' during the scroll.
            picScrollBottomArrow.Visible = False
            GetXArg().IsScrollBottomArrow = False
            Dim xArg = Me.GetExtendsArg()

            webChat.Document.InvokeScript("scrolltobottombodyclick", {String.Format("cb_{0}", xArg.Key)})
            ' The stored scroll top is reset to 0 and then applied, so switching back to this chat
            ' keeps it at the bottom.
            SetScrollTopToXrg(xArg, 0)

            SetScrollPosition(xArg)

            ' Set focus in the send box whenever we click scroll button
            SetSendFocus(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AppendReactMessages(reactLogs As List(Of UserLog), Optional isGroup As Boolean = False)
        Try
            If (reactLogs Is Nothing OrElse reactLogs.Count = 0) Then
                Exit Sub
            End If

            ' Each distinct message is updated once, however many reactions it has.
            Dim arrMsgIds = reactLogs.Select(Function(log) log.MessageID).Distinct().ToArray()
            Dim users = UserCollection.GetUsers()

            For Each msgId In arrMsgIds
                ' Reactions are matched to users by FromName against user Name, so a sender not in
                ' the user list is left out. Each entry is "name||reaction||time". For example,
                ' two reactions on one message give "A||x||t1;B||y||t2" after the join.
                Dim reactedByList = (From r In reactLogs Join u In users On r.FromName Equals u.Name Where r.MessageID = msgId Select String.Format("{0}||{1}||{2}", u.Name, r.Message, r.CreatedTime)).ToList()

                If (reactedByList IsNot Nothing AndAlso reactedByList.Count > 0) Then
                    Dim reactedHtml = BrowserHelper.GetReactedEmojiHtml(msgId, False, String.Join(";", reactedByList), True)
                    webChat.Document.InvokeScript("updatereactmessage", {msgId, reactedHtml})
                End If
            Next

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuAIBot_Click(sender As Object, e As EventArgs) Handles mnuAIBot.Click
        Try
            Dim command As New OM.Packet.protocol.client.Message
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            command.SetAttribute("chatkey", Modcommon.CHAT_KEY)
            ' The processing flag is set and the stored send text is cleared before the request
            ' goes out, with any running error timer stopped.
            xArg.IsOboProcessing = True

            xArg.SendBox = String.Empty
            StopOboErrorTimer()

            SetChatStatus("Processing")
            Me._isimprovereply_selectedtext = False
            Dim message As String
            ' Only a selection longer than one character is sent on its own, and the flag notes
            ' that the reply should replace just that selection; otherwise the whole send box text
            ' is used.
            If (Me.txtSend.SelectionLength > 1) Then
                message = Me.txtSend.SelectedText
                Me._isimprovereply_selectedtext = True
            Else
                message = Me.txtSend.Text
            End If

            command.SetAttribute("alternatereply", message)
            command.SetAttribute("plugin_id", "")
            ' The request goes to the "Obo" plug-in with the chat key and the text, and an empty
            ' plugin_id.
            PluginServices.SendMessageToPlugin("Obo", command)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub ShowSmiley(Optional isReact As Boolean = False, Optional messageID As String = "", Optional dt As String = "", Optional posX As Integer = 0, Optional posY As Integer = 0, Optional isMyMsg As Boolean = False)
        Try
            ' A new picker on every call; the field keeps the latest one.
            _emoji = New Emoji(Me, isReact, messageID, dt, posX, posY, isMyMsg, Nothing, Nothing)
            _emoji.Show()
            _emoji.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function HideEmojiWindow() As Boolean
        Try
            ' Closes the latest picker if one exists; errors are ignored and the result is always
            ' True.
            If _emoji IsNot Nothing Then _emoji.CloseEmoji()
        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>The tool icons follow a change of the tool settings.</summary>
    Public Sub ChangeChatToolIcons()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            DisplayChatToolIcons(xArg)
            DisplayChatToolMoreIcons(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Spelling is checked as one types while the spell-check setting is on.</summary>
    Public Sub DoggleSpellCheck()
        NHunspellTextBoxExtender1.SpellAsYouType = SPELL_CHECK
    End Sub

    Private Function GetUserKey(name As String) As OM.Packet.Jid
        Dim u As LUser = UserCollection.GetUserByName(name)
        ' Returns Nothing when no user has that name.
        Return If(u Is Nothing, Nothing, u.JKey)
    End Function

End Class
