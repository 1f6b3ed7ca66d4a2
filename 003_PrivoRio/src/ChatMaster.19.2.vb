' Handles drag and drop onto a chat window, plus key handling for the send box and its
' chat-command helpers. DragEnter checks the drop and records in isfiledrop whether dragged HTML
' holds images; DragOver reads that flag, and DragDrop routes files, virtual mail attachments,
' HTML images and text to the send paths (SendDropFile, DropStringMessage). DisableDragControls
' turns the receive panel and splitter off while a drag is over the window and back on after a
' leave, a drop or an error. AssignChatArgType builds one handler per command argument position,
' and KeyDownProcess sends each key press to the handler for the argument under the caret.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web
Imports Microsoft.VisualBasic.PowerPacks
Imports OM.Common
Imports OM.Common.Func
Imports OM.Common.Winmod
Imports OM.Packet.protocol

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Sends one file to the current conversation, or to xChatArg when given. It does nothing when
    ''' FILE_BLOCK is set, when there is no conversation, or when ValidateAdminOnlyChat returns True
    ''' for a chat room.
    ''' </summary>
    Public Sub SendDropFile(ByVal theFile As String, Optional ByVal description As String = "", Optional ByVal xChatArg As ExtendsChatArgs = Nothing)
        Try
            If FILE_BLOCK Then Return
            Dim xArg As ExtendsChatArgs = If(xChatArg, GetExtendsArg())
            If xArg Is Nothing Then Return
            If xArg.IsChatRoom Then
                If ChatRoom.ValidateAdminOnlyChat(xArg) Then Return
            End If
            Dim sendTokey As OM.Packet.Jid = GetSendToKey(xArg)

            Dim sendToKeyTmp As OM.Packet.Jid
            ' Offline messages are addressed to the bare JID, which drops any resource part, so
            ' the transfer is not tied to one client session.
            If xArg.MessageType = OM.Packet.protocol.client.MessageType.Offline Then
                sendToKeyTmp = New OM.Packet.Jid(sendTokey.Bare)
            Else
                sendToKeyTmp = sendTokey
            End If
            ' Puts the file name into the recent-conversations grid as the last activity for this
            ' key before the transfer starts.
            frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, Path.GetFileName(theFile), xArg.IsGroupChat, xArg.IsChatRoom, True, False, ExClient.Client().Displayname, False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
            Dim ft As New OM.File.FileTransfer
            ft.Init(sendToKeyTmp, theFile, "", False, "", xArg.IsChatRoom, "", "", 1S, "", False, "", False, "", "", "", "", False, IsSecureChat(xArg), False, False, False, False, False, False, #1/1/1900#, "", "", description, False, "", False, xArg.IsRemoteServer, False, False, False, "", "", False, 0L)
            ' The transfer is passed to a FileWorker through its constructor, and no reference to
            ' the worker is kept here.
            Dim worker As New FileWorker(Me, xArg, ft, "", False, #1/1/1900#)
        Catch ex As Exception
            LogData("SendDropFile", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the receive panel and splitter to isEnable, so False disables them during a drag and
    ''' True restores them. Each setter runs only when the state changes. The send container is
    ''' always left enabled.
    ''' </summary>
    Public Sub DisableDragControls(ByVal xArg As ExtendsChatArgs, ByVal isEnable As Boolean)
        Try
            If pnlReceive.Enabled <> isEnable Then
                pnlReceive.Enabled = isEnable
            End If
            If SplitterEX1.Enabled <> isEnable Then
                SplitterEX1.Enabled = isEnable
            End If
            If Not pnlSendContainer.Enabled Then
                pnlSendContainer.Enabled = True
            End If
            ' Outside the default view, and when inactive chats are set to close, the auto-close
            ' timer is started again after each drag state change.
            If Not _defaultView Then
                If CLOSE_INACTIVE_CHAT Then
                    StartAutoCloseTimer(xArg)
                End If
            End If
        Catch ex As Exception
            LogData("DisableDragControls", ex)
        End Try
    End Sub

    ''' <summary>
    ''' In the default view, this hides or restores the floating popups of a running voice call or
    ''' remote desktop session as tabs change. If the tab being enabled belongs to the session, its
    ''' popup is deactivated; for any other tab, the session's popup is activated. Both steps
    ''' require the session's tag to equal "G".
    ''' </summary>
    Public Sub RDpopupTabbedView(ByVal xArg As ExtendsChatArgs, ByVal isEnable As Boolean)
        Try
            If _defaultView AndAlso VOICECALL Then
                If isEnable AndAlso xArg.Key.Equals(VOICECALL_KEY) Then

                    If xArg IsNot Nothing AndAlso xArg.RDVC.Voicechat AndAlso xArg.VoiceChatTag.Equals("G") Then

                        xArg.RDVC.DeActivatePopup()
                    End If
                Else
                    Dim xArg1 As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                    If xArg1 IsNot Nothing AndAlso xArg1.RDVC.Voicechat AndAlso xArg1.VoiceChatTag.Equals("G") Then
                        ' When voice call and remote desktop share a key and this side is the
                        ' remote desktop sender, the voice popup is shown with the remote desktop
                        ' flag set. When they use different keys, the remote desktop tab's own
                        ' popup is shown instead.
                        If REMOTEDESK AndAlso VOICECALL_KEY.Equals(REMOTEDESK_KEY) AndAlso xArg1.RD.Senderr Then
                            xArg1.RDVC.ActivatePopup(xArg1.MuteChatTag, False, True, REMOTEDESK, "")
                        ElseIf REMOTEDESK AndAlso Not VOICECALL_KEY.Equals(REMOTEDESK_KEY) Then
                            Dim xArg3 As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                            If xArg3.RD.Senderr Then
                                xArg3.RD.ActivatePopup(xArg3.MuteChatTag, False, True, REMOTEDESK, "")
                            End If
                        Else
                            xArg1.RDVC.ActivatePopup(xArg1.MuteChatTag, False, True, False, "")
                        End If

                    End If
                End If
            End If
            If _defaultView AndAlso REMOTEDESK Then
                If isEnable AndAlso xArg.Key.Equals(REMOTEDESK_KEY) Then
                    If xArg IsNot Nothing AndAlso xArg.RD.RemoteDesktop AndAlso xArg.RD.Senderr AndAlso xArg.remotedesktopTag.Equals("G") AndAlso Not VIDEOCALL AndAlso Not VOICECALL_KEY.Equals(REMOTEDESK_KEY) Then
                        xArg.RD.DeActivatePopup()
                    End If
                Else
                    Dim xArg2 As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                    If xArg2 IsNot Nothing AndAlso xArg2.RD.RemoteDesktop AndAlso xArg2.RD.Senderr AndAlso xArg2.remotedesktopTag.Equals("G") Then
                        ' A remote desktop session whose key is also the call key shows its popup
                        ' through the video or voice call object, so only one popup appears for
                        ' the combined session.
                        If VIDEOCALL AndAlso xArg2.Key.Equals(VOICECALL_KEY) Then
                            xArg2.RDV.ActivatePopup(xArg2.MuteChatTag, VIDEOCALL, False, True, "")
                        ElseIf VOICECALL AndAlso xArg2.Key.Equals(VOICECALL_KEY) Then
                            xArg2.RDVC.ActivatePopup(xArg2.MuteChatTag, False, VOICECALL, True, "")
                        Else
                            xArg2.RD.ActivatePopup(xArg2.MuteChatTag, False, False, True, "")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            LogData("RDpopupTabbedView", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Picks the cursor effect from the offered formats. Real and virtual files get Copy. HTML gets
    ''' Move only if DragEnter found images in it (isfiledrop); otherwise it gets None.
    ''' </summary>
    Private Sub ChatMaster_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
        Try
            ActiveChatHelper.ClearActiveKey()
            ' "FileGroupDescriptor" is the Windows shell format for virtual files, such as
            ' attachments dragged from a mail client, that have no path on disk.
            If e.Data.GetDataPresent("FileGroupDescriptor") Then
                e.Effect = DragDropEffects.Copy
            ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effect = DragDropEffects.Copy
            ElseIf e.Data.GetDataPresent(DataFormats.Html) Then

                If Not isfiledrop Then
                    e.Effect = DragDropEffects.None
                Else
                    e.Effect = DragDropEffects.Move
                End If
            Else
                e.Effect = DragDropEffects.Move
            End If
            ' The tab container is told about the drag as well, so it can react to the drag over
            ' this chat's key.
            ICHAT_TABS.EnableDragOver(_sendKey.Bare, e)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Leaving the window without dropping re-enables the controls disabled in DragEnter and puts
    ''' the caret back in the send box.
    ''' </summary>
    Private Sub ChatMaster_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DragLeave
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            DisableDragControls(xArg, True)
            CreateAndShowCaret()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds whoever was dropped from the user list to this chat's group chat. The first
    ''' TEXT_SEPARATOR field is the dragged name. Everyone still selected in the user list is then
    ''' invited too, and the selection and drag marker are cleared.
    ''' </summary>
    Private Sub AdduserToGroupChat(user As String)
        Try
            Dim user1 As String() = user.Split(modcommon.TEXT_SEPARATOR)
            Dim _groupuser As OM.Packet.Jid = Nothing
            Dim groupChatForm As ChatMaster
            If ICHAT_TABS.IsGroupChatFormExsits(Me._sendKey.Bare) Then
                groupChatForm = ICHAT_TABS.GetGroupChatForm(Me._sendKey.Bare)
            End If
            ' Without an open group chat form for this key there is nothing to invite into. Chat
            ' rooms are also skipped.
            If groupChatForm Is Nothing Then Return
            Dim groupArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(groupChatForm, Me._sendKey.Bare)
            If groupArg.IsChatRoom Then Return

            Dim _user As LUser = UserCollection.GetUserByName(user1(0))
            ' A name without " (" is treated as a user, and so is any name that matches a known
            ' user exactly. Anything else containing " (" is treated as a contact group and
            ' invited as a whole through ConvertToGroupName.
            If Not user1(0).Contains(" (") OrElse _user IsNot Nothing Then
                _groupuser = GetUserKey(user1(0).ToString)
                If _groupuser IsNot Nothing Then
                    ExtendsGroupChat.InviteUser(groupChatForm, groupArg, _groupuser, False)
                End If
            Else
                ExtendsGroupChat.InviteGroup(groupChatForm, groupArg, ConvertToGroupName(user1(0).ToString))
            End If

            For Each selectedUser As Object In frmUsers.GetcontrolSelectionUsers()
                ExtendsGroupChat.InviteUser(groupChatForm, groupArg, selectedUser, False)
            Next
            frmUsers.ClearSelectedUsers()
            USER_GRIDVIEW_DRAG_OVER = String.Empty
            DisableDragControls(groupArg, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on drop. Formats are tested in a fixed order (file paths, virtual files, HTML, plain
    ''' text, then the fallback SendOutlookFile), so a drop offering several formats takes only the
    ''' first match.
    ''' </summary>
    Private Sub ChatMaster_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Try

            ActiveChatHelper.ClearActiveKey()
            ' If the drag started on another chat's tab and ends within 34 pixels of the top of
            ' the receive panel, the web view is asked to switch to that tab. FILECHAT_KEY is
            ' cleared either way so it cannot affect a later drop.
            If Not FILECHAT_KEY.Equals("") AndAlso Not FILECHAT_KEY.Equals(Me._sendKey.Bare) Then
                If Me.pnlReceive.PointToClient(Cursor.Position).Y < 34 Then
                    Me.webChat.Document.InvokeScript("selectchattab", New String() {FILECHAT_KEY})
                End If
                FILECHAT_KEY = ""
            End If


            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' Plugin conversations accept no drops. They return before any handling or any
            ' re-enabling of controls.
            If xArg.IsPlugin Then
                Return
            End If
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim files As String() = e.Data.GetData(DataFormats.FileDrop)
                SendDropFiles(files)
            ElseIf e.Data.GetDataPresent("FileGroupDescriptor") Then
                Dim outlook As New OM.DragDrop.OutlookDataObject(e.Data)

                Dim FileGroupDescriptor = CType(outlook.GetData("FileGroupDescriptor"), String())
                Dim FileContents() = CType(outlook.GetData("FileContents"), MemoryStream())
                ' Each virtual file's bytes are written to TEMP_PATH under the descriptor's file
                ' name, replacing any file already there, and the copy is then sent like a normal
                ' dropped file. The descriptor and content arrays are matched by index.
                For i As Integer = 0 To FileGroupDescriptor.Length - 1
                    Dim name As String = Path.GetFileName(FileGroupDescriptor(i))
                    Dim ms As MemoryStream = FileContents(i)
                    Dim fs As FileStream = System.IO.File.Create(TEMP_PATH & "\" & name)
                    ms.WriteTo(fs)
                    fs.Close()
                    If Not FileGroupDescriptor(i).ToString.Equals("") Then
                        SendDropFile(TEMP_PATH & "\" & name)
                    End If
                Next
            ElseIf e.Data.GetDataPresent(DataFormats.Html) Then
                Dim data As String = e.Data.GetData(DataFormats.Html, True)
                ' The clipboard HTML format begins with a header block, so the markup is taken
                ' from the first <html> tag onward. A result of 0 or -1 skips the drop.
                Dim pos As Integer = data.ToString().IndexOf("<html>", StringComparison.InvariantCultureIgnoreCase)
                If pos > 0 Then

                    FILEDRAG_PATH = DD_GetHtmlImages(data.ToString.Substring(pos))
                    If Not FILEDRAG_PATH.Equals("") Then
                        WaitFileWithCaptionAndSend(FILEDRAG_PATH, "101", "", #1/1/1900#)
                    End If
                End If
            ElseIf e.Data.GetDataPresent(DataFormats.StringFormat) Then
                Dim dragText As String = CStr(e.Data.GetData(DataFormats.StringFormat))
                Me.DropStringMessage(xArg, dragText)
            Else
                SendOutlookFile(e)
            End If
            ' Controls are re-enabled here only if this window is active. The catch block below
            ' re-enables them unconditionally so an error cannot leave the window locked.
            If WinMod.IsActiveWindow(Me.Handle) Then
                DisableDragControls(xArg, True)
            End If
            ICHAT_TABS.EnableDragDrop(CHAT_KEY)
            CreateAndShowCaret()
        Catch ex As Exception
            LogData(ex)
            DisableDragControls(GetExtendsArg(), True)
        End Try
    End Sub

    ''' <summary>
    ''' Checks an incoming drag before DragOver runs. A group chat with one member or fewer refuses
    ''' the drop and keeps its controls enabled.
    ''' </summary>
    Private Sub ChatMaster_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        Try
            ActiveChatHelper.ClearActiveKey()
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg.IsGroupChat Then
                Dim _ichat As ChatMaster = ICHAT_TABS.GetGroupChatForm(xArg.Key)
                Dim count As Integer = ICHAT_TABS.GetGroupUserCount(_ichat, xArg)
                If count <= 1 Then
                    e.Effect = DragDropEffects.None
                    DisableDragControls(xArg, True)
                    Return
                End If
            End If
            If e.Data.GetDataPresent(DataFormats.Html) Then
                e.Effect = DragDropEffects.Move
                Dim data As String = e.Data.GetData(DataFormats.Html, True)
                ' isfiledrop is reset for every new drag and becomes True only when the HTML has
                ' an <html> tag past position 0 and GetHtmlImages reports images. DragOver reads
                ' this flag afterwards.
                isfiledrop = False
                Dim pos As Integer = data.ToString().IndexOf("<html>", StringComparison.InvariantCultureIgnoreCase)
                If pos > 0 Then
                    isfiledrop = True
                    Dim html As String = data.ToString.Substring(pos)
                    isfiledrop = GetHtmlImages(html)
                End If
            End If
            ' Any drag that gets past the group check ends here with the effect set to Copy, and
            ' the receive panel and splitter are disabled until the drag leaves or drops.
            e.Effect = DragDropEffects.Copy
            DisableDragControls(xArg, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles dropped plain text. It first resolves any file drag still pending from another chat
    ''' window, then sends the text to a drive-file share, a group invitation, or the creation of a
    ''' new group chat.
    ''' </summary>
    Private Sub DropStringMessage(ByVal xArg As ExtendsChatArgs, ByVal dragText As String)
        Dim _ichat As ChatMaster
        Try
            ' A pending FILEDRAG_PATH from a different chat (CHATDRAG) is sent into this chat, and
            ' the source chat's drag controls are re-enabled. In every other case both markers are
            ' cleared and this chat's controls are re-enabled.
            If Not modcommon.FILEDRAG_PATH.Equals("") AndAlso Not modcommon.CHATDRAG.Equals(Me._sendKey.Bare) Then
                SendDropFile(Modcommon.FILEDRAG_PATH)
                FILEDRAG_PATH = String.Empty
                If modcommon.ICHAT_TABS.IsChatFormExsits(CHATDRAG) Then
                    _ichat = ICHAT_TABS.GetChatForm(CHATDRAG)
                End If
                If _ichat IsNot Nothing Then
                    Dim dragArg As ExtendsChatArgs = modcommon.ICHAT_TABS.GetExtendsArg(_ichat, CHATDRAG)
                    _ichat.DisableDragControls(dragArg, True)
                End If
                CHATDRAG = String.Empty
            Else
                FILEDRAG_PATH = String.Empty
                CHATDRAG = String.Empty
                DisableDragControls(xArg, True)
            End If

            Dim stringmsg As String = dragText
            ' Text starting with "DRIVEFILE" marks a dragged drive item. Text in a real group chat
            ' adds users. Text anywhere else, including single chats on a remote server, starts a
            ' new group chat with the dropped entry.
            If stringmsg.StartsWith("DRIVEFILE") Then
                DragDriveFileToChatWindow(stringmsg)
            ElseIf xArg.IsGroupChat AndAlso Not xArg.IsRSSingleChat Then
                AdduserToGroupChat(dragText)
            Else
                CreateGroupChatByDragDrop(xArg, dragText)
            End If
            SetSendFocus(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Overload that checks for the default "/" command prefix.
    ''' </summary>
    Private Function IsValidChatCommand() As Boolean
        Return IsValidChatCommand("/")
    End Function

    ''' <summary>
    ''' True only when the trimmed send text is not empty and starts with cmd. For example, "
    ''' /remind x" matches "/remind" because leading spaces are trimmed first.
    ''' </summary>
    Private Function IsValidChatCommand(cmd As String) As Boolean
        If txtSend.Text.Trim.Equals("") Then Return False
        Return txtSend.Text.Trim().StartsWith(cmd)
    End Function

    Private Function IsValidAtCommand() As Boolean
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat Then Return False
        If txtSend.Text.Trim.Equals("") Then Return False
        Dim msg As String = Strings.Left(txtSend.Text, txtSend.SelectionStart)
        Return StringHelper.IsValidEndWithAtCommand(msg) OrElse StringHelper.IsValidAtCommand(msg)
    End Function

    Private Function IsValidEndWithAtCommand() As Boolean
        If txtSend.Text.Trim.Equals("") Then Return False
        Return StringHelper.IsValidEndWithAtCommand(Strings.Left(txtSend.Text, txtSend.SelectionStart))
    End Function

    ''' <summary>
    ''' Paints every part of the cell except its foreground text, then draws an icon and text
    ''' itself. Handled stops the grid from painting over the result.
    ''' </summary>
    Private Sub lstUserArg_CellPainting(sender As System.Object, e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles lstUserArg.CellPainting
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
        Me.RenderCellText(e, Me.lstUserArg)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Draws the row's image from column 0 as a 24x24 icon, 2 px in and 6 px down. The cell text
    ''' starts 30 px in, which clears the icon, and 9 px down. The font is created per paint and
    ''' released by the Using block.
    ''' </summary>
    Private Sub RenderCellText(e As System.Windows.Forms.DataGridViewCellPaintingEventArgs, dgv As System.Windows.Forms.DataGridView)
        Try
            Dim len As Integer = e.FormattedValue.ToString().Length
            Dim pTextLocation As New Point(e.CellBounds.X + 30, e.CellBounds.Y + 9)
            Using ft As New Font("Segoe UI", 10, FontStyle.Regular)
            Dim img As Image = CType(dgv.Item(0, e.RowIndex), PlainTextAndImageCell).Image
            e.Graphics.DrawImage(img, e.CellBounds.X + 2, e.CellBounds.Y + 6, 24, 24)
            Dim isSelected As Boolean = dgv.Item(e.ColumnIndex, e.RowIndex).Selected
            Dim Text As String = dgv.Item(e.ColumnIndex, e.RowIndex).Value.ToString()
            TextRenderer.DrawText(e.Graphics, Text, ft, pTextLocation, Color.Black)
            End Using

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one argument handler per position of the chosen command, so _iChatArgType(n) matches
    ''' argLit(n). Flag and unknown types leave that slot Nothing, and KeyDownProcess checks for
    ''' this before it uses a slot.
    ''' </summary>
    Private Sub AssignChatArgType(ByVal argLit As OM.ChatCommands.ChatCommandArgs())
        Try
            _iChatArgType = New IChatCommandArgType(argLit.Length - 1) {}
            For argIndex As Integer = 0 To argLit.Count - 1
                Dim argument As OM.ChatCommands.ChatCommandArgs = argLit(argIndex)

                Select Case argument.Type
                    Case OM.ChatCommands.ChatCommandArgsType.Flag
                        Continue For
                    Case OM.ChatCommands.ChatCommandArgsType.List
                        ' List arguments use the user grid and fill it through
                        ' LoadShortCutCommandUsersBySearch as the user types. String arguments
                        ' show their name in the tooltip box.
                        Dim listbox__1 = New ChatCommandListBoxArgType(Me.txtSend, Me.lstUserArg, CShort(argIndex), True, False)
                        listbox__1.SearchCallback = AddressOf LoadShortCutCommandUsersBySearch
                        _iChatArgType(argIndex) = listbox__1
                    Case OM.ChatCommands.ChatCommandArgsType.String
                        _iChatArgType(argIndex) = New ChatCommandStringArgType(Me.txtSend, Me.txtCmdArgTooltip, argument.Name, CShort(argIndex))
                    Case Else
                        Continue For
                End Select
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the key is already handled, and otherwise passes it to the argument
    ''' handler under the caret. If an exception is logged, the function ends without a Return and
    ''' yields False.
    ''' </summary>
    Private Function KeyDownProcess(ByVal e As System.Windows.Forms.KeyEventArgs) As Boolean
        Try
            Dim chatcmd As String = "/c"
            Dim currentTextBeforeCurPosition As String = ChatCommandStringHelper.BeforeCurPosition(Me.txtSend.Text, ChatCommandStringHelper.GetCurPosition(Me.txtSend))
            Dim isattextboxcmd As Boolean = False
            ' Shift+2 and Ctrl+Alt+Q are compared as strings of their combined Keys values. Either
            ' one, or a valid @ mention before the caret, switches to mention mode.
            Dim sendKeys As String() = {CStr(Keys.Shift Or Keys.D2), CStr(Keys.Control Or Keys.Alt Or Keys.Q)}

            If Not String.IsNullOrEmpty(currentTextBeforeCurPosition) Then
                Dim cmdkey As Char = currentTextBeforeCurPosition(0)
                If sendKeys.Contains(CStr(e.KeyData)) OrElse IsValidAtCommand() Then
                    isattextboxcmd = True
                End If

                If isattextboxcmd Then

                    chatcmd = "@"
                Else
                    If currentTextBeforeCurPosition.StartsWith("/ack") Then
                        chatcmd = "/ack"
                    ElseIf currentTextBeforeCurPosition.StartsWith("/remind") Then
                        chatcmd = "/remind"
                    ElseIf currentTextBeforeCurPosition.StartsWith("/task") Then
                        chatcmd = "/task"
                    End If
                End If

            End If

            ' Removes the command prefix before splitting into arguments. With "/remind tom" the
            ' prefix "/remind" (7 characters) leaves " tom". In mention mode "@bob" leaves "bob".
            ' Any text not longer than its prefix leaves nothing.
            If Not String.IsNullOrEmpty(currentTextBeforeCurPosition) AndAlso currentTextBeforeCurPosition.Length > chatcmd.Length Then
                currentTextBeforeCurPosition = currentTextBeforeCurPosition.Substring(chatcmd.Length)
            Else
                currentTextBeforeCurPosition = String.Empty
            End If
            Dim args As String() = Nothing
            Dim ChatArgsIndex As Int16 = 0
            If Not String.IsNullOrEmpty(currentTextBeforeCurPosition) Then
                args = ChatCommandFunc.ConvertToArray(currentTextBeforeCurPosition)
                If args IsNot Nothing AndAlso args.Length > 0 Then
                    ' The caret's argument index is the last parsed position. For example, if
                    ' ConvertToArray returns two items the index is 1, and Space moves it to 2
                    ' when no list box is showing, or when a list is showing and the text already
                    ' ends in a space.
                    ChatArgsIndex = CShort(args.Length - 1)
                    Dim countQt As Integer = Split(currentTextBeforeCurPosition, """").Count Mod 2
                    Select Case e.KeyCode
                        Case Keys.Space
                            If (Not Me.lstUserArg.Visible AndAlso Not Me.lstBooleanArg.Visible) Then
                                ChatArgsIndex += 1S
                            ElseIf currentTextBeforeCurPosition.EndsWith(" ") Then
                                ChatArgsIndex += 1S
                            End If

                    End Select
                End If
            End If
            Select Case e.KeyCode
                ' Navigation and modifier keys are reported as handled and never reach the
                ' argument handlers.
                Case Keys.ShiftKey, Keys.PageUp, Keys.PageDown, Keys.End, Keys.Home, Keys.Print, Keys.Insert
                    Return True

                Case Keys.Delete
                    ' Deleting with the whole text selected clears the command, so its helper
                    ' controls are hidden.
                    If Me.txtSend.SelectionLength = Me.txtSend.Text.Length Then
                        HideChatCommandControls()
                    End If
                    Return True

                Case Else
                    If ChatArgsIndex < 0 Then ChatArgsIndex = 0
                    ' Mentions always use the handler in slot 0, wherever the caret is.
                    If isattextboxcmd Then ChatArgsIndex = 0
                    If (ChatArgsIndex < Me._iChatArgType.Length OrElse ChatArgsIndex < Me._iChatArgType.Length AndAlso isattextboxcmd) AndAlso Me._iChatArgType(ChatArgsIndex) IsNot Nothing Then
                        Me.HideListBoxes(Me._iChatArgType(ChatArgsIndex))
                        Dim processed As Boolean = Me._iChatArgType(ChatArgsIndex).TextBoxKeyDown(e)
                        If Not processed Then
                            If isattextboxcmd Then
                                If ChatArgsIndex = 0 Then
                                    Select Case e.KeyCode
                                        Case Keys.Tab
                                            ' In mention mode, a Tab that the first handler did
                                            ' not consume is passed on to the next slot when one
                                            ' exists.
                                            If ChatArgsIndex + 1 < Me._iChatArgType.Length AndAlso Me._iChatArgType(ChatArgsIndex + 1) IsNot Nothing Then
                                                ChatArgsIndex += 1S
                                                Me._iChatArgType(ChatArgsIndex).TextBoxKeyDown(e)
                                            End If
                                        Case Keys.Enter
                                            ' A command accepted by CommandService clears the box
                                            ' and resets the command state, so the next key press
                                            ' starts fresh.
                                            If OM.ChatCommands.CommandService.ProcessChatCommand(Me.GetExtendsArg().Key, Me.txtSend.Text) Then
                                                e.SuppressKeyPress = True
                                                Me.txtSend.Text = String.Empty
                                                Me._chatCommand = String.Empty
                                                Me._iChatArgType = Nothing
                                                Me._validCommand = False

                                            End If
                                    End Select
                                End If
                            End If
                        End If
                        Return processed
                    End If
                    ' No handler exists for the caret's position, so the command helpers are
                    ' hidden and the key counts as handled.
                    HideChatCommandControls()
                    Return True
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub HideChatCommandControls()
        Try
            If lstUserArg.Visible Then
                Me.lstUserArg.Hide()
            End If
            If lstBooleanArg.Visible Then
                Me.lstBooleanArg.Hide()
            End If
            If Me.txtCmdArgTooltip.Visible Then
                Me.txtCmdArgTooltip.Hide()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps only the helper control that matches the active handler visible. A string argument
    ''' hides every list. A list argument hides the other list box, chosen by comparing the
    ''' control's Name with lstUserArg.
    ''' </summary>
    Private Sub HideListBoxes(ByVal iChatArgType As IChatCommandArgType)
        Try
            If iChatArgType.[GetType]().Equals(GetType(ChatCommandStringArgType)) Then
                Me.HideChatCommandControls()
            ElseIf iChatArgType.[GetType]().Equals(GetType(ChatCommandListBoxArgType)) Then
                If DirectCast(iChatArgType, ChatCommandListBoxArgType).dgvAutoComplete.Name.Equals(Me.lstUserArg.Name) Then
                    If Me.lstBooleanArg.Visible Then
                        Me.lstBooleanArg.Hide()
                    End If
                Else
                    If Me.lstUserArg.Visible Then
                        Me.lstUserArg.Hide()
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtsend_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSend.KeyUp
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Return
            ' Emptying the box with Delete or Backspace in a one-to-one chat clears the saved
            ' draft in the database and restores the recent list entry to the last real message.
            If (e.KeyCode = Keys.Delete Or e.KeyCode = Keys.Back) AndAlso Me.txtSend.TextLength = 0 AndAlso Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat Then
                Modcommon.OMDB.UpdateDraftMessage(Modcommon.UserID(xArg.Key), "", xArg.Key, xArg.IsChatRoom)
                ChangeDraftMsgToLastRecentMessage(xArg)
            End If
            If e.Control AndAlso e.KeyCode = Keys.Tab AndAlso Not e.Alt Then
                e.SuppressKeyPress = True
                Return
            End If
            ' Up on an empty box recalls the last message for editing, but only when editing is
            ' enabled and no edit is already in progress.
            If e.KeyCode = Keys.Up AndAlso Modcommon.ENABLED_EDIT_DELETE_MESSAGES AndAlso xArg._editmsgid.Equals("") AndAlso Me.txtSend.Text.Equals("") Then
                SystemCommands.EditLastMessage(xArg, Nothing)
            End If
            ' While a valid command is being typed, none of the menu, send or edit-cancel handling
            ' below runs.
            If Me._validCommand AndAlso IsValidChatCommand(Me._chatCommand) Then
            Else
                ShowHideMenu()
                ' Alt+Enter sends the message and then closes the chat.
                If e.Alt AndAlso e.KeyCode = Keys.Enter AndAlso Not Me.txtSend.Text.Equals("") Then
                    SendChatMessage(xArg)
                    CloseChat(xArg, False)
                    Me.txtSend.Invalidate()
                End If
                ' Clearing the box during an edit cancels the edit.
                If Not xArg._editmsgid.Equals("") AndAlso Me.txtSend.Text.Trim().Equals("") Then
                    CancelEditMessage()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a newline when ALLOW_ENTER equals keyenter and sends the message when they differ,
    ''' so the setting swaps which key sends. The caret moves past the two inserted characters (a
    ''' caret at 5 ends at 7), and the key press is always suppressed.
    ''' </summary>
    Public Sub HandleAllowEnter(ByVal e As KeyEventArgs, ByVal xArg As ExtendsChatArgs, ByVal keyenter As Boolean)
        Try
            If (ALLOW_ENTER AndAlso keyenter = True) OrElse (Not ALLOW_ENTER AndAlso keyenter = False) Then
                Dim selop As Integer = txtSend.SelectionStart
                txtSend.Text = txtSend.Text.Insert(selop, vbNewLine)
                txtSend.SelectionStart = selop + (vbNewLine).Length
            Else
                SendChatMessage(xArg)
            End If
            e.SuppressKeyPress = True
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sends a synthetic Space to the send box's KeyDown handler, so a double-click on a list entry
    ''' follows the same path as pressing Space.
    ''' </summary>
    Private Sub lstUserArg_DoubleClick(sender As System.Object, e As System.EventArgs) Handles lstUserArg.DoubleClick
        Me.txtsend_KeyDown(txtSend, New KeyEventArgs(Keys.Space))
    End Sub
    ''' <summary>
    ''' Restores text typed earlier for this conversation, puts the caret at the end, and clears the
    ''' stored copy so it is restored only once.
    ''' </summary>
    Private Sub AssignTypedMessage(ByVal xArg As ExtendsChatArgs)
        Try
            If Not String.IsNullOrEmpty(xArg._typingMessage) Then
                Me.txtSend.Text = xArg._typingMessage
                Me.txtSend.SelectionStart = Me.txtSend.Text.Length
                xArg._typingMessage = ""
            End If
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub
End Class
