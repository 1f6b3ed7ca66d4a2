' Handles this chat form's menus, call-cancel label, drag-over and scroll arrow, and drives the
' embedded webChat page by calling its script functions with each chat tab's ExtendsChatArgs.Key,
' so every page update is scoped to one chat tab. Reaction and vote notices, pin banners,
' multi-message selection and plain notices are built here as HTML or text and handed to those
' scripts. The assistant ("Obo") flow starts in mnuAIBot_Click, which marks the tab as processing
' and sends the draft text to the plugin. Replies come back through OnOboReplyCompleted, which may
' be called once or once per streamed chunk, or through OnOboReplyFailed. Both share SendBox,
' _isimprovereply_selectedtext and a six-second _oboErrorTimer that later clears the error status.
Imports System.ComponentModel
Imports System.Net.Mime.MediaTypeNames
Imports System.Security.Permissions
Imports NAudio.Wave
Imports Newtonsoft.Json
Imports OM
Imports OM.AI.ChatGpt.OpenAPI.RequestModel
Imports OM.AI.ChatGpt.OpenAPI.Schema
Imports OM.Calendar.Agenda
Imports OM.Client
Imports OM.Common
Imports OM.CustomControl
Imports OM.DragDrop
Imports OM.File
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Packet.wb
Imports OM.Snip
Imports OM.Snip.Core
Imports OM.User

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "New Leave"
    ''' <summary>
    ''' Opening the leave form is wrapped so that any exception is logged instead of reaching the
    ''' menu.
    ''' </summary>
    Private Sub mnuNewLeave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            OpenNewLeave()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Resize Chat maste"
    Private Sub ChatMaster_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        Try
            ' current chat master save
            If Modcommon.DEFAULTVIEW = False Then
                SaveChatSize()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "IsDragfileExists"

    Private Sub txtSend_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtSend.DragEnter
        Try
            If e.Data.GetDataPresent(DataFormats.Html) Then
                e.Effect = DragDropEffects.Move

                ' The HTML clipboard format puts a text header before the markup, which is why the
                ' markup is found by searching for the html tag rather than read from the start.
                Dim data As String = e.Data.GetData(DataFormats.Html, True)
                ' isfiledrop is reset on every HTML drag so an earlier drag's result does not
                ' carry over. It ends True only when GetHtmlImages reports images in the markup
                ' taken from the html tag onward.
                isfiledrop = False
                Dim htmlstartindex As Integer = data.ToString().IndexOf("<html>", StringComparison.InvariantCultureIgnoreCase)
                If htmlstartindex > 0 Then
                    isfiledrop = True
                    Dim pHtml As String = data.ToString().Substring(htmlstartindex)
                    isfiledrop = Modcommon.GetHtmlImages(pHtml)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "call"

    Private Sub lblCallCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCallCancel.Click
        Try
            ' cancel the video /audio Call
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' The tags are tested in the order voice, remote desktop, video, and only the first
            ' one equal to "R" is cancelled.
            If xArg.VoiceChatTag.Equals("R") Then

                HideChatStatus(False)
                pnlChatToolContainer.Controls.Remove(lblChatStatus)

                StopVoiceRequestTimer()
                CancelVoiceChatcmd(xArg)

                ' Extra teardown runs only while a call request is pending: a cancel call message
                ' goes out under the current user's name, the call image is reset, the flag is
                ' cleared and ringing stops.
                If Modcommon.CALLREQUEST Then
                    SendVoiceVideocallMessage(False, UserServices.GetCurrentUser().Name, True, "")
                    xArg.Iscallmsg = False
                    ChangeVoicechatImage(xArg, "", False, False)
                    Modcommon.CALLREQUEST = False
                    StopRinging()
                End If
            ElseIf xArg.remotedesktopTag.Equals("R") Then
                HideChatStatus(False)
                pnlChatToolContainer.Controls.Remove(lblChatStatus)
                StopVoiceRequestTimer()
                CancelRemoteDesktopcmd(xArg)

                ' This is the same pending-request teardown as the voice branch, except that no
                ' call message is sent.
                If CALLREQUEST = True Then
                    xArg.Iscallmsg = False
                    ChangeRemoteDesktopImage(xArg, "", False, False)
                    CALLREQUEST = False
                    StopRinging()
                End If
            ElseIf xArg.VideoChatTag.Equals("R") Then
                ' Cancelling a video request goes through Video_click with the same chat
                ' arguments.
                Video_click(xArg)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblCallCancel_MouseHover(sender As Object, e As EventArgs) Handles lblCallCancel.MouseHover
        Dim lblFont = lblCallCancel.Font
        lblCallCancel.Font = New Font(lblFont, FontStyle.Underline)
        ' The old font is disposed only when it is a separate object and not the parent's font,
        ' which the label can be sharing through inheritance. Disposing the shared font would
        ' damage the parent's text.
        If lblCallCancel.Font IsNot lblFont AndAlso lblCallCancel.Parent IsNot Nothing AndAlso lblFont IsNot lblCallCancel.Parent.Font Then lblFont.Dispose()
    End Sub

    Private Sub lblCallCancel_MouseLeave(sender As Object, e As EventArgs) Handles lblCallCancel.MouseLeave
        Dim lblFont = lblCallCancel.Font
        lblCallCancel.Font = New Font(lblFont, FontStyle.Regular)
        ' Disposes the old font under the same rule as the hover handler.
        If lblCallCancel.Font IsNot lblFont AndAlso lblCallCancel.Parent IsNot Nothing AndAlso lblFont IsNot lblCallCancel.Parent.Font Then lblFont.Dispose()
    End Sub

