' Handles the chat form's send box, toolbar icons, message menu and page hooks for the active
' chat, which GetExtendsArg supplies. Keys typed in the send box pass through txtsend_KeyDown:
' form shortcuts first, then slash and @ commands, then newline-or-send through HandleAllowEnter,
' and finally a throttled typing notice, with txtsend_KeyUp handling drafts, edits and Alt+Enter
' afterwards. SendChatMessage has two paths: it rewrites an edited bubble in the page, logs the
' edit and sends or queues it, or it sends a new message through Send. The message-menu items act
' on the element and pin id that WebChat_mousedown stores on a right click. Remote desktop, voice
' and page DOM events are added and removed in matching pairs, and the stored delegates let the
' same handlers come off before the page is rewritten or the form closes.
Imports OMDLLIMPORT
Imports OM.Client
Imports OM.ChatCommands
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.advanced.chatstates
Imports OM.Common
Imports OM.Packet.protocol.client
Imports OM.OMDB
Imports OM.Packet
Imports OM.Plugin
Imports OM.Properties
Imports NAudio.Dmo
Imports OM.Packet.protocol.iq
Imports System.Web
Imports OM.Packet.protocol.iq.command
Imports OM.RD
Imports BELREDOR.RDPro
Imports OM.ChatCommands.ChatCommandList
Imports OM.OMDB.DTO

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details
#Region "Private Attribute"

