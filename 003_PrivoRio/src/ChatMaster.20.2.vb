' Handles the outgoing side of a chat window: sending or editing a message typed in the send box,
' interpreting keystrokes in that box, rewriting clipboard text, deleting a word behind the caret,
' building call channel names, wiring voice/video/remote events, resetting call state in group
' chats, and saving drafts on close. The KeyDown handler is the main entry point. It checks
' shortcuts first, then '@' mentions and chat commands, and only then the plain keys; Enter is
' passed on to HandleAllowEnter. SendChatMessage rewrites the existing bubble in webChat when an
' edit is pending; otherwise it calls Send. Form fields such as txtSend, _replyControl,
' _chatCommand, _iChatArgType, _validCommand and _chatInterval carry state between keystrokes and
' sends.
Imports System.Text.RegularExpressions
Imports OM.RD
Imports OM.Common
Imports OM.OMDB
Imports OM.File

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Send Message"

    ''' <summary>
    ''' Two paths: when xArg._editmsgid is non-empty the edited message is re-rendered, logged and
    ''' sent (or stored offline), and the method returns before the normal send code. Any exception,
    ''' such as a missing element or a malformed id, is caught and only logged, so the edit may be
    ''' left half applied.
    ''' </summary>
    Sub SendChatMessage(ByVal xArg As ExtendsChatArgs)
        Try
            If txtSend.Text Is Nothing Then Return
            Dim msg As String = txtSend.Text
            ' Only the edit path uses _editmsgid; clearing it at the end of this block is what
            ' returns the next Enter to a normal send.
            If Not xArg._editmsgid.Equals("") Then
                ' If the text was not changed, the edit is just cancelled: nothing is re-rendered,
                ' logged or sent.
                If xArg._editcontent.Equals(txtSend.Text) Then
                    If xArg.IsEdit Then
                        xArg.IsEdit = False
                    End If
                    CancelEditMessage()
                    Return
                End If
                ' The message id is the second "_"-separated part of the element id, so an id of
                ' the form prefix_ID gives ID. That value keys the bullet ("b_"), the ack element
                ' ("a_"), the log edit and the offline save.
                Dim oldmsgid As String() = xArg._editmsgid.Split("_")
                Dim IDs As String = oldmsgid(1)
                Dim _elm As HtmlElement = webChat.Document.GetElementById(xArg._editmsgid)
                Dim oldstyle As String = _elm.Style
                Dim IsRTLchat As Boolean = False
                Dim IsvalidPathMessage As Boolean
                ' RTL is tested on the raw typed text, before escaping adds entity text that could
                ' affect detection.
                If IsRTL(msg, False) Then IsRTLchat = True
                Dim spanbullet As HtmlElement = webChat.Document.GetElementById("b_" & IDs)
                ' Escaping is done before emoji images, the PRE wrapper and link conversion, so
                ' the markup those later steps insert is not escaped itself.
                msg = StringHelper.ReplaceAmpLT(msg)
                msg = StringHelper.ReplaceAmpGT(msg)
                msg = StringHelper.ReplaceAMP(msg)
                msg = StringHelper.ReplaceCurrencySign(msg)

                ' spanpath is the escaped text without any display HTML. It becomes
                ' NewJsonMessage, the form that is written to the log and to offline storage.
                Dim spanpath As String = msg
                msg = ReplaceEmojiSymbolToImage(msg)
                ' The bubble's current inline style is normalized once. It is used both for the
                ' PRE wrapper and written back onto the element below.
                oldstyle = ICHAT_DESIGN.GetChatStyles(oldstyle)
                msg = StringHelper.ReplaceToPRE(msg, oldstyle, IsRTLchat)

                msg = Pathing.ConvertUrlsToLinks(msg)
                msg = Pathing.ConvertLocalPath(msg)
                msg = PluginReplaceMessage.ReplaceMessage(msg)
                msg = StringHelper.ReplaceRegisteredSign(msg)

                ' The bullet image is switched to the edit state. If the design returns the class
                ' name unchanged, the span also gets "bullet edit_bullet". The first img inside
                ' the span is assumed to exist.
                If Not spanbullet Is Nothing Then
                    Dim editbullet As String = ICHAT_DESIGN.GetBulletNewClassName("edit-non-delivered", xArg.IsGroupChat OrElse xArg.IsChatRoom)
                    If editbullet = "edit-non-delivered" Then spanbullet.SetAttribute("className", "bullet edit_bullet")
                    spanbullet.GetElementsByTagName("img")(0).SetAttribute("className", editbullet)
                End If

                _elm.Style = oldstyle
                ' Removes the selection class, so the edited bubble no longer looks selected.
                _elm.SetAttribute("classname", _elm.GetAttribute("classname").Replace("select-message", ""))

                ChangeSendBoxBGForEdit(False)
                ' The name part is taken from the old HTML before the element is emptied further
                ' down, so it can be put back in front of the new text.
                Dim _PreviousMsg As String = StringHelper.GetNameHtml(_elm.InnerHtml)
                Dim replyId As String = String.Empty
                Dim replyfileId As String = String.Empty
                ' Edit marker bubble with a fixed 1900 date, placed ahead of the message text.
                Dim chatStyle As String = ICHAT_DESIGN.GetBubbleBulletMessage("", "edit_bullet", "", HtmlHelper.GetBulletImage("", "edit"), "edit-bubble-emotion", False, #1/1/1900#, "", "", False)
                Dim replyMsgDetail As OM.Common.JsonMessageDetails = Nothing
                Dim message As OM.OMDB.DTO.UserLog = Nothing
                Dim NewJsonMessage As String = spanpath
                ' An edited file message with no reply only gets its description replaced through
                ' the page script. Every other case clears IsEditFile and rebuilds the whole
                ' bubble, so the log call below then sees False.
                If xArg.IsEditFile AndAlso String.IsNullOrEmpty(xArg._replyMessage) Then
                    webChat.Document.InvokeScript("updatefiledescription", New String() {xArg.EditMsgID, msg, chatStyle, "edit-bubble-emotion"})
                Else
                    xArg.IsEditFile = False
                    _elm.InnerHtml = String.Empty
                    If Not String.IsNullOrEmpty(xArg._replyMessage) Then
                        ' A reply that points to a file (its markup contains an open-file call)
                        ' gets its details from the stored log entry, using the first
                        ' UsersMessages item. Any other reply is parsed from its own HTML after
                        ' emoji images are turned back into symbols.
                        If xArg._replyMessage.Contains("window.external.OpenReceivedFile") OrElse xArg._replyMessage.Contains("window.external.OpenOrDownloadFile") Then
                            message = OMLOGDB.GetReplyMessage(ExClient.Client().UserId, IDs)
                            If message IsNot Nothing Then
                                Dim jm As JsonMessage = JsonToObject(Of JsonMessage)(message.Message)
                                If jm IsNot Nothing Then
                                    replyMsgDetail = jm.UsersMessages(0)
                                    replyId = message.ReplyMessageID
                                    replyfileId = jm.FileID
                                End If
                            End If
                        Else
                            xArg._replyMessage = StringHelper.ReplaceHtmlEmojiToSymbol(xArg._replyMessage)
                            replyMsgDetail = StringHelper.GetReplyMessageDetails(xArg._replyMessage, replyId, replyfileId)
                        End If
                        If replyMsgDetail IsNot Nothing Then
                            ' IsDriveFile is defaulted to empty so the Equals("1") test in the
                            ' next call cannot fail on Nothing.
                            If replyMsgDetail.IsDriveFile Is Nothing Then replyMsgDetail.IsDriveFile = String.Empty
                            NewJsonMessage = StringHelper.GetReplyJsonMessage(NewJsonMessage, replyMsgDetail.Displayname, replyMsgDetail.Date,
                                                                    replyMsgDetail.Message, replyMsgDetail.IsFile, replyfileId, replyMsgDetail.FileHash, "",
                                                                    False, "", replyMsgDetail.ChildMessage, replyMsgDetail.IsDriveFile.Equals("1"), OM.Common.Func.CBitToBoolean(replyMsgDetail.IsQuoteSelect), replyMsgDetail.CreatedName)
                        End If
                        ' The reply HTML is converted back to emoji images because it is inserted
                        ' into the visible bubble.
                        xArg._replyMessage = ReplaceEmojiSymbolToImage(xArg._replyMessage)
                    End If
                    ' replyId "1" puts the quoted reply after the message text (pre_Reply); any
                    ' other value puts it before (pre_Extra). For example, "1" gives pre_Extra
                    ' empty and pre_Reply = reply + separator div.
                    Dim pre_Extra As String = xArg._replyMessage : Dim pre_Reply As String = xArg._replyMessage
                    If replyId = "1" Then pre_Extra = String.Empty Else pre_Reply = String.Empty
                    If Not String.IsNullOrEmpty(pre_Extra) Then pre_Extra = pre_Extra + "<div class='sep'></div>"
                    If Not String.IsNullOrEmpty(pre_Reply) Then pre_Reply = pre_Reply + "<div class='sep'></div>"

                    Dim chatStylenondeliverd As String = ICHAT_DESIGN.GetBubbleBulletMessage(IDs, "", "", HtmlHelper.GetBulletImage("", "non-delivered"), "", xArg.IsChatRoom, Now, xArg.Key, ExClient.Client().Displayname, xArg.IsGroupChat)
                    Dim reactHTML As String = BrowserHelper.GetReactEmojiHtml(xArg.Key)
                    Dim extraMsgHtml As String = BrowserHelper.GetExtraMessageHtml(xArg, IDs)

                    ' The order of pieces decides the bubble layout: name, edit marker, leading
                    ' reply, text, trailing reply, non-delivered bullet, reactions, extra HTML.
                    _elm.InnerHtml = _PreviousMsg & chatStyle & pre_Extra & msg & pre_Reply & chatStylenondeliverd & reactHTML & extraMsgHtml
                End If

                ' The ack status is added only when acknowledgement is active and no "a_" element
                ' exists yet, so repeated edits do not duplicate it.
                If xArg.IsActiveAcknowledgement AndAlso webChat.Document.GetElementById("a_" & IDs) Is Nothing Then
                    InsertAckStatus(xArg, "s-inactive", IDs, OMLOGDB.CTableName(Now), "ack-s-status", "", ExClient.Client().Displayname)
                End If

                ' Group chats are logged against the bare send key; all other types are logged
                ' against the recipient's user id. Both store the plain NewJsonMessage.
                If xArg.MessageType = OM.Packet.protocol.client.MessageType.groupchat Then
                    EditGroupChatLog(_sendKey.Bare, IDs, NewJsonMessage, Now, False, xArg.IsActiveAcknowledgement, xArg.IsEditFile, "")
                Else
                    EditLog(xArg.ToUser.UserId, IDs, NewJsonMessage, True, False, False, xArg.IsActiveAcknowledgement, xArg.IsEditFile, "")
                End If

                ' When online, the raw send-box text goes out as an edit. When offline, the reply
                ' id is taken again from _replyControl.Tag, and only chat or chat-room types are
                ' queued; other types are neither sent nor queued.
                If IsValidConnection(xArg) Then
                    SendEditMessage(txtSend.Text, xArg._editmsgid, IsvalidPathMessage, message, "")
                Else
                    If _replyControl IsNot Nothing Then replyId = _replyControl.Tag
                    If xArg.MessageType = OM.Packet.protocol.client.MessageType.chat Then
                        SaveOfflineMessage(Now, ExClient.Client().UserId, xArg.ToUser.UserId, xArg.ToUser.Name.ToString, ExClient.Client().Displayname, IDs, NewJsonMessage, "", "", "", "", True, False, False, False, "", "", "", "", "", 0, "", True, "", "", "", False, "", True, False, replyId, False, False, False, "")
                    ElseIf xArg.IsChatRoom Then
                        SaveOfflineMessage(Now, ExClient.Client().UserId, 0, xArg.Key, ExClient.Client().Displayname, IDs, NewJsonMessage, "", "", "", "", True, False, False, False, "", "", "", "", "", 0, "", True, "", "", "", True, "", True, False, replyId, False, False, False, "")
                    End If
                End If
                ' The recent-tab preview is updated only for one-to-one chats.
                If Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom Then
                    frmUsers.ChangeEditMessageinRecentTab(xArg.Key, txtSend.Text, ExClient.Client().Displayname)
                End If
                txtSend.Text = txtSend.Text.Replace(ControlChars.NewLine, "")
                txtSend.Clear()
                webChat.Invalidate()
                ' Resetting the edit id, hiding the cancel panel and restoring the typed message
                ' returns the window to normal send mode.
                xArg._editmsgid = String.Empty
                PnlCancelEdit.Visible = False
                AssignTypedMessage(xArg)
                SetChatBlurToBodyClass(xArg, False)
                Return
            End If

            Dim replyid2 As String = String.Empty
            If _replyControl IsNot Nothing Then replyid2 = _replyControl.Tag
            ' The watermark placeholder text is cleared so it is never sent as a message.
            If txtSend.Text = _waterMarkText Then
                txtSend.Text = ""
            End If
            ' Normal send; the reply id comes from the visible reply preview's Tag, or is empty
            ' when there is none.
            Send("", replyid2, False)
            ChangeDraftMsgToLastRecentMessage(xArg)
            If xArg.isFiledrop Then
                xArg.isFiledrop = False
                ClearWaterText()
            End If
            If _replyControl IsNot Nothing Then
                HideReplyMessage(False)
            End If
            txtSend.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Keys are checked in priority order: one swallowed preset key, Ctrl tab shortcuts, Ctrl+Shift
    ''' shortcuts, Ctrl-only actions, paste blocking, '@' mention and chat command handling, then
    ''' plain keys and typing notifications. Any Return in these steps ends the handling of that
    ''' key.
    ''' </summary>
    Private Sub txtsend_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSend.KeyDown
        Try
            Dim keyPressTag As Boolean = False
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' _isPresetMsg swallows exactly one keystroke and is then reset.
            If _isPresetMsg Then
                _isPresetMsg = False
                e.SuppressKeyPress = True
                Return
            End If
            ' Shift is not checked here, so Ctrl+Shift with one of these letters also switches the
            ' main window tab.
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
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
                End Select
            End If
            If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.I Then
                EnableAIBOTMenu(True)
                e.SuppressKeyPress = True
                Return
            End If
            ' Choosing users with Ctrl+Shift+A works only in group chats.
            If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.A AndAlso Not e.Alt AndAlso xArg IsNot Nothing AndAlso xArg.IsGroupChat Then
                ChooseUsers()
                Return
            End If

            If e.Control AndAlso Not e.Alt AndAlso Not e.Shift Then
                Select Case e.KeyCode
                    Case Keys.S
                        ' With FILE_BLOCK set, Ctrl+S skips the screen clip and goes on to the
                        ' later checks instead of returning.
                        If FILE_BLOCK Then
                            Exit Select
                        End If
                        ScreenClipper(_sendKey.Bare, False)
                        Return
                    Case Keys.Tab
                        e.SuppressKeyPress = True
                        Return
                    Case Keys.G
                        If IsRemoteSharingRunning() Then Return
                        SendBuzzMessage()
                        e.SuppressKeyPress = True
                        Return
                    Case Keys.V
                        If DISALLOW_PASTE Then
                            e.SuppressKeyPress = True
                            Return
                        End If
                        ' Ctrl+V suppresses the native paste and uses PasteSend. There is no
                        ' Return, so the key still goes through the command and typing logic
                        ' below.
                        e.SuppressKeyPress = True
                        PasteSend()
                    Case Keys.C
                        ' Ctrl+C copies the selected chat messages in multi-select mode; otherwise
                        ' it copies the send-box selection. The key is not suppressed.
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

            If e.Shift Then
                Select Case e.KeyCode
                    Case Keys.Insert
                        If DISALLOW_PASTE Then
                            e.SuppressKeyPress = True
                            Return
                        End If
                End Select
            End If
            Dim msg As String = txtSend.Text
            ' Key chords that type '@' on some keyboard layouts (Shift+2 and Ctrl+Alt+Q). They and
            ' e.KeyData are converted to String the same way before comparing.
            Dim arrKeys() As String = New String() {CType(Keys.Shift Or Keys.D2, String), CType(Keys.Control Or Keys.Alt Or Keys.Q, String)}
            Dim aboveCall As Boolean = False

            ' Every check after this point needs the chat argument; the shortcuts above run even
            ' without one.
            If xArg Is Nothing Then Return
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Dim IsValidCallback As Boolean = IsValidAtCommand()

                If arrKeys.Contains(CType(e.KeyData, String)) Then
                    ' The text left of the caret decides whether '@' starts a mention. It must be
                    ' empty or end in a space or newline, so an '@' inside a word, as in an email
                    ' address, does not open the list.
                    Dim isSarrange As String = Microsoft.VisualBasic.Left(msg, txtSend.SelectionStart)
                    If String.IsNullOrEmpty(isSarrange) OrElse isSarrange.EndsWith(" ") OrElse isSarrange.EndsWith(ControlChars.NewLine) Then
                        aboveCall = True
                    End If
                End If
                ' Backspace over a trailing '@' ends the mention.
                If IsValidCallback AndAlso e.KeyCode = Keys.Back AndAlso msg.EndsWith("@") Then
                    IsValidCallback = False
                End If
                ' Space ends a mention unless the user list is open, where Space still belongs to
                ' the list.
                If aboveCall OrElse (IsValidCallback AndAlso (Not e.KeyCode = Keys.[Space] OrElse (lstUserArg.Visible AndAlso e.KeyCode = Keys.[Space]))) Then
                    keyPressTag = True
                    ' An empty box is replaced by "@", so the command check sees the mention
                    ' trigger that is being typed.
                    If String.IsNullOrEmpty(msg) Then
                        msg = "@"
                    End If
                End If
            End If
            ACTIVECHAT_KEY = xArg.Key ' Set active_Chat_Key
            If IsValidChatCommand() OrElse keyPressTag Then
                ' In command mode Ctrl+Enter goes straight to HandleAllowEnter. Plain Enter with
                ' no argument list open runs the command; if the command is not handled, the key
                ' falls through to the normal Enter handling below.
                If e.Control AndAlso e.KeyCode = Keys.[Return] AndAlso Not e.Alt Then
                    HandleAllowEnter(e, xArg, False)
                    Return
                ElseIf e.KeyCode = Keys.[Return] AndAlso Not lstUserArg.Visible AndAlso Not lstBooleanArg.Visible Then
                    Dim _tempSend As String = txtSend.Text
                    If CommandService.ProcessChatCommand(xArg.Key, _tempSend) Then
                        ' After a handled command the box is cleared, except when the command text
                        ' is "/e".
                        If Not _tempSend.Equals("/e") Then
                            txtSend.Text = String.Empty
                            xArg.SendBox = String.Empty
                        End If
                        _chatCommand = String.Empty
                        _iChatArgType = Nothing
                        _validCommand = False
                        e.SuppressKeyPress = True
                        Return
                    End If
                Else
                    Dim chatcommand As String = Nothing
                    Dim _argType() As ChatCommandArgs = Nothing
                    ' Argument types are reassigned only when the detected command changes, so
                    ' typing inside the same command keeps the current list state. KeyDownProcess
                    ' returning False suppresses the key.
                    If CommandService.IsValidCmd(xArg.Key, msg, keyPressTag, chatcommand, _argType) Then
                        _validCommand = True
                        If Not _chatCommand.Equals(chatcommand) Then
                            _chatCommand = chatcommand
                            _iChatArgType = Nothing
                            If _argType IsNot Nothing Then AssignChatArgType(_argType)
                        End If
                        If _iChatArgType IsNot Nothing AndAlso _iChatArgType.Count > 0 Then
                            If Not KeyDownProcess(e) Then
                                e.SuppressKeyPress = True
                            End If
                            Return
                        End If
                    End If
                End If
            End If
            ' Reaching this point means the key was not consumed as a command.
            _validCommand = False

            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.U
                        frmMain.ShowUserList()
                        Return
                    Case Keys.[Return]
                        HandleAllowEnter(e, xArg, False)
                        Return
                    Case Keys.NumPad6
                        SearchChat(True)
                        Return
                End Select
            ElseIf e.Shift Then
                Select Case e.KeyCode
                    Case Keys.[Return]
                        HandleAllowEnter(e, xArg, False)
                        Return
                End Select
            Else
                Select Case e.KeyCode
                    ' Escape closes, in order: the reply preview, then the edit in progress; with
                    ' neither open it closes the chat tab, after asking the page for the next tab
                    ' and applying ChangeDraftMsgToLastRecentMessage to that tab.
                    Case Keys.Escape
                        If _replyControl IsNot Nothing Then
                            HideReplyMessage(True)
                        ElseIf xArg._editmsgid.Equals("") Then
                            CHAT_KEY = webChat.Document.InvokeScript("getnexttab", New String() {xArg.Key})
                            Dim xArg2 As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(CHAT_KEY)
                            ChangeDraftMsgToLastRecentMessage(xArg2)
                            CloseChat(xArg, True)
                        Else
                            CancelEditMessage()
                        End If
                    Case Keys.Back
                        If Not _validCommand Then
                            If IsValidEndWithAtCommand() OrElse Not StringHelper.IsValidAtCommand(txtSend.Text) Then
                                HideChatCommandControls()
                            End If
                        End If
                    Case Keys.Delete
                        ' Delete clears the command controls only when the whole text is selected,
                        ' because only then is the box emptied.
                        If txtSend.SelectionLength = txtSend.Text.Length Then
                            HideChatCommandControls()
                        End If
                    Case Keys.[Return]
                        HandleAllowEnter(e, xArg, True)
                        e.SuppressKeyPress = True
                    Case Else
                        If e.KeyCode = Keys.[Space] Then
                            If e.KeyCode = Keys.[C] Then
                                CloseChat(xArg, False)
                            End If
                        End If

                        If e.KeyCode = Keys.Escape OrElse (e.Alt AndAlso e.KeyCode = Keys.Menu) Then
                            Return
                        End If
                        ' -1 counts as 0. A composing notification goes out only when the counter
                        ' is 0 or above 4, and sets it to 1. For example, a counter of 2 sends
                        ' nothing, but StartChatStateTimer is still called on every such key.
                        If _chatInterval = -1 Then
                            _chatInterval = 0
                        End If
                        If _chatInterval = 0 OrElse _chatInterval > 4 Then
                            _chatInterval = 1
                            SendChatNotification(xArg, OM.Packet.protocol.advanced.chatstates.Chatstate.composing)
                        End If
                        StartChatStateTimer()
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the clipboard's Unicode text after rewriting it, and writes the rewritten text back
    ''' to the clipboard. A local path goes through CopyLocalPath; other text goes through
    ''' ChangeLineFeed and is written back only when the result is non-empty. On an exception it
    ''' returns Nothing.
    ''' </summary>
    Private Function ConvertClipboardText() As String
        Try
            Dim ClipboardText As String = Clipboard.GetText(TextDataFormat.UnicodeText)
            If Pathing.IsLocalPath(ClipboardText) Then
                ClipboardText = Pathing.CopyLocalPath(ClipboardText)
                Clipboard.SetText(ClipboardText, TextDataFormat.UnicodeText)
                Return ClipboardText
            Else
                Dim text As String = ChangeLineFeed(ClipboardText)
                If Not String.IsNullOrEmpty(text) Then
                    Clipboard.SetText(text, TextDataFormat.UnicodeText)
                End If
                Return text
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Deletes the word behind the caret (Ctrl+Backspace). The match is limited to the text before
    ''' SelectionStart, and that range is treated as the whole input for the anchors. The pattern
    ''' takes the last run of word characters, any non-word characters after it, and a leading
    ''' non-word character when that is the first character of the range. For example, "hello world
    ''' " with the caret at 12 removes "world " and leaves the caret at 6. When nothing fits, an
    ''' empty match removes nothing.
    ''' </summary>
    Private Sub RemoveWord(ByVal box As TextBox)
        Try
            Dim SearchForWordExpression As Regex =
            New Regex("(^\W)?\w*\W*$", RegexOptions.Compiled)
            Dim match As Match =
          SearchForWordExpression.Match(box.Text, 0, box.SelectionStart)

            If match.Success Then
                box.Text = box.Text.Remove(match.Index, match.Length)
                box.SelectionStart = match.Index
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Channel name joined with "^": for group chats and rooms it is the chat key plus a unique id;
    ''' otherwise it is the own user id, the recipient id and a unique id. No Try is used, so a
    ''' missing chat argument raises to the caller.
    ''' </summary>
    Public Function GetUniqueChannelname() As String
        Dim XArg As ExtendsChatArgs = GetExtendsArg()
        Dim ChannelName As String
        If XArg.IsGroupChat OrElse XArg.IsChatRoom Then
            ChannelName = XArg.Key & "^" & GetUniqueAlphaNumericID()
        Else
            ChannelName = ExClient.Client().UserId & "^" & XArg.ToUser.UserId & "^" & GetUniqueAlphaNumericID()
        End If
        Return ChannelName
    End Function

    ''' <summary>
    ''' Subscribes six form handlers to the chat's RDVC events. Exceptions, including a Nothing
    ''' RDVC, are swallowed. AddHandler adds a handler again on each call, so this must be paired
    ''' one-to-one with RemoveRDVChandler, or events are handled more than once.
    ''' </summary>
    Public Sub ADDRDVChandler(ByVal xArg As ExtendsChatArgs)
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
    ''' Removes exactly the six handlers added by ADDRDVChandler; it does nothing when RDVC is
    ''' Nothing.
    ''' </summary>
    Private Sub RemoveRDVChandler(ByVal xArg As ExtendsChatArgs)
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
    ''' Acts only for voice tags "RE", "G" and "R". With no RDVC, only the icon is reset. Otherwise
    ''' call state, popup and tooltip are reset only when CheckUsersInChannel(True) returns False.
    ''' </summary>
    Public Sub CloseVoicechatinGC(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg.VoiceChatTag.Equals("RE") OrElse xArg.VoiceChatTag.Equals("G") OrElse xArg.VoiceChatTag.Equals("R") Then

                If xArg.RDVC Is Nothing Then
                    ChangeVoicechatImage(xArg, "", False, False)
                End If
                If xArg.RDVC IsNot Nothing Then
                    If Not xArg.RDVC.CheckUsersInChannel(True) Then
                        ChangeVoicechatImage(xArg, "", False, False)
                        xArg.RDVC.DeActivatePopup()
                        xArg.Iscallmsg = False
                        VOICECALL = False
                        ToolTip1.SetToolTip(picVoiceChat, ChangeLanguageForText("Voice Call"))
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets video call state without checking whether other users are still in the channel.
    ''' </summary>
    Public Sub CloseVideochatinGC(ByVal xArg As ExtendsChatArgs)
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
    ''' The event can be raised off the UI thread; BeginInvoke queues VoiceVideoTerminate on the
    ''' form's thread and returns without waiting.
    ''' </summary>
    Public Sub OnVoiceVideoTerminate()
        Try
            Me.BeginInvoke(New MethodInvoker(
                           Sub() VoiceVideoTerminate()))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Saves a draft for each open chat except group chats and "Announcement" chats. The active
    ''' tab's text is read from the live send box and the others from their stored SendBox; the text
    ''' is trimmed unless it is Nothing. Nothing is saved while IsValidChatCommand reports a command
    ''' in progress.
    ''' </summary>
    Private Sub SaveDraftMessageonClose()
        Try
            Dim xArg2 As ExtendsChatArgs
            Dim msg As String = ""
            Dim chats As BrowserChat() = BrowserChatCollection.GetChats()
            For Each ch As BrowserChat In chats
                xArg2 = ICHAT_TABS.GetExtendsArg(ch.Key)
                If xArg2 Is Nothing OrElse xArg2.IsGroupChat Then Continue For
                If IsActiveChatKey(xArg2) Then
                    msg = txtSend.Text ' Active Text
                Else
                    msg = xArg2.SendBox ' Inactive Text
                End If
                If msg IsNot Nothing Then msg = msg.Trim()
                If Not xArg2.IsGroupChat AndAlso Not xArg2.PluginName = "Announcement" AndAlso Not IsValidChatCommand() Then
                    OMDB.UpdateDraftMessage(UserID(xArg2.Key), msg, xArg2.Key, xArg2.IsChatRoom)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