#End Region

#Region "Reaction Feature"

    ''' <summary>
    ''' Display reacted notify
    ''' </summary>
    ''' <param name="xArg"></param>
    ''' <param name="messageID"></param>
    ''' <param name="name"></param>
    ''' <param name="content"></param>
    ''' <param name="monthTable"></param>
    ''' <param name="isActive"></param>
    Public Sub ShowReactNotify(xArg As ExtendsChatArgs,
                               messageID As String,
                               name As String,
                               content As String,
                               monthTable As String,
                               Optional isActive As Boolean? = Nothing,
                               Optional isVoteNotify As Boolean = False)
        Try
            ' When the caller gives no isActive, it is computed: the window must be in front and,
            ' outside popup view, this chat must also be the active tab.
            If Not isActive.HasValue Then
                isActive = WinMod.IsActiveWindow(Handle)
                If Modcommon.WINDOW_VIEW <> Modcommon.WindowViewType.Popup AndAlso isActive Then
                    isActive = ICHAT_TABS.IsActiveChatKey(xArg)
                End If

                ' Only a computed inactive state sets NewMessageExists. An isActive value passed
                ' by the caller leaves that flag unchanged.
                If Not isActive Then
                    xArg.NewMessageExists = True
                End If
            End If

            ' In an active chat whose reacted message is already visible on the page, the method
            ' returns before any notice is built or auto-hidden.
            If isActive Then
                Dim isVisible = Func.CBitToBoolean(webChat.Document.InvokeScript("ismessagevisible", New String() {xArg.Key, messageID}))
                If isVisible Then
                    Return
                End If
            End If

            ' An empty monthTable falls back to the table name that CTableName gives for the
            ' current time.
            If String.IsNullOrEmpty(monthTable) Then
                monthTable = OMLOGDB.CTableName(Now)
            End If

            Dim formattedContent As String = String.Empty
            Dim isByYour As Boolean

            Dim dateSent As DateTime
            ' dateSent is passed to the formatter and tested afterwards. If it is still the
            ' default DateTime (year 1), the scroll date below stays empty.
            If isVoteNotify Then
                formattedContent = Actions.FormatVoteMessage(monthTable, messageID, name, content, isByYour, dateSent)
            Else
                formattedContent = Actions.FormatReactMessage(monthTable, messageID, name, content, isByYour, True, dateSent, False)
            End If

            ' Empty formatted content shows no notice, but an active chat still receives the
            ' auto-hide call.
            If Not String.IsNullOrEmpty(formattedContent) Then
                ' The close button's normal and hover images are embedded as source paths so the
                ' page needs no separate files.
                Dim closeNotiSrc As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc, "closegc.png")
                Dim closeNotiOverSrc As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc1, "closegc1.png")

                Dim notiHtml As New System.Text.StringBuilder
                Dim notiDate As String = String.Empty
                ' A year of 1900 or earlier, which includes an unset DateTime, leaves notiDate
                ' empty.
                If dateSent.Year > 1900 Then
                    notiDate = Func.ToStandardDateString(dateSent)
                End If

                ' Clicking the notice text scrolls to the element c_<messageID> in this chat. For
                ' example, message 42 in chat K1 produces scrolltoelement("c_42","K1",1,"",date).
                Dim clickScrollScript As String = $"onclick='javascript:scrolltoelement(""c_{messageID}"",""{xArg.Key}"",1,"""",""{notiDate}"")'"

                notiHtml.AppendFormat("<span {1}>{0}</span>", formattedContent, clickScrollScript)
                ' The close image swaps between closegc and closegc1 on hover and calls
                ' hidereactnotify with this chat's key.
                notiHtml.AppendFormat("<img class='react-notify-close' onmouseover=""mouseoveroutimg(this, '{1}')"" onmouseout=""mouseoveroutimg(this, '{0}')"" onclick=""hidereactnotify('{2}');"" src='{0}'>", closeNotiSrc, closeNotiOverSrc, xArg.Key)
                webChat.Document.InvokeScript("showreactnotify", New String() {xArg.Key, notiHtml.ToString()})
            End If

            ' Only an active chat's notice gets autohidereactnotify; an inactive chat's notice is
            ' not sent that call.
            If isActive Then
                AutoCloseReactNotify(xArg)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Close react notify
    ''' </summary>
    Private Sub AutoCloseReactNotify(xArg As ExtendsChatArgs)
        Try
            ' Returns when there is no chat or no loaded document, since there is nothing to hide.
            If xArg Is Nothing OrElse webChat.Document Is Nothing Then
                Return
            End If

            webChat.Document.InvokeScript("autohidereactnotify", New String() {xArg.Key})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Trigger whenever reaction emojis is updated
    ''' </summary>
    Private Sub OnCustomizeReactEmojisChanged()
        Try
            ' A disposed browser is skipped. Otherwise deletereactelement is called with no chat
            ' key, so it applies to the whole page rather than to one tab.
            If webChat.IsDisposed Then
                Return
            End If

            webChat.Document.InvokeScript("deletereactelement")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Pin Message"
    ''' <summary>
    ''' Shows the pin banner from a JSON PinMessageDetails. An empty message sends empty HTML for
    ''' the chat's key, and chat chooses showpinmessageinchat over showpinmessage.
    ''' </summary>
    Public Sub DisplayPinMessage(xArg As ExtendsChatArgs,
                                 message As String,
                                 Optional chat As Boolean = False)
        Try
            Dim html = String.Empty
            If Not String.IsNullOrEmpty(message) Then
                Dim msg = JsonConvert.DeserializeObject(Of PinMessageDetails)(message)

                ' A JSON "null" deserializes to Nothing, and in that case nothing is sent to the
                ' page.
                If msg Is Nothing Then
                    Return
                End If
                Dim username = msg.DisplayName
                ' If DisplayName is missing, the name is looked up by UserID. If no user matches,
                ' username stays empty.
                If String.IsNullOrEmpty(username) Then
                    Dim u = UserCollection.GetUser(CInt(msg.UserID))
                    If u IsNot Nothing Then
                        username = u.Name
                    End If
                End If
                ' MessageDate is converted with ToDateTime and then to local time before it is
                ' rendered.
                html = BrowserHelper.GetPinMessageInnerHtml(xArg, xArg.Key, username, msg.MessageID, msg.Message, ToDateTime(msg.MessageDate).ToLocalTime)
            End If

            If chat Then
                webChat.Document.InvokeScript("showpinmessageinchat", New String() {xArg.Key, html})
            Else
                webChat.Document.InvokeScript("showpinmessage", New String() {xArg.Key, html})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the page's pin text for the chat, trimmed. It returns Nothing when the script yields
    ''' nothing or when the call throws.
    ''' </summary>
    Public Function GetPinMessage(xArg As ExtendsChatArgs) As String
        Try
            Dim pinMessage As String = webChat.Document.InvokeScript("getpinmessage", New String() {xArg.Key})
            If pinMessage IsNot Nothing Then
                pinMessage = pinMessage.Trim
            End If
            Return pinMessage
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds MessageDetails from the pin element's mid, un and tm attributes. The message text is
    ''' then refined from the log database.
    ''' </summary>
    Private Function GetPinMessageDetails(ele As HtmlElement) As MessageDetails
        Dim msg As New MessageDetails
        Try
            msg.MessageId = ele.GetAttribute("mid")
            msg.DisplayName = ele.GetAttribute("un")
            msg.MessageTime = ele.GetAttribute("tm")
            msg.IsPinMessage = True

            ' The page's pin text for the current chat (GetXArg) is the starting text. It is kept
            ' when the log lookup finds nothing or throws.
            msg.Message = GetPinMessage(GetXArg)

            ' The log table is picked from the pin's time attribute, so that time must parse to
            ' the date the message was logged.
            Dim omdb = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(ToDateTime(msg.MessageTime)), 0, msg.MessageId, "", False, False, False, 0)
            If omdb IsNot Nothing Then
                ' For a file, the message becomes its FilePath when one exists. For a plain
                ' message it becomes the logged text. ReplyMessageID "3" marks a drive file, and
                ' any other reply ID keeps the page text.
                If omdb.IsFile.GetValueOrDefault Then
                    msg.IsFile = True
                    msg.FileDescription = omdb.FileDescription
                    If Not String.IsNullOrEmpty(omdb.FilePath) Then
                        msg.Message = omdb.FilePath
                    End If
                Else
                    If String.IsNullOrEmpty(omdb.ReplyMessageID) Then
                        msg.Message = omdb.Message
                    Else
                        Select Case omdb.ReplyMessageID
                            Case "3"
                                msg.IsDriveFile = True
                                msg.IsFile = True
                        End Select
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ' The object is returned even after an exception, holding whatever fields were filled
        ' before the failure.
        Return msg
    End Function

#End Region

#Region "Poll Detail"
    Private Sub picPoll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim xArg = GetExtendsArg()
            ' The poll form title is PN_ followed by the chat key; for example, key K1 gives
            ' PN_K1.
            Dim polltitle = $"PN_{xArg.Key}"
            Actions.OpenPollForm(xArg, polltitle, False, String.Empty, #1/1/1900#, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
#End Region

#Region "Select Message"
    Private Sub mnuSelectMessages_Click(sender As Object, e As EventArgs)
        Try
            Dim xArg = GetExtendsArg()
            If xArg Is Nothing Then
                Return
            End If

            ' The search panel is closed before selection mode is turned on.
            CloseSearchPanel()
            ' The flag must be set before ToggleMultiMessageSelection, which reads it and passes
            ' it to the page as a bit.
            xArg.IsEnabledSelecteMessages = True
            ToggleMultiMessageSelection(xArg)
            Dim argument = GetSelectMessageDetails(False)
            ' The pre-checked message is ParentID for a forwarded message and OrgMessageID
            ' otherwise. IIf evaluates both values either way.
            webChat.Document.InvokeScript("selectmscbox", New String() {xArg.Key, IIf(argument.IsForward, argument.ParentID, argument.OrgMessageID)})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Pushes the tab's IsEnabledSelecteMessages to the page through Func.CBit, so the page mirrors
    ''' the flag for that chat key.
    ''' </summary>
    Private Sub ToggleMultiMessageSelection(xArg As ExtendsChatArgs)
        Try
            webChat.Document.InvokeScript("setmultimsgselectionchat", New String() {xArg.Key, Func.CBit(xArg.IsEnabledSelecteMessages)})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The selected set lives in the page, so copying and forwarding only name the chat key and let
    ''' the script act on its own selection.
    ''' </summary>
    Private Sub CopyMultiSelectedMessage(xArg As ExtendsChatArgs)
        Try
            webChat.Document.InvokeScript("copyselectedmessages", New String() {xArg.Key})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ForwardMultiSelectedMessage(xArg As ExtendsChatArgs)
        Try
            webChat.Document.InvokeScript("forwardselectedmessages", New String() {xArg.Key})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Showuserinfo"
    ''' <summary>
    ''' Show just notification
    ''' </summary>
    ''' <param name="msg"></param>
    Public Sub ShowUserNotify(ByVal msg As String)
        ' Text is passed through ChangeLanguageForText before display; the error variant below
        ' does the same with a different script.
        Try
            webChat.Document.InvokeScript("showjustnotify", New String() {ChangeLanguageForText(msg)})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Show Error notification
    ''' </summary>
    ''' <param name="msg"></param>
    Public Sub ShowErrornotification(ByVal msg As String)
        Try
            webChat.Document.InvokeScript("showusernotification", New String() {ChangeLanguageForText(msg)})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Reminder"
    ''' <summary>
    ''' Each reminder menu item passes a fixed interval code and False to ReminderMessage. The codes
    ''' are 5mins, 10mins, 15mins, 30mins, 1hr and Custom.
    ''' </summary>
    Private Sub mnuReminderMsg5mins_Click(sender As Object, e As EventArgs)
        ReminderMessage("5mins", False)
    End Sub

    Private Sub mnuReminderMsg15mins_Click(sender As Object, e As EventArgs)
        ReminderMessage("15mins", False)
    End Sub

    Private Sub mnuReminderMsg30mins_Click(sender As Object, e As EventArgs)
        ReminderMessage("30mins", False)
    End Sub

    Private Sub mnuReminderMsg1hr_Click(sender As Object, e As EventArgs)
        ReminderMessage("1hr", False)
    End Sub

    Private Sub mnuReminderMsgCustom_Click(sender As Object, e As EventArgs)
        ReminderMessage("Custom", False)
    End Sub

    Private Sub mnuReminderMsg10mins_Click(sender As Object, e As EventArgs)
        ReminderMessage("10mins", False)
    End Sub
#End Region

#Region "MoveToNextTab"
    ''' <summary>
    ''' Delegates to ICHAT_TABS, passing this form and its current chat arguments.
    ''' </summary>
    Public Sub MoveToNextTab()
        Try
            ' moveto next maste
            ICHAT_TABS.MoveToNextTab(Me, GetExtendsArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

    Private Sub picScrollBottomArrow_Click(sender As Object, e As EventArgs) Handles picScrollBottomArrow.Click
        Try
            ' The arrow is hidden and its flag cleared first, so the arrow does not stay up if a
            ' later step throws.
            picScrollBottomArrow.Visible = False
            GetXArg.IsScrollBottomArrow = False

            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' The page scrolls the chat body with id cb_<key>. The stored scroll top is then reset
            ' to 0 and reapplied, and focus returns to the send box.
            webChat.Document.InvokeScript("scrolltobottombodyclick", New String() {$"cb_{xArg.Key}"})
            SetScrollTopToXrg(xArg, 0)
            SetScrollPosition(xArg)

            SetSendFocus(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "React message"
    ''' <summary>
    ''' Rebuilds each reacted message's emoji markup from the logs. Each entry is
    ''' "name||reaction||time", and entries are joined with ";". For example, two reactions on M1
    ''' give "Ann||r1||t1;Bob||r2||t2".
    ''' </summary>
    Private Sub AppendReactMessages(reactLogs As List(Of UserLog), Optional isGroup As Boolean = False)
        Dim logs As List(Of String)
        Try
            If reactLogs Is Nothing OrElse reactLogs.Count = 0 Then
                Return
            End If
            ' Duplicate message IDs collapse, so each reacted message gets one page update.
            Dim keys = reactLogs.Select(Function(log) log.MessageID).Distinct.ToArray
            Dim users = UserCollection.GetUsers

            For Each key In keys
                ' The inner join on FromName = Name drops logs whose sender matches no user. A
                ' name shared by two users yields one entry per match.
                logs = reactLogs.Join(users,
                              Function(r) r.FromName,
                              Function(u) u.Name,
                              Function(r, u) New With {r, u}) _
                .Where(Function(a) a.r.MessageID = key) _
                .Select(Function(a) $"{a.u.Name}||{a.r.Message}||{a.r.CreatedTime}").ToList()
                ' A message whose reactors all go unmatched gets no page update.
                If logs IsNot Nothing AndAlso logs.Count > 0 Then
                    Dim html As String = BrowserHelper.GetReactedEmojiHtml(key, False, String.Join(";", logs), True)
                    webChat.Document.InvokeScript("updatereactmessage", New String() {key, html})
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Obo Plugin"

    Private Sub mnuAIBot_Click(sender As Object, e As EventArgs) Handles mnuAIBot.Click
        Try
            Dim xpluginmsg As Message = New Message()
            Dim xArg = GetExtendsArg()
            ' The plugin message carries Modcommon.CHAT_KEY, which is used later to route the
            ' reply back to this tab.
            xpluginmsg.SetAttribute("chatkey", Modcommon.CHAT_KEY)
            xArg.IsOboProcessing = True
            ' SendBox is cleared because streamed reply chunks are appended to it in
            ' OnOboReplyCompleted.
            xArg.SendBox = String.Empty

            ' A leftover error timer is stopped so it cannot hide the new Processing status.
            StopOboErrorTimer()

            SetChatStatus("Processing")

            Dim alternateReply As String
            _isimprovereply_selectedtext = False
            ' Only a selection of two or more characters is sent on its own, with the flag set so
            ' the reply replaces that selection. Otherwise the whole draft is sent.
            If (txtSend.SelectionLength > 1) Then
                alternateReply = txtSend.SelectedText
                _isimprovereply_selectedtext = True
            Else
                alternateReply = txtSend.Text
            End If
            xpluginmsg.SetAttribute("alternatereply", alternateReply)
            xpluginmsg.SetAttribute("plugin_id", "")
            PluginServices.SendMessageToPlugin("Obo", xpluginmsg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub OnOboReplyCompleted(chatkey As String, message As String, Optional isStream As Boolean = False, Optional isDone As Boolean = True)
        Try
            ' Any reply stops the error timer so an earlier error status is not hidden partway
            ' through.
            StopOboErrorTimer()

            Dim xargs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatkey)
            ' A chat key with no open tab is ignored.
            If xargs Is Nothing Then Return
            Dim amsg As String = message
            Select Case amsg
                Case """", """""", "```" ' need to show only Alternate reply message so the entire message is received instead of replace the value by empty.
                    amsg = ""
            End Select
            ' Turns the literal text "VbCrLf" and bare LF into CRLF so the TextBox shows line
            ' breaks.
            Dim formattedMsg As String = amsg.Replace("VbCrLf", vbCrLf).Replace(vbLf, vbCrLf)
            Dim current_active_chatkey As String = ICHAT_TABS.GetActiveChatKey()
            ' A reply for a tab that is not in front must not touch txtSend, which shows the
            ' active tab. It is added to that tab's SendBox instead, and the tab's processing flag
            ' is cleared once the last streamed chunk is in.
            If Not current_active_chatkey.Equals(chatkey) Then
                formattedMsg = xargs.SendBox & formattedMsg ' append the response with the existing message in textbox in current chatarg.
                If String.IsNullOrEmpty(xargs.SendBox) Then ' if the textbox is empty, trim the response text for initial space.
                    formattedMsg = LTrim(formattedMsg)
                End If
                If isDone Then
                    formattedMsg = Func.GetAIResponseReplace(formattedMsg)
                End If
                xargs.SendBox = formattedMsg ' assign the value to the textbox text value in current chatarg.
                ' Intermediate stream chunks return here. A final or non-streamed reply clears the
                ' processing flag and hides the status.
                If Not isDone AndAlso isStream Then Return
                xargs.IsOboProcessing = False
                HideChatStatus(False)
                Return
            End If

            ' Each chunk replaces the current selection. After the first chunk the selection is
            ' empty, so later chunks are inserted at the caret.
            If _isimprovereply_selectedtext Then
                ' improve reply to the selected text as there was a text selected while sending the chat to openai.
                txtSend.SelectedText = formattedMsg
            Else
                ' Streamed chunks build up in SendBox and the whole text is shown. For example, "
                ' Hel" becomes "Hel" after LTrim, then "lo" gives "Hello". A non-streamed reply
                ' simply replaces the text.
                If isStream Then
                    formattedMsg = xargs.SendBox & formattedMsg
                    If String.IsNullOrEmpty(xargs.SendBox) Then
                        formattedMsg = LTrim(formattedMsg)
                    End If
                    xargs.SendBox = formattedMsg ' assign the current response text in the textbox for persistence.
                End If
                txtSend.Text = formattedMsg
                txtSend.SelectionStart = txtSend.Text.Length
            End If

            ' On the last chunk, SendBox is cleared and GetAIResponseReplace is applied to the
            ' full text. A streamed chunk before the end returns with processing still on.
            If isDone Then
                xargs.SendBox = String.Empty
                txtSend.Text = Func.GetAIResponseReplace(txtSend.Text)
                txtSend.SelectionStart = txtSend.Text.Length
            ElseIf isStream Then
                Return
            End If

            ' The earlier branch guarantees the active key equals chatkey here, so this clears the
            ' flag of the tab that asked.
            xargs = ICHAT_TABS.GetExtendsArg(current_active_chatkey)
            xargs.IsOboProcessing = False
            HideChatStatus(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the processing state and SendBox of the failing tab and always hides the status. The
    ''' error text is shown only when that tab is active.
    ''' </summary>
    Public Sub OnOboReplyFailed(chatkey As String, Optional errorMessage As String = "")
        Try
            Dim xargs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatkey)
            If xargs IsNot Nothing Then
                xargs.IsOboProcessing = False
                xargs.SendBox = String.Empty
            End If
            HideChatStatus(False)
            If Not ICHAT_TABS.GetActiveChatKey().Equals(chatkey) Then

                Return
            End If

            If String.IsNullOrEmpty(errorMessage) Then
                ' With no message given, the default is built from two translated parts, "Unable
                ' to connect to {0}" and "Assistant".
                errorMessage = String.Format(ChangeLanguageForText("Unable to connect to {0}"), ChangeLanguageForText("Assistant"))
            End If

            ShowOboErrorStatus(ChangeLanguageForText(errorMessage))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ShowOboErrorStatus(message As String)
        Try
            ' The spell-check label is hidden and removed first so the docked status label can
            ' fill the tool container.
            If lblspellcheck.Visible Then
                lblspellcheck.Visible = False
                pnlChatToolContainer.Controls.Remove(lblspellcheck)
            End If

            lblChatStatus.Visible = True
            lblChatStatus.AutoSize = False
            lblChatStatus.TextAlign = ContentAlignment.MiddleLeft
            lblChatStatus.Padding = New Padding(0, 0, 20, 0)
            lblChatStatus.Dock = DockStyle.Fill
            lblChatStatus.Font = New Font("Segoe UI", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
            lblChatStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(17, Byte), Integer), CType(CType(35, Byte), Integer))
            lblChatStatus.Text = message
            ' The tooltip carries the full message in case the single-line label cuts it short.
            ToolTip1.SetToolTip(lblChatStatus, message)
            StartOboErrorTimer()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' StopOboErrorTimer is called first, so each new error starts a fresh six-second countdown.
    ''' Elapsed fires on a thread-pool thread, hence the hand-off through
    ''' ThreadOboErrorTimerElapsed.
    ''' </summary>
    Private Sub StartOboErrorTimer()
        Try
            StopOboErrorTimer()
            _oboErrorTimer = New Timers.Timer()
            _oboErrorTimer.Enabled = True
            _oboErrorTimer.Interval = 6000
            AddHandler _oboErrorTimer.Elapsed, Sub()
                                                   ThreadOboErrorTimerElapsed()
                                               End Sub
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ThreadOboErrorTimerElapsed()
        Try
            ' Returns when the form is disposed. BeginInvoke moves the work to the UI thread, and
            ' any exception from it, for example when the window handle is gone, is swallowed.
            If IsDisposed Then Exit Sub
            Me.BeginInvoke(Sub()
                               OboErrorTimerElapsed()
                           End Sub)
        Catch
        End Try
    End Sub

    Private Sub OboErrorTimerElapsed()
        Try
            ' The timer repeats by default, so it is stopped on its first tick before the status
            ' is hidden.
            StopOboErrorTimer()
            If IsDisposed Then Return
            HideChatStatus(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

End Class