#End Region

    ''' <summary>
    ''' Runs after KeyDown has already acted on the key, so it sees the text as the key left it. It
    ''' clears drafts, starts an edit of the last message, sends with Alt+Enter and cancels an edit
    ''' whose text has been erased.
    ''' </summary>
    Private Sub txtsend_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSend.KeyUp
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Return

            ' Only a one-to-one chat keeps a draft, so erasing to an empty box there clears the
            ' stored draft and shows the last message in the recent list again.
            If (e.KeyCode = Keys.Delete Or e.KeyCode = Keys.Back) AndAlso txtSend.TextLength = 0 AndAlso Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat Then
                OMDB.UpdateDraftMessage(UserID(xArg.Key), "", xArg.Key, xArg.IsChatRoom)
                ChangeDraftMsgToLastRecentMessage(xArg)
            End If

            ' Ctrl+Tab is swallowed here as well as in KeyDown, so the box never receives a tab
            ' character.
            If e.Control AndAlso e.KeyCode = Keys.Tab AndAlso Not e.Alt Then
                e.SuppressKeyPress = True
                Return
            End If

            ' Up in an empty box opens the last sent message for editing, but only when message
            ' editing is enabled and no edit is already in progress.
            If e.KeyCode = Keys.Up AndAlso ENABLED_EDIT_DELETE_MESSAGES AndAlso xArg._editmsgid.Equals("") AndAlso txtSend.Text.Equals("") Then
                SystemCommands.EditLastMessage(xArg, Nothing)
            End If

            ' A command that KeyDown accepted keeps its argument list open, so the menu refresh
            ' and the send and cancel steps below are skipped for that key.
            If _validCommand AndAlso IsValidChatCommand(_chatCommand) Then
                Return
            End If

            ShowHideMenu()

            ' Alt+Enter sends the text and then closes the chat. An empty box does nothing here.
            If e.Alt AndAlso e.KeyCode = Keys.Enter AndAlso Not txtSend.Text.Equals("") Then
                SendChatMessage(xArg)
                CloseChat(xArg, False)
                txtSend.Invalidate()
            End If

            ' Erasing all of an edited message's text, including a box left with only spaces,
            ' leaves edit mode.
            If Not xArg._editmsgid.Equals("") AndAlso txtSend.Text.Trim.Equals("") Then
                CancelEditMessage()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decides between inserting a newline and sending. KeyDown passes keyenter True for a plain
    ''' Enter and False for Ctrl+Enter or Shift+Enter. When ALLOW_ENTER is True, a plain Enter
    ''' inserts a newline and the modified Enter sends. When ALLOW_ENTER is False, the roles swap,
    ''' so a plain Enter sends and Shift+Enter inserts the newline. In both cases the key itself is
    ''' suppressed.
    ''' </summary>
    Public Sub HandleAllowEnter(e As KeyEventArgs, xArg As ExtendsChatArgs, keyenter As Boolean)
        Try
            If (ALLOW_ENTER AndAlso keyenter) OrElse (Not ALLOW_ENTER AndAlso Not keyenter) Then
                ' The caret is read first because assigning Text moves the caret. The CRLF goes in
                ' at the caret, any selected text is kept, and the caret is placed after the two
                ' characters, so with the caret at 5 it ends at 7.
                Dim pos As Integer = txtSend.SelectionStart
                txtSend.Text = txtSend.Text.Insert(pos, vbCrLf)
                txtSend.SelectionStart = pos + vbCrLf.Length
            Else
                SendChatMessage(xArg)
            End If
            e.SuppressKeyPress = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lstUserArg_DoubleClick(sender As Object, e As EventArgs) Handles lstUserArg.DoubleClick
        ' A double click on the user argument list is replayed as a Space key-down. In a group or
        ' room with the list visible, KeyDown treats that space as part of the @ command and lets
        ' the command path take the chosen entry.
        txtsend_KeyDown(txtSend, New KeyEventArgs(Keys.Space))
    End Sub

    ''' <summary>
    ''' Puts back text that was set aside in _typingMessage, typically what was typed before an edit
    ''' began. The caret goes to the end, and the field is emptied so the text is restored only
    ''' once.
    ''' </summary>
    Private Sub AssignTypedMessage(ByVal xArg As ExtendsChatArgs)
        Try
            If Not String.IsNullOrEmpty(xArg._typingMessage) Then
                txtSend.Text = xArg._typingMessage
                txtSend.SelectionStart = txtSend.Text.Length
                xArg._typingMessage = ""
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With _editmsgid set, this rebuilds the edited bubble's HTML in the page, writes the edit to
    ''' the log, and then sends it or saves it for offline delivery. Without _editmsgid, it hands
    ''' the box to Send with the reply target's packet id. Both paths end by clearing the
    ''' box-related state they used.
    ''' </summary>
    Public Sub SendChatMessage(xArg As ExtendsChatArgs)
        Try
            'Send content to other user
            If txtSend.Text Is Nothing Then Return
            Dim msg = txtSend.Text
            If Not xArg._editmsgid.Equals("") Then
                ' If the text is unchanged, nothing is logged or sent. The edit flags are reset
                ' and edit mode is left.
                If xArg._editcontent.Equals(txtSend.Text) Then ' If content equals, then no need send message
                    If xArg.IsEdit Then
                        xArg.IsEdit = False
                    End If
                    CancelEditMessage()
                    Return
                End If
                ' The element id has the form prefix_id, for example "c_123", and the part after
                ' the first underscore is the message id. That id then finds the bullet as "b_123"
                ' and the acknowledgement as "a_123".
                Dim msgid = xArg._editmsgid.Split("_"c)(1)
                Dim editElement = webChat.Document.GetElementById(xArg._editmsgid)
                Dim changeStyle = editElement.Style
                Dim rtl As Boolean
                ' Right-to-left is judged from the edited text and passed on to the PRE wrapping
                ' below.
                If IsRTL(msg, False) Then
                    rtl = True
                End If

                Dim bulletElment = webChat.Document.GetElementById(String.Format("b_{0}", msgid))
                msg = StringHelper.ReplaceAmpLT(msg)
                msg = StringHelper.ReplaceAmpGT(msg)
                msg = StringHelper.ReplaceAMP(msg)
                msg = StringHelper.ReplaceCurrencySign(msg)
                ' editMessage keeps the escaped text from before the emoji, link, path and plugin
                ' conversions. This is the form that goes to the log and to offline storage, while
                ' msg becomes the HTML shown in the page.
                Dim editMessage = msg
                msg = ReplaceEmojiSymbolToImage(msg)
                ' The bubble's current inline style goes through the design's chat styles, so the
                ' rewritten bubble keeps the look the user set.
                changeStyle = ICHAT_DESIGN.GetChatStyles(changeStyle)
                msg = StringHelper.ReplaceToPRE(msg, changeStyle, rtl)
                msg = Pathing.ConvertUrlsToLinks(msg)
                msg = Pathing.ConvertLocalPath(msg)
                msg = PluginReplaceMessage.ReplaceMessage(msg)
                msg = StringHelper.ReplaceRegisteredSign(msg)
                Dim bulletimageclassname As String
                ' When the view returns the class name "edit-non-delivered", the bullet wrapper
                ' becomes an edit bullet. In every case the first image inside the bullet takes
                ' the returned class.
                If bulletElment IsNot Nothing Then
                    bulletimageclassname = ICHAT_DESIGN.GetBulletNewClassName("edit-non-delivered", xArg.IsGroupChat OrElse xArg.IsChatRoom)
                    If bulletimageclassname = "edit-non-delivered" Then
                        bulletElment.SetAttribute("className", "bullet edit_bullet")
                    End If
                    bulletElment.GetElementsByTagName("img")(0).SetAttribute("className", bulletimageclassname)

                End If
                editElement.Style = changeStyle
                ' Removes the selection highlight that marked the bubble while it was being
                ' edited.
                editElement.SetAttribute("classname", editElement.GetAttribute("classname").Replace("select-message", ""))
                ChangeSendBoxBGForEdit(False)
                Dim fname As String = StringHelper.GetNameHtml(editElement.InnerHtml)
                Dim messageID As String = String.Empty
                Dim packetIDForReply As String = String.Empty
                Dim bulletmsghtml As String = ICHAT_DESIGN.GetBubbleBulletMessage("", "edit_bullet", "", HtmlHelper.GetBulletImage("", "edit"), "edit-bubble-emotion", False, #1/1/1900#, "", "", False)
                Dim civilianMsg As DTO.UserLog = Nothing
                Dim replyJsonMsg As JsonMessage
                Dim replyDt As JsonMessageDetails = Nothing
                ' An edited file description with no reply quote is updated in place by the page
                ' script. Every other edit clears the bubble and rebuilds it from its parts.
                If xArg.IsEditFile AndAlso String.IsNullOrEmpty(xArg._replyMessage) Then
                    webChat.Document.InvokeScript("updatefiledescription", New String() {xArg.EditMsgID, msg, bulletmsghtml, "edit-bubble-emotion"})
                Else
                    xArg.IsEditFile = False
                    editElement.InnerHtml = String.Empty
                    If Not String.IsNullOrEmpty(xArg._replyMessage) Then
                        ' A reply to a file carries the page's open-file calls in its HTML. Its
                        ' details are therefore read from the reply row in the log. Other replies
                        ' are parsed out of the reply HTML, which also fills messageID and
                        ' packetIDForReply.
                        If xArg._replyMessage.Contains("window.external.OpenReceivedFile") OrElse xArg._replyMessage.Contains("window.external.OpenOrDownloadFile") Then
                            civilianMsg = OMLOGDB.GetReplyMessage(ExClient.Client().UserId, msgid)
                            If civilianMsg IsNot Nothing Then
                                replyJsonMsg = JsonToObject(Of JsonMessage)(civilianMsg.Message)
                                If replyJsonMsg IsNot Nothing Then
                                    replyDt = replyJsonMsg.UsersMessages(0)
                                    messageID = civilianMsg.ReplyMessageID
                                    packetIDForReply = replyJsonMsg.FileID
                                End If

                            End If
                        Else
                            xArg._replyMessage = StringHelper.ReplaceHtmlEmojiToSymbol(xArg._replyMessage)
                            replyDt = StringHelper.GetReplyMessageDetails(xArg._replyMessage, messageID, packetIDForReply)
                        End If
                        If replyDt IsNot Nothing Then
                            ' IsDriveFile is used with Equals("1") below, and that call would
                            ' throw on Nothing, so it is set to an empty string first.
                            If replyDt.IsDriveFile Is Nothing Then replyDt.IsDriveFile = String.Empty
                            ' The stored edit is wrapped as a reply message, so the quoted
                            ' message's name, date, body and file flags stay with it in the log.
                            editMessage = StringHelper.GetReplyJsonMessage(editMessage, replyDt.Displayname, replyDt.[Date], replyDt.Message, replyDt.IsFile, packetIDForReply, replyDt.FileHash, "", False, "", replyDt.ChildMessage, replyDt.IsDriveFile.Equals("1"), CBitToBoolean(replyDt.IsQuoteSelect), replyDt.CreatedName)
                        End If
                        ' The quote was reduced to emoji symbols for parsing and saving, and it is
                        ' turned back into images for display.
                        xArg._replyMessage = ReplaceEmojiSymbolToImage(xArg._replyMessage)
                    End If

                    Dim replyChildMsg As String = xArg._replyMessage
                    Dim replyParentMsg As String = xArg._replyMessage
                    ' messageID "1" places the quote after the edited text (replyParentMsg). Any
                    ' other value places it before the text (replyChildMsg). A separator div
                    ' follows whichever side is used. With no reply, both sides are empty.
                    If messageID = "1" Then
                        replyChildMsg = String.Empty
                    Else
                        replyParentMsg = String.Empty
                    End If
                    If Not String.IsNullOrEmpty(replyChildMsg) Then
                        replyChildMsg &= "<div class='sep'></div>"
                    End If
                    If Not String.IsNullOrEmpty(replyParentMsg) Then
                        replyParentMsg &= "<div class='sep'></div>"
                    End If

                    Dim bulletDeliveredHtml As String = ICHAT_DESIGN.GetBubbleBulletMessage(msgid, "", "", HtmlHelper.GetBulletImage("", "non-delivered"), "", xArg.IsChatRoom, Now, xArg.Key, ExClient.Client().Displayname, xArg.IsGroupChat)
                    Dim reactEmojiHtml As String = BrowserHelper.GetReactEmojiHtml(xArg.Key)
                    Dim extrahtml As String = BrowserHelper.GetExtraMessageHtml(xArg, msgid)

                    ' The rebuilt bubble, in order: sender name, edit bullet, quote before, body,
                    ' quote after, delivery bullet, reaction emoji and extra HTML.
                    editElement.InnerHtml = fname & bulletmsghtml & replyChildMsg & msg & replyParentMsg & bulletDeliveredHtml & reactEmojiHtml & extrahtml
                End If

                ' An acknowledged chat needs a status element under the message. One is inserted
                ' only if "a_" plus the id is not already in the page.
                If xArg.IsActiveAcknowledgement Then
                    Dim elm As HtmlElement = webChat.Document.GetElementById(String.Format("a_{0}", msgid))
                    If elm Is Nothing Then
                        InsertAckStatus(xArg, "s-inactive", msgid, OMLOGDB.CTableName(Now), "ack-s-status", "", ExClient.Client().Displayname)
                    End If
                End If
                ' Group chat edits are logged under the group's bare key. All other chats are
                ' logged under the other user's id.
                If xArg.MessageType = MessageType.GROUPCHAT Then
                    Actions.EditGroupChatLog(_sendKey.Bare, msgid, editMessage, Now, False, xArg.IsActiveAcknowledgement, xArg.IsEditFile, "")
                Else
                    Actions.EditLog(xArg.ToUser.UserId, msgid, editMessage, True, False, False, xArg.IsActiveAcknowledgement, xArg.IsEditFile, "")
                End If

                ' With a live connection, the raw box text and the full element id are sent.
                ' Otherwise one-to-one chats and rooms store the edit for later delivery. A group
                ' chat that is not a room takes neither branch, so it saves nothing offline here.
                If Actions.IsValidConnection(xArg) Then
                    SendEditMessage(txtSend.Text, xArg._editmsgid, False, civilianMsg, "")
                Else
                    If _replyControl IsNot Nothing Then
                        ' For the offline copy, messageID is replaced by the open reply control's
                        ' tag when one is shown.
                        messageID = CStr(_replyControl.Tag)
                    End If
                    If xArg.MessageType = MessageType.CHAT Then
                        Actions.SaveOfflineMessage(Now, ExClient.Client().UserId, xArg.ToUser.UserId, xArg.ToUser.Name.ToString, ExClient.Client().Displayname, msgid, editMessage, "", "", "", "", True, False, False, False, "", "", "", "", "", 0L, "", True, "", "", "", False, "", True, False, messageID, False, False, False, "")
                    ElseIf xArg.IsChatRoom Then
                        Actions.SaveOfflineMessage(Now, ExClient.Client().UserId, 0L, xArg.Key, ExClient.Client().Displayname, msgid, editMessage, "", "", "", "", True, False, False, False, "", "", "", "", "", 0L, "", True, "", "", "", True, "", True, False, messageID, False, False, False, "")
                    End If
                End If

                ' Only one-to-one chats show the edited text in the recent tab.
                If Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom Then frmUsers.ChangeEditMessageinRecentTab(xArg.Key, txtSend.Text, ExClient.Client().Displayname)
                txtSend.Text = txtSend.Text.Replace(vbCrLf, "")
                txtSend.Clear()
                webChat.Invalidate()
                ' Leaving edit mode: the id is cleared, the cancel panel is hidden, text typed
                ' before the edit is restored and the page's blur class is removed. This must come
                ' after the send above, because the send still uses _editmsgid.
                xArg._editmsgid = String.Empty
                PnlCancelEdit.Visible = False
                AssignTypedMessage(xArg)
                SetChatBlurToBodyClass(xArg, False)
            Else
                Dim packetIDforReply As String = String.Empty
                ' The open reply control's tag holds the packet id of the message being answered,
                ' which Send uses as the reply target.
                If _replyControl IsNot Nothing Then
                    packetIDforReply = CStr(_replyControl.Tag)
                End If
                ' The watermark is only placeholder text, so it is blanked before Send and is
                ' never sent as a message.
                If txtSend.Text = _waterMarkText Then txtSend.Text = ""
                Send("", packetIDforReply, False)

                ChangeDraftMsgToLastRecentMessage(xArg)

                ' After a file drop, the watermark text that the drop showed is cleared once and
                ' the flag is reset.
                If xArg.isFiledrop Then
                    xArg.isFiledrop = False
                    ClearWaterText()
                End If

                If _replyControl IsNot Nothing Then HideReplyMessage(False)

                txtSend.Invalidate()

            End If


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Routes a key-down in four stages, and the first stage that returns handles the key. The
    ''' stages are form shortcuts, the slash and @ command check, Ctrl and Shift combinations, and
    ''' plain keys ending in the typing notice. _validCommand, _chatCommand and _iChatArgType carry
    ''' the command state between keys and into KeyUp.
    ''' </summary>
    Private Sub txtsend_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSend.KeyDown
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' One key-down is swallowed after a preset message was placed in the box, then the
            ' flag is cleared.
            If _isPresetMsg Then
                _isPresetMsg = False
                e.SuppressKeyPress = True
                Return
            End If
            ' VB Case arms do not fall through. S, Q, U, O and V have empty arms, so those keys do
            ' nothing here and continue to the checks below. The other letters switch the main
            ' window's tab and swallow the key.
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.S
                    Case Keys.M
                        frmMain.ChangeMailListTab()
                        e.SuppressKeyPress = True
                        Return
                    Case Keys.P
                        frmMain.ChangeReportListTab()
                        e.SuppressKeyPress = True
                        Return
                    Case Keys.R
                        frmMain.ChangeReminderListTab()
                        e.SuppressKeyPress = True
                        Return
                    Case Keys.D
                        frmMain.ChangeDeskListTab()
                        e.SuppressKeyPress = True
                        Return
                    Case Keys.E
                        frmMain.ChangeDriveListTab()
                        e.SuppressKeyPress = True
                        Return
                    Case Keys.W
                        frmMain.ChangeWallListTab()
                        e.SuppressKeyPress = True
                        Return
                    Case Keys.T
                        frmMain.ChangeTaskListTab()
                        e.SuppressKeyPress = True
                        Return
                    Case Keys.N
                        frmMain.ChangeNotesListTab()
                        e.SuppressKeyPress = True
                        Return
                    Case Keys.Q
                    Case Keys.U
                    Case Keys.O
                    Case Keys.V

                End Select
            End If

            If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.I Then
                EnableAIBOTMenu(True)
                e.SuppressKeyPress = True
                Return
            End If

            ' Ctrl+Shift+A picks users, but only in a group chat. It is not suppressed here.
            If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.A AndAlso Not e.Alt AndAlso xArg IsNot Nothing AndAlso xArg.IsGroupChat Then
                ChooseUsers()
                Return
            End If

            ' Ctrl with no Alt or Shift. Ctrl+S clips the screen unless files are blocked, Ctrl+G
            ' buzzes unless the screen is being shared, and Ctrl+Back removes the word before the
            ' caret. Ctrl+V and Ctrl+C do not return, so they carry on and reach the Ctrl stage
            ' further down.
            If e.Control AndAlso Not e.Alt AndAlso Not e.Shift Then
                Select Case e.KeyCode
                    Case Keys.S
                        If Not FILE_BLOCK Then
                            ScreenClipper(_sendKey.Bare, False)
                            Return
                        End If
                    Case Keys.Tab
                        e.SuppressKeyPress = True
                        Return
                    Case Keys.G
                        If IsRemoteSharingRunning() Then Return
                        SendBuzzMessage()
                        e.SuppressKeyPress = True
                        Return

                    Case Keys.V
                        ' When paste is not allowed, the key is swallowed. Otherwise PasteSend
                        ' pastes and the default paste is suppressed, so it happens only once.
                        If DISALLOW_PASTE Then
                            e.SuppressKeyPress = True
                            Return
                        End If
                        e.SuppressKeyPress = True
                        PasteSend()
                    Case Keys.C

                        ' With message multi-select on, Ctrl+C copies the selected messages.
                        ' Otherwise it copies the box's selected text.
                        If xArg IsNot Nothing AndAlso xArg.IsEnabledSelecteMessages Then
                            CopyMultiSelectedMessage(xArg)
                        Else
                            Clipboard.SetData(DataFormats.Text, txtSend.SelectedText)
                        End If


                    Case Keys.Back
                        RemoveWord(txtSend)
                        e.SuppressKeyPress = True
                        Return
                End Select
            End If

            ' When paste is not allowed, Shift+Insert is swallowed as well, so it cannot be used
            ' to get around the Ctrl+V block.
            If e.Shift Then
                Select Case e.KeyCode
                    Case Keys.Insert
                        If DISALLOW_PASTE Then
                            e.SuppressKeyPress = True
                            Return
                        End If
                    Case Keys.Control
                        Exit Select
                End Select
            End If

            Dim currentMsg As String = txtSend.Text
            ' Two fixed key-data values, compared as strings with e.KeyData, open the @ command
            ' popup.
            Dim popupkeys As String() = {CStr(65586), CStr(393297)}
            Dim isAtCmdKey As Boolean
            Dim isAtCommand As Boolean
            Dim cmd As String = Nothing
            Dim listArgs As ChatCommandArgs() = Nothing
            If xArg Is Nothing Then Return

            ' @ commands exist only in rooms and group chats. A popup key counts only at the start
            ' of the text or after a space or a line break. For example, "hi @" typed after "hi "
            ' qualifies, but "hi@" does not.
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Dim isValidAtCmd As Boolean = IsValidAtCommand()
                If popupkeys.Contains(CStr(CInt(e.KeyData))) Then
                    Dim textbeforcursor As String = Strings.Left(currentMsg, txtSend.SelectionStart)
                    If String.IsNullOrEmpty(textbeforcursor) OrElse textbeforcursor.EndsWith(" ") OrElse textbeforcursor.EndsWith(vbCrLf) Then
                        isAtCmdKey = True
                    End If
                End If

                ' Backspace over a trailing "@" is erasing the command, so it is no longer handled
                ' as one.
                If isValidAtCmd AndAlso e.KeyCode = Keys.Back AndAlso currentMsg.EndsWith("@") Then
                    isValidAtCmd = False
                End If
                ' The key is handled as an @ command in three cases: it is a popup key at a word
                ' start, it belongs to a valid @ command other than space, or it is a space while
                ' the user list is open to pick from. An empty box is treated as "@" so that the
                ' command parser sees the trigger.
                If isAtCmdKey OrElse (isValidAtCmd AndAlso (Not e.KeyCode = Keys.Space OrElse (lstUserArg.Visible AndAlso e.KeyCode = Keys.Space))) Then
                    isAtCommand = True
                    If String.IsNullOrEmpty(currentMsg) Then currentMsg = "@"
                End If
            End If
            ' Records this chat as the active one before any command runs against it.
            ACTIVECHAT_KEY = xArg.Key

            If IsValidChatCommand() OrElse isAtCommand Then
                ' While a command is being typed, Ctrl+Enter goes to HandleAllowEnter and does not
                ' run the command.
                If e.Control AndAlso e.KeyCode = Keys.Enter AndAlso Not e.Alt Then
                    HandleAllowEnter(e, xArg, False)
                    Return
                ElseIf e.KeyCode = Keys.Enter AndAlso Not lstUserArg.Visible AndAlso Not lstBooleanArg.Visible Then
                    Dim chatCmdString = txtSend.Text
                    If CommandService.ProcessChatCommand(xArg.Key, chatCmdString) Then
                        If Not chatCmdString.Equals("/e") Then
                            txtSend.Text = String.Empty
                            xArg.SendBox = String.Empty
                        End If
                        _chatCommand = String.Empty
                        _iChatArgType = Nothing
                        _validCommand = False
                        e.SuppressKeyPress = True
                        Return

                    End If
                ElseIf CommandService.IsValidCmd(xArg.Key, currentMsg, isAtCommand, cmd, listArgs) Then
                    _validCommand = True
                    If Not _chatCommand.Equals(cmd) Then
                        _chatCommand = cmd
                        _iChatArgType = Nothing
                        If listArgs IsNot Nothing Then
                            AssignChatArgType(listArgs)
                        End If

                    End If
                    ' When the command takes arguments, KeyDownProcess handles the key. If it
                    ' returns False, the key is suppressed.
                    If _iChatArgType IsNot Nothing AndAlso _iChatArgType.Count > 0 Then
                        If Not KeyDownProcess(e) Then
                            e.SuppressKeyPress = True
                        End If
                        Return
                    End If
                End If
            End If
            ' The key was not used by a command, so the command state KeyUp checks is cleared.
            _validCommand = False
            Dim inputText As String = String.Empty

            ' Every remaining Ctrl combination returns here. Ctrl+Enter goes to HandleAllowEnter,
            ' and other Ctrl keys, including those that fell through from above, stop without a
            ' typing notice.
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.U
                        frmMain.ShowUserList()
                        Return
                    Case Keys.Enter
                        HandleAllowEnter(e, xArg, False)
                        Return
                    Case Keys.NumPad6
                        SearchChat(True)
                End Select
                Return
            End If

            ' With Shift held, only Enter acts, through HandleAllowEnter. Other shifted keys send
            ' no typing notice from here, though TextChanged still starts the chat state timer.
            If e.Shift Then
                Select Case e.KeyCode
                    Case Keys.Enter
                        HandleAllowEnter(e, xArg, False)
                        Return
                    Case Keys.Alt
                        Exit Select
                End Select
            Else
                Select Case e.KeyCode
                    Case Keys.Escape
                        ' Escape closes the open reply first. With no reply, it closes the chat
                        ' tab and moves the next tab's draft to the recent list. During an edit it
                        ' cancels the edit.
                        If _replyControl IsNot Nothing Then
                            HideReplyMessage(True)
                        Else
                            If xArg._editmsgid.Equals("") Then
                                ' The page script returns the key of the tab that follows this
                                ' one, and CHAT_KEY becomes that tab.
                                CHAT_KEY = CStr(webChat.Document.InvokeScript("getnexttab", New String() {xArg.Key}))
                                Dim changeToTab As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(CHAT_KEY)
                                ChangeDraftMsgToLastRecentMessage(changeToTab)
                                CloseChat(xArg, True)

                            Else
                                CancelEditMessage()
                            End If
                        End If
                    Case Keys.Back
                        ' Backspace hides the command controls when the text no longer forms an @
                        ' command or ends on one. It always returns, so backspacing never sends a
                        ' typing notice.
                        If Not _validCommand Then
                            If IsValidEndWithAtCommand() OrElse Not StringHelper.IsValidAtCommand(txtSend.Text) Then
                                HideChatCommandControls()
                            End If
                        End If
                        Return
                    Case Keys.Delete
                        ' Delete with the whole text selected is about to empty the box, so the
                        ' command controls are hidden.
                        If txtSend.SelectionLength = txtSend.Text.Length Then HideChatCommandControls()
                    Case Keys.Enter
                        HandleAllowEnter(e, xArg, True)
                        e.SuppressKeyPress = True
                    Case Else

                        If e.KeyCode = Keys.Space AndAlso e.KeyCode = Keys.C Then
                            CloseChat(xArg, False)
                        End If
                        If e.KeyCode = Keys.Escape OrElse (e.Alt AndAlso e.KeyCode = Keys.Menu) Then Return
                        ' Throttles the typing notice. A value of -1 counts as 0. A notice is sent
                        ' when the counter is 0 or above 4, and the counter is then set to 1, so
                        ' further keys send nothing until it passes 4 again. The chat state timer
                        ' is started on every such key.
                        If _chatInterval = -1 Then
                            _chatInterval = 0
                        End If
                        If _chatInterval = 0 OrElse _chatInterval > 4 Then
                            _chatInterval = 1
                            SendChatNotification(xArg, Chatstate.typing)
                        End If
                        StartChatStateTimer()
                        Return
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prepares clipboard text for sending. A local path goes through CopyLocalPath, and any other
    ''' text has its line feeds changed by ChangeLineFeed. If anything throws, the error is logged
    ''' and Nothing is returned.
    ''' </summary>
    Private Function ConvertClipboardText() As String
        Try

            Dim clipboardText As String = Clipboard.GetText(TextDataFormat.UnicodeText)

            If Pathing.IsLocalPath(clipboardText) Then
                Return Pathing.CopyLocalPath(clipboardText)
            End If
            Return ChangeLineFeed(clipboardText)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes the word before the caret. Only the text from 0 to the caret is searched, and the
    ''' match must reach the caret. For "hello world  " with the caret at the end, the match is
    ''' "world  " at index 6, leaving "hello " with the caret at 6. Text after the caret is kept.
    ''' For " hi", the optional leading non-word character is taken as well.
    ''' </summary>
    Private Sub RemoveWord(ByVal box As TextBox)
        Try
            Dim reg As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("(^\W)?\w*\W*$", System.Text.RegularExpressions.RegexOptions.Compiled)
            Dim mch As System.Text.RegularExpressions.Match = reg.Match(box.Text, 0, box.SelectionStart)
            If mch.Success Then
                box.Text = box.Text.Remove(mch.Index, mch.Length)
                box.SelectionStart = mch.Index
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a channel name from the active chat plus a unique alphanumeric id, with "^" between
    ''' the parts. A group or room gives key^id, and a one-to-one chat gives
    ''' ownUserId^otherUserId^id. It expects an active chat.
    ''' </summary>
    Public Function GetUniqueChannelname() As String
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
            Return xArg.Key & "^" & GetUniqueAlphaNumericID()
        Else
            Return CStr(ExClient.Client().UserId) & "^" & CStr(xArg.ToUser.UserId) & "^" & GetUniqueAlphaNumericID()
        End If
    End Function
#Region "Remote desktop event handler"

    ''' <summary>
    ''' Hooks this form to the six events of the chat's remote desktop and voice object.
    ''' RemoveRDVChandler removes the same six with the same methods, because a handler is removed
    ''' only when its method and instance match. Any exception here is silently ignored.
    ''' </summary>
    Public Sub ADDRDVChandler(xArg As ExtendsChatArgs)
        Try
            AddHandler xArg.RDVC.OnMuteMic, AddressOf OnMuteMicIcon
            AddHandler xArg.RDVC.OnVoiceChatCall, AddressOf OnVoiceChatcall
            AddHandler xArg.RDVC.VoiceOrVideoTerminate, AddressOf OnVoiceVideoTerminate
            AddHandler xArg.RDVC.UserJoinVoicechat, AddressOf OnUserJoinedVoiceChat
            AddHandler xArg.RDVC.UserLeftVoicechat, AddressOf OnUserLeftVoicechat
            AddHandler xArg.RDVC.rdclose, AddressOf OnRemoteDesktopClose
        Catch ex As Exception
        End Try


    End Sub


    ''' <summary>
    ''' With no remote desktop or voice object there is nothing to remove.
    ''' </summary>
    Private Sub RemoveRDVChandler(xArg As ExtendsChatArgs)
        Try
            If xArg.RDVC Is Nothing Then Return
            RemoveHandler xArg.RDVC.OnMuteMic, AddressOf OnMuteMicIcon
            RemoveHandler xArg.RDVC.OnVoiceChatCall, AddressOf OnVoiceChatcall
            RemoveHandler xArg.RDVC.VoiceOrVideoTerminate, AddressOf OnVoiceVideoTerminate
            RemoveHandler xArg.RDVC.UserJoinVoicechat, AddressOf OnUserJoinedVoiceChat
            RemoveHandler xArg.RDVC.UserLeftVoicechat, AddressOf OnUserLeftVoicechat
            RemoveHandler xArg.RDVC.rdclose, AddressOf OnRemoteDesktopClose
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Applies only to voice tags "RE", "G" and "R". With no voice object, only the icon is reset.
    ''' With one, the call is torn down (icon, popup, call flags and tooltip) when
    ''' CheckUsersInChannel(True) reports no users in the channel.
    ''' </summary>
    Public Sub CloseVoicechatinGC(xArg As ExtendsChatArgs)
        Try
            If xArg.VoiceChatTag.Equals("RE") OrElse xArg.VoiceChatTag.Equals("G") OrElse xArg.VoiceChatTag.Equals("R") Then
                If xArg.RDVC Is Nothing Then ChangeVoicechatImage(xArg, "", False, False)
                If xArg.RDVC IsNot Nothing AndAlso Not xArg.RDVC.CheckUsersInChannel(True) Then
                    ChangeVoicechatImage(xArg, "", False, False)
                    xArg.RDVC.DeActivatePopup()
                    xArg.Iscallmsg = False
                    Modcommon.VOICECALL = False
                    ToolTip1.SetToolTip(picVoiceChat, ChangeLanguageForText("Voice Call"))
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Resets the video icon, the call flags and the tooltip without checking the channel.
    ''' </summary>
    Public Sub CloseVideochatinGC(xArg As ExtendsChatArgs)
        Try
            ChangeVideochatImage(xArg, "", False, False)
            xArg.Iscallmsg = False
            VIDEOCALL = False
            ToolTip1.SetToolTip(picVideoChat, ChangeLanguageForText("Video Call"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raised by the voice object. BeginInvoke queues VoiceVideoTerminate on the form's own thread
    ''' and returns at once, and errors are ignored.
    ''' </summary>
    Public Sub OnVoiceVideoTerminate()
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 VoiceVideoTerminate()
                                             End Sub))
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Control handlers"

    ''' <summary>
    ''' These delegates are kept so that RemoveWebbrowserControlHandler can remove the same
    ''' instances from the document.
    ''' </summary>
    Private _docMouseDown As mshtml.HTMLDocumentEvents2_onmousedownEventHandler
    Private _docClick As mshtml.HTMLDocumentEvents2_onclickEventHandler
    Private _docDoubleClick As mshtml.HTMLDocumentEvents2_ondblclickEventHandler

    ''' <summary>
    ''' Called by the tab host once the form shows the chat: the page's mouse events and the
    ''' theme change are hooked (removed first, so a form hosting several tabs hooks them once).
    ''' </summary>
    Public Sub AddControlsHandler(xArg As ExtendsChatArgs)
        ' Removing first means a repeated call never adds a second set. The theme hook is added
        ' before the document check, so it is in place even when the page has no document yet.
        Try
            RemoveControlsHandler(xArg)
            AddHandler OM.Common.Template.OnThemeChange, AddressOf OnThemeChange
            If webChat.Document Is Nothing OrElse webChat.Document.DomDocument Is Nothing Then Exit Sub
            ' The document is kept in _htmlDocument, because RemoveWebbrowserControlHandler later
            ' removes the hooks from that same document.
            _htmlDocument = TryCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2)
            Dim doc = TryCast(webChat.Document.DomDocument, mshtml.HTMLDocumentEvents2_Event)
            If doc Is Nothing Then Exit Sub
            ' The handlers are kept, so RemoveWebbrowserControlHandler can take the same ones off.
            _docMouseDown = AddressOf WebChat_mousedown
            _docClick = AddressOf WebChat_mouseclick
            _docDoubleClick = AddressOf WebChat_mousedoubleclick
            AddHandler doc.onmousedown, _docMouseDown
            AddHandler doc.onclick, _docClick
            AddHandler doc.ondblclick, _docDoubleClick
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RemoveControlsHandler(xArg As ExtendsChatArgs)
        Try
            RemoveHandler OM.Common.Template.OnThemeChange, AddressOf OnThemeChange
            RemoveWebbrowserControlHandler()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The page's event hooks go before the document is written again.</summary>
    Private Sub RemoveWebbrowserControlHandler()
        ' Nothing was hooked when no document was stored or the delegates were never made, so it
        ' returns early.
        Try
            Dim doc = TryCast(_htmlDocument, mshtml.HTMLDocumentEvents2_Event)
            If doc Is Nothing OrElse _docMouseDown Is Nothing Then Exit Sub
            RemoveHandler doc.onmousedown, _docMouseDown
            RemoveHandler doc.onclick, _docClick
            RemoveHandler doc.ondblclick, _docDoubleClick
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A right click on a message keeps its element for the menu items and lets the view decide
    ''' which items the message gets (ShowCURDMenu, ShowEditMessageMenu).
    ''' </summary>
    Private Function WebChat_mousedown(pEvtObj As mshtml.IHTMLEventObj) As Boolean
        ' Buttons other than button 2 return True at once. Every right click returns False,
        ' whether or not the menu is shown.
        Try
            If pEvtObj.button <> 2 Then Return True
            ' The element under the pointer is kept for the menu items that act on it, such as
            ' edit and delete.
            _activeElement = webChat.Document.GetElementFromPoint(New Point(pEvtObj.clientX, pEvtObj.clientY))
            Dim messageID As String = String.Empty
            Dim isPinMessage As Boolean
            If ICHAT_DESIGN.ShowCURDMenu(Me, pEvtObj, messageID, isPinMessage) Then
                ' The pin id is kept only for a pinned message, and mnuGoToMessage scrolls to it.
                If isPinMessage Then _pinMessageID = messageID
                mnuChatReceive.Show(webChat, New Point(pEvtObj.clientX, pEvtObj.clientY))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The derived form runs the master's load work when the host places it; the chat commands
    ''' typed in the send box are registered then (once).
    ''' </summary>
    Protected Sub MasterInitiate()
        ' The command list is set up before the load work runs.
        SystemCommands.Init()
        ' The load work BeginInvokes; where the page's browser has no engine nothing has made the handle yet.
        If Not IsHandleCreated Then CreateHandle()
        ChatMaster_Load(Me, EventArgs.Empty)
    End Sub

    Private Sub CancelEdit_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles CancelEdit.LinkClicked
        CancelEditMessage()
    End Sub

    Private Sub ChatMaster_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The page hooks are removed before the null check, so they come off even when no chat is
        ' active. The calls for the chat are then disconnected and the form is dropped from the
        ' tab collection.
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            RemoveControlsHandler(xArg)
            If xArg Is Nothing Then Exit Sub
            DisconnectCallsForChat(xArg.Key)
            ICHAT_TABS.RemoveFormFromCollection(Me, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>A right-to-left input language turns the send box to the right.</summary>
    Private Sub ChatMaster_InputLanguageChanged(sender As Object, e As InputLanguageChangedEventArgs) Handles Me.InputLanguageChanged
        Try
            ' Follows the culture of the new input language, for example right-to-left for Arabic
            ' or Hebrew and left-to-right otherwise.
            txtSend.RightToLeft = If(e.Culture.TextInfo.IsRightToLeft, RightToLeft.Yes, RightToLeft.No)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblCloseSearch_Click(sender As Object, e As EventArgs) Handles lblCloseSearch.Click
        CloseSearchPanel()
    End Sub

    Private Sub lblViewLog_Click(sender As Object, e As EventArgs) Handles lblViewLog.Click
        ShowHistoryMenu(GetExtendsArg())
    End Sub

    Public Sub EditLastMessage(element As HtmlElement)
        Try
            ' There is nothing to edit when no message was right-clicked.
            If element Is Nothing Then Exit Sub
            ICHAT_DESIGN.EditLastMessage(GetExtendsArg(), Me, element)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuEditMessage_Click(sender As Object, e As EventArgs) Handles mnuEditMessage.Click
        EditLastMessage(_activeElement)
    End Sub

    ''' <summary>
    ''' The view asks and marks the bubble; the deletion (an edit with an empty body) goes to the
    ''' other side, and the log row goes when the view says the server keeps no log.
    ''' </summary>
    Private Sub mnuDeleteMessage_Click(sender As Object, e As EventArgs) Handles mnuDeleteMessage.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing OrElse _activeElement Is Nothing Then Exit Sub
            Dim messageID As String = String.Empty
            Dim deleteID As String = String.Empty
            Dim deleteInDb As Boolean
            Dim tableName As String = String.Empty
            ' The view fills messageID, deleteID, deleteInDb and tableName. A False result stops
            ' here, so nothing is sent or removed.
            If Not ICHAT_DESIGN.DeleteMessage(xArg, Me, _activeElement, messageID, deleteID, deleteInDb, tableName) Then Exit Sub
            SendEditMessage(String.Empty, deleteID, False, Nothing, tableName)
            If deleteInDb Then
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    Actions.DeleteGroupChatLog(xArg.Key, messageID, False, tableName)
                Else
                    Actions.DeleteLog(xArg.ToUser.UserId, messageID, False, tableName)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ReplyToSelectedMessage(isQuoteSelection As Boolean)
        Try
            Dim selectDt As SelectMessageArg = GetSelectMessageDetails(False)
            If selectDt Is Nothing OrElse Not selectDt.IsValid Then Exit Sub
            Dim content As String = selectDt.Content
            If isQuoteSelection Then
                ' For a quote, the page's current text selection replaces the whole message, with
                ' its HTML and trimmed text formatted by the design. If the range has no text, the
                ' full content is kept.
                Dim range As mshtml.IHTMLTxtRange = DirectCast(DirectCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange(), mshtml.IHTMLTxtRange)
                If range.text IsNot Nothing Then content = ICHAT_DESIGN.FormatCopyMessage(range.htmlText, range.text.Trim())
            End If
            ShowReplyMessage(selectDt.OrgMessageID, selectDt.DisplayName, StringHelper.ReplaceMessageForSave(content), selectDt.MessageDate, selectDt.IsFile, False, "", "", False, False, isQuoteSelection, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuReplyMessage_Click(sender As Object, e As EventArgs) Handles mnuReplyMessage.Click
        ReplyToSelectedMessage(False)
    End Sub

    Private Sub mnuQuoteSelection_Click(sender As Object, e As EventArgs) Handles mnuQuoteSelection.Click
        ReplyToSelectedMessage(True)
    End Sub

    ''' <summary>A group message answered in the one-to-one chat with its sender.</summary>
    Private Sub mnuReplyPrivately_Click(sender As Object, e As EventArgs) Handles mnuReplyPrivately.Click
        Try
            Dim selectDt As SelectMessageArg = GetSelectMessageDetails(False)
            If selectDt Is Nothing OrElse Not selectDt.IsValid Then Exit Sub
            ' The sender is found by display name once its escaped quotes are decoded. If no user
            ' is found, or no chat window opens, nothing happens.
            Dim u As LUser = UserCollection.GetUserByName(StringHelper.DecodeEscapeSingleQuotes(selectDt.DisplayName))
            If u Is Nothing Then Exit Sub
            Dim cForm As ChatMaster = ICHAT_TABS.OpenChatWindow(u)
            If cForm Is Nothing Then Exit Sub
            cForm.ShowReplyMessage(selectDt.OrgMessageID, selectDt.DisplayName, StringHelper.ReplaceMessageForSave(selectDt.Content), selectDt.MessageDate, selectDt.IsFile, False, "", "", False, False, False, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuOpenChat_Click(sender As Object, e As EventArgs) Handles mnuOpenChat.Click
        Try
            Dim selectDt As SelectMessageArg = GetSelectMessageDetails(False)
            If selectDt Is Nothing OrElse Not selectDt.IsValid Then Exit Sub
            Dim u As LUser = UserCollection.GetUserByName(StringHelper.DecodeEscapeSingleQuotes(selectDt.DisplayName))
            If u IsNot Nothing Then Actions.OpenChatWindow(u)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuReactMessage_Click(sender As Object, e As EventArgs) Handles mnuReactMessage.Click
        Try
            Dim selectDt As SelectMessageArg = GetSelectMessageDetails(False)
            If selectDt Is Nothing OrElse Not selectDt.IsValid Then Exit Sub
            webChat.Document.InvokeScript("autoshowreactemoji", New String() {GetExtendsArg().Key, selectDt.OrgMessageID})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuPinMessage_Click(sender As Object, e As EventArgs) Handles mnuPinMessage.Click, mnuUnpinMessage.Click
        Try
            Dim selectDt As SelectMessageArg = GetSelectMessageDetails(False)
            If selectDt Is Nothing OrElse Not selectDt.IsValid Then Exit Sub
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' A room's pin goes through the room; a one-to-one pin is stored, shown and sent here.
            If xArg IsNot Nothing AndAlso Not xArg.IsChatRoom Then
                ' One handler serves both pin and unpin, and the sender shows which item was
                ' clicked.
                Actions.SetPinMessage(xArg, selectDt.OrgMessageID, selectDt.MessageDate, sender Is mnuUnpinMessage)
            Else
                Actions.SendPinMessage(Me, xArg, selectDt.OrgMessageID, selectDt.MessageDate, sender Is mnuUnpinMessage)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuGoToMessage_Click(sender As Object, e As EventArgs) Handles mnuGoToMessage.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim pinID As String = _pinMessageID
            ' The pin id comes from the last right click on a pinned message. The page element id
            ' is "c_" plus that id.
            If Not String.IsNullOrEmpty(pinID) Then FocusToMessage("c_" & pinID, xArg.Key, 6)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Files picked on this computer take the same way as files dropped on the chat.</summary>
    Private Sub mnuMyComputerFiles_Click(sender As Object, e As EventArgs) Handles mnuMyComputerFiles.Click
        Try
            Using dlg As New OpenFileDialog With {.Multiselect = True}
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                ' The chosen paths are wrapped as a file drop, so the drop handler sends them.
                Dim data As New DataObject(DataFormats.FileDrop, dlg.FileNames)
                webChat_FileDrop(data)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuShowToolbar_Click(sender As Object, e As EventArgs) Handles mnuShowToolbar.Click
        Try
            SHOW_TOOLBAR = Not SHOW_TOOLBAR
            mnuShowToolbar.Checked = SHOW_TOOLBAR
            ' The new value is stored as its string form, "True" or "False", and both icon rows
            ' are redrawn.
            OMDB.SaveSettingstoDB("ShowToolBar", CStr(SHOW_TOOLBAR))
            DisplayChatToolIcons(GetExtendsArg())
            DisplayChatToolMoreIcons(GetExtendsArg())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub picBuzz_MouseHover(sender As Object, e As EventArgs) Handles picBuzz.MouseHover
        picBuzz.Image = My.Resources.buzz_sel
    End Sub

    Private Sub picBuzz_MouseLeave(sender As Object, e As EventArgs) Handles picBuzz.MouseLeave
        picBuzz.Image = My.Resources.buzz
    End Sub

    Private Sub picFileSend_MouseHover(sender As Object, e As EventArgs) Handles picFileSend.MouseHover
        picFileSend.Image = My.Resources.file_send_blue
    End Sub

    Private Sub picFileSend_MouseLeave(sender As Object, e As EventArgs) Handles picFileSend.MouseLeave
        picFileSend.Image = My.Resources.file_send_s
    End Sub

    Private Sub picSmiley_MouseHover(sender As Object, e As EventArgs) Handles picSmiley.MouseHover
        picSmiley.Image = My.Resources.emoji_sel
    End Sub

    Private Sub picSmiley_MouseLeave(sender As Object, e As EventArgs) Handles picSmiley.MouseLeave
        picSmiley.Image = My.Resources.emoji
    End Sub

    Private Sub picVideoconference_MouseHover(sender As Object, e As EventArgs) Handles picVideoconference.MouseHover
        picVideoconference.Image = My.Resources.video_con_blue_n
    End Sub

    Private Sub picVideoconference_MouseLeave(sender As Object, e As EventArgs) Handles picVideoconference.MouseLeave
        picVideoconference.Image = My.Resources.video_con_n
    End Sub

    Private Sub picScreenClipper_MouseHover(sender As Object, e As EventArgs) Handles picScreenClipper.MouseHover
        picScreenClipper.Image = My.Resources.Snip_sel
    End Sub

    Private Sub picMicMute_Click(sender As Object, e As EventArgs) Handles picMicMute.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg IsNot Nothing AndAlso xArg.RDVC IsNot Nothing Then xArg.RDVC.MuteMicVoice()
            ' The mute image is set whether or not a voice object exists.
            picMicMute.Image = GetmuteImage(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub picMicMute_MouseHover(sender As Object, e As EventArgs) Handles picMicMute.MouseHover
        picMicMute.Image = GetmuteImage(True)
    End Sub

    Private Sub picMicMute_MouseLeave(sender As Object, e As EventArgs) Handles picMicMute.MouseLeave
        picMicMute.Image = GetmuteImage(False)
    End Sub

    ''' <summary>Hovering More fills and shows the more icons in its place; HideMoreIcon puts More back.</summary>
    Private Sub picMore_MouseMove(sender As Object, e As EventArgs) Handles picMore.MouseMove, picMore.MouseHover
        ' Mouse moves repeat while the pointer stays over the icon, so the panel is filled only
        ' the first time.
        If pnlMoreIcons.Visible Then Exit Sub
        DisplayChatToolMoreIcons(GetExtendsArg())
        picMore.Visible = False
        pnlMoreIcons.Visible = True
    End Sub

    Private Sub picBuzz_Click(sender As Object, e As EventArgs) Handles picBuzz.Click
        SendBuzzMessage()
    End Sub

    Private Sub picFileSend_Click(sender As Object, e As EventArgs) Handles picFileSend.Click
        ' Opens the files menu just below the icon.
        mnuFiles.Show(picFileSend, New Point(0, picFileSend.Height))
    End Sub

    Private Sub picScreenClipper_Click(sender As Object, e As EventArgs) Handles picScreenClipper.Click
        ScreenClipper(_sendKey.Bare, False)
    End Sub

    Private Sub picPresetMessage_Click(sender As Object, e As EventArgs) Handles picPresetMessage.Click
        ' The preset list is refilled each time before the menu opens.
        ShowPresetMsgInMenu()
        mnuPresetMessages.DropDown.Show(picPresetMessage, New Point(0, picPresetMessage.Height))
    End Sub

    Private Sub picText_Click(sender As Object, e As EventArgs) Handles picText.Click
        Try
            Dim f As New frmFont(Me)
            f.ShowDialog(Me)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub picViewDesktopTest_MouseDown(sender As Object, e As MouseEventArgs) Handles picViewDesktopTest.MouseDown, picViewDesktop.MouseDown
        RemoteDesktopTest_click(GetExtendsArg())
    End Sub

    Private Sub picViewDesktopTest_MouseHover(sender As Object, e As EventArgs) Handles picViewDesktopTest.MouseHover, picViewDesktopTest.MouseEnter
        picViewDesktopTest.Image = GetRDProIcon(True)
    End Sub

    Private Sub picViewDesktopTest_MouseLeave(sender As Object, e As EventArgs) Handles picViewDesktopTest.MouseLeave
        picViewDesktopTest.Image = GetRDProIcon(False)
    End Sub

    Private Sub picVoiceChat_MouseEnter(sender As Object, e As EventArgs) Handles picVoiceChat.MouseEnter
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        If xArg IsNot Nothing Then RefreshVoiceTooltipFor(xArg.Key)
    End Sub

    Private Sub pnlChatTool_Click(sender As Object, e As EventArgs) Handles pnlChatTool.Click, pnlChatToolContainer.MouseClick
        SetSendFocus(True)
    End Sub

    Private Sub txtSend_GotFocus(sender As Object, e As EventArgs) Handles txtSend.GotFocus
        _sendLostfocus = False
        ' Tag "W" marks the watermark, and the caret goes to the start so typing replaces it.
        If txtSend.Tag = "W" Then txtSend.Select(0, 0)
    End Sub

    Private Sub txtSend_LostFocus(sender As Object, e As EventArgs) Handles txtSend.LostFocus
        _sendLostfocus = True
    End Sub

    Private Sub txtSend_MouseDown(sender As Object, e As MouseEventArgs) Handles txtSend.MouseDown, txtSend.MouseClick
        ' Set on press and on click, and cleared nowhere in this code.
        sendmousedown = True
    End Sub

    ''' <summary>Tab and the arrows pick from an open command argument list.</summary>
    Private Sub txtSend_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles txtSend.PreviewKeyDown
        Select Case e.KeyCode
            Case Keys.Tab, Keys.Up, Keys.Down
                ' IsInputKey lets these keys reach KeyDown instead of moving focus or being taken
                ' by the form, but only while an argument list is open.
                If lstUserArg.Visible OrElse lstBooleanArg.Visible Then e.IsInputKey = True
        End Select
    End Sub

    Private Sub txtSend_Resize(sender As Object, e As EventArgs) Handles txtSend.Resize
        CheckLength()
    End Sub

    ''' <summary>The send box's slim scroll bar follows the text's length (after typing, a resize or a new font).</summary>
    Public Sub CheckLength()
        Try
            InitSendBoxSlimScrollBar()
            _slimScrollSend.SyncBar()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Typing: the watermark goes, the other side is told (composing), and a typed command is
    ''' checked for its argument list.
    ''' </summary>
    Private Sub txtSend_TextChanged(sender As Object, e As EventArgs) Handles txtSend.TextChanged
        Try
            ' The watermark is cleared first. While Tag is still "W", the change came from the
            ' watermark and the rest is skipped.
            ClearWaterMarkText()
            If txtSend.Tag = "W" Then Exit Sub
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub
            ' Only non-empty text starts the chat state timer, then the command menu is shown or
            ' hidden to match the text.
            If txtSend.TextLength > 0 Then StartChatStateTimer()
            ShowHideMenu()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


    ''' <summary>While the screen is shared with the chat, its keys go to the share (no buzz on Ctrl+G).</summary>
    Private Function IsRemoteSharingRunning() As Boolean
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        If xArg Is Nothing Then Return False
        ' Sharing counts as running when the chat's remote desktop is active or its tag is "G".
        ' With no active chat it is False.
        Return (xArg.RD IsNot Nothing AndAlso xArg.RD.RemoteDesktop) OrElse xArg.RDProTag = "G"
    End Function

End Class
