' Handles drag-and-drop into a chat window and the keyboard side of slash and @ commands typed in
' txtSend. DragEnter and DragOver choose the drag effect and grey out the receive panel through
' DisableDragControls. DragDrop is also reached from the chat area's FileDrop event; it routes the
' payload by format to file sending, HTML image extraction or text handling, then restores the
' controls. Dropped text can forward a file pending in the shared FILEDRAG_PATH and CHATDRAG
' values, invite users to a group, or open a new group chat. KeyDownProcess reads the text before
' the caret to pick a handler from _iChatArgType, which AssignChatArgType must fill first.
Imports OM.Common
Imports OM.Packet.protocol.server
Imports OM.Packet.protocol.client
Imports System.Web.HttpUtility
Imports System.IO
Imports Microsoft.VisualBasic.PowerPacks
Imports System.ComponentModel
Imports System.Windows.Forms
Imports OM.HtmlEditor
Imports OM.Packet
Imports OM.DragDrop
Imports OM.File
Imports OM.OMDB.Common
Imports OM.ChatCommands
Imports OM.Common.MsgType

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Sends one local file to the current chat, or to xChatArg when one is given. Nothing is sent
    ''' when FILE_BLOCK is set, when no chat args are found, or when an admin-only room check
    ''' refuses. Errors are logged and not raised to the caller.
    ''' </summary>
    Public Sub SendDropFile(ByVal theFile As String, Optional description As String = "", Optional xChatArg As ExtendsChatArgs = Nothing)
        Try
            If FILE_BLOCK Then Return
            Dim xArg As ExtendsChatArgs = If(xChatArg Is Nothing, Me.GetExtendsArg, xChatArg)
            If xArg Is Nothing Then
                Exit Sub
            ElseIf xArg.IsChatRoom Then
                ' A True result from ValidateAdminOnlyChat ends the method, so nothing is recorded
                ' in the recent tab and no transfer is created.
                If ChatRoom.ValidateAdminOnlyChat(xArg) Then Return
            End If
            Dim sendToKey As Jid = Me.GetSendToKey(xArg) ' updated 1.0.1.28
            Dim toKey As Jid

            ' Group chats address the bare address with the resource part dropped; other message
            ' types keep the full key.
            If xArg.MessageType = protocol.client.MessageType.GROUPCHAT Then
                toKey = New Jid(sendToKey.Bare)
            Else
                toKey = sendToKey
            End If
            ' Runs before the transfer is built, so the recent-tab grid already shows the file
            ' name even if FileTransfer setup throws later.
            frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, Path.GetFileName(theFile), xArg.IsGroupChat, xArg.IsChatRoom, True, False, ExClient.Client.Displayname, False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
            Dim ftd As New OM.File.FileTransfer
            ' Only the target, path, chat-room flag, secure-chat flag, description and
            ' remote-server flag come from this call; the other arguments are fixed values for a
            ' plain outgoing file.
            ftd.Init(toKey, theFile, "", False, "", xArg.IsChatRoom, "", "", 1, "", False, "", False, "", "", "", "", False, Me.IsSecureChat(xArg), False, False, False, False, False, False, #1/1/1900#, "", "", description, False, "", False, xArg.IsRemoteServer, False, False, False, "", "", False, 0L)
            ' The worker gets this form, the chat args and the prepared transfer; the local
            ' reference is not used again.
            Dim so As New FileWorker(Me, xArg, ftd, "", False, #1/1/1900#)

        Catch ex As Exception
            Func.LogData("SendDropFile", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the receive panel and splitter to isEnable (False while a drag hovers, True once it
    ''' ends) and always turns the send container back on. Each Enabled is written only when it
    ''' differs. Outside the default view, with CLOSE_INACTIVE_CHAT on, the auto-close timer is
    ''' started for xArg.
    ''' </summary>
    Public Sub DisableDragControls(xArg As ExtendsChatArgs, ByVal isEnable As Boolean)
        Try
            If pnlReceive.Enabled <> isEnable Then pnlReceive.Enabled = isEnable
            If SplitterEX1.Enabled <> isEnable Then SplitterEX1.Enabled = isEnable
            If Not pnlSendContainer.Enabled Then pnlSendContainer.Enabled = True

            If Not _defaultView Then
                If CLOSE_INACTIVE_CHAT Then
                    StartAutoCloseTimer(xArg)
                End If
            End If


        Catch ex As Exception
            Func.LogData("DisableDragControls", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works only in the default view. For an active voice call and an active remote-desk session
    ''' it deactivates the popup when the tab being enabled is the session's own tab. Otherwise it
    ''' activates the popup on the tab found by VOICECALL_KEY or REMOTEDESK_KEY. Each case applies
    ''' only when the session's tag equals "G".
    ''' </summary>
    Public Sub RDpopupTabbedView(xArg As ExtendsChatArgs, ByVal isEnable As Boolean)
        Try
            If _defaultView AndAlso VOICECALL Then
                If isEnable AndAlso xArg.Key.Equals(VOICECALL_KEY) Then
                    If Not xArg Is Nothing AndAlso xArg.RDVC.Voicechat AndAlso xArg.VoiceChatTag.Equals("G") Then
                        xArg.RDVC.DeActivatePopup()
                    End If
                Else
                    Dim vcArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                    If Not vcArg Is Nothing AndAlso vcArg.RDVC.Voicechat AndAlso vcArg.VoiceChatTag.Equals("G") Then
                        ' Three cases. When voice and remote desk share one key and RD.Senderr is
                        ' True, the voice popup opens with the REMOTEDESK flag. When they are on
                        ' different keys, the remote-desk tab's own popup opens. Otherwise a voice
                        ' popup opens with that flag False.
                        If REMOTEDESK AndAlso VOICECALL_KEY.Equals(REMOTEDESK_KEY) AndAlso vcArg.RD.Senderr Then
                            vcArg.RDVC.ActivatePopup(vcArg.MuteChatTag, False, True, REMOTEDESK, "")
                        ElseIf REMOTEDESK AndAlso Not VOICECALL_KEY.Equals(REMOTEDESK_KEY) Then
                            Dim rdArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                            If rdArg.RD.Senderr Then
                                rdArg.RD.ActivatePopup(rdArg.MuteChatTag, False, True, REMOTEDESK, "")
                            End If
                        Else
                            vcArg.RDVC.ActivatePopup(vcArg.MuteChatTag, False, True, False, "")
                        End If
                    End If
                End If
            End If

            If _defaultView AndAlso REMOTEDESK Then
                If isEnable AndAlso xArg.Key.Equals(REMOTEDESK_KEY) Then
                    ' Deactivated only when VIDEOCALL is False and the voice call sits on a
                    ' different key from the remote desk.
                    If Not xArg Is Nothing AndAlso xArg.RD.RemoteDesktop AndAlso xArg.RD.Senderr AndAlso xArg.remotedesktopTag.Equals("G") AndAlso Not VIDEOCALL AndAlso Not VOICECALL_KEY.Equals(REMOTEDESK_KEY) Then
                        xArg.RD.DeActivatePopup()
                    End If
                Else
                    Dim rdArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                    If Not rdArg Is Nothing AndAlso rdArg.RD.RemoteDesktop AndAlso rdArg.RD.Senderr AndAlso rdArg.remotedesktopTag.Equals("G") Then
                        ' Picks the popup for the remote-desk tab: the video one when VIDEOCALL is
                        ' on and that tab also holds the voice key, the voice one when only
                        ' VOICECALL applies, else the remote-desk one. The fourth argument is True
                        ' in each.
                        If VIDEOCALL AndAlso rdArg.Key.Equals(VOICECALL_KEY) Then
                            rdArg.RDV.ActivatePopup(rdArg.MuteChatTag, VIDEOCALL, False, True, "")
                        ElseIf VOICECALL AndAlso rdArg.Key.Equals(VOICECALL_KEY) Then
                            rdArg.RDVC.ActivatePopup(rdArg.MuteChatTag, False, VOICECALL, True, "")
                        Else
                            rdArg.RD.ActivatePopup(rdArg.MuteChatTag, False, False, True, "")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData("RDpopupTabbedView", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every mouse move during a drag. File lists and descriptor-based file contents get
    ''' Copy. HTML gets Move only when DragEnter found images in it (isfiledrop), else None. Any
    ''' other format gets Move. The tab strip then receives the same event for this chat's bare key.
    ''' </summary>
    Private Sub ChatMaster_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
        Try
            ActiveChatHelper.ClearActiveKey()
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
            ICHAT_TABS.EnableDragOver(_sendKey.Bare, e)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Leaving the form without dropping undoes DragEnter: the greyed-out controls are enabled
    ''' again and the caret is recreated.
    ''' </summary>
    Private Sub ChatMaster_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DragLeave
        Try
            Dim xArg As ExtendsChatArgs = Me.GetExtendsArg
            DisableDragControls(xArg, True)
            CreateAndShowCaret()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Invites a dragged entry into this window's group chat. Only the first TEXT_SEPARATOR part is
    ''' used, and the method exits when no group form exists for this key or the chat is a room.
    ''' </summary>
    Private Sub AdduserToGroupChat(ByVal user As String)
        Try
            Dim strMessage() As String = user.Split(TEXT_SEPARATOR)
            Dim inviteToKey As Jid = Nothing
            Dim cht As ChatMaster = Nothing
            If ICHAT_TABS.IsGroupChatFormExsits(_sendKey.Bare) Then
                cht = ICHAT_TABS.GetGroupChatForm(_sendKey.Bare)
            End If
            If cht Is Nothing Then Exit Sub
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(cht, _sendKey.Bare)
            If xArg.IsChatRoom Then Exit Sub
            Dim luser As LUser = UserCollection.GetUserByName(strMessage(0))
            ' A name without " (" or one that matches a known user is invited as a user; anything
            ' else is a group label. Example: "Sales (4)" with no user of that name goes through
            ' ConvertToGroupName and InviteGroup.
            If Not strMessage(0).Contains(" (") OrElse luser IsNot Nothing Then
                inviteToKey = GetUserKey(strMessage(0).ToString)
                If inviteToKey IsNot Nothing Then
                    ExtendsGroupChat.InviteUser(cht, xArg, inviteToKey, False)
                End If
            Else
                ExtendsGroupChat.InviteGroup(cht, xArg, ConvertToGroupName(strMessage(0).ToString))
            End If

            ' Users still selected in the contact grid are invited as well. The selection and the
            ' grid drag-over marker are cleared afterwards, so the next drag starts with neither.
            For Each userkey In frmUsers.GetcontrolSelectionUsers
                ExtendsGroupChat.InviteUser(cht, xArg, userkey, False)
            Next
            frmUsers.ClearSelectedUsers()
            Modcommon.USER_GRIDVIEW_DRAG_OVER = String.Empty
            DisableDragControls(xArg, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Central drop handler for the form and, through webChat_FileDrop, for the chat area. Plugin
    ''' tabs ignore drops. Each branch sends through a different path, and every path ends by
    ''' restoring the controls and the caret.
    ''' </summary>
    Private Sub ChatMaster_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Try
            ActiveChatHelper.ClearActiveKey()

            ' When FILECHAT_KEY names a different chat and the drop lands within the top 34 pixels
            ' of pnlReceive, the page script selectchattab switches to that chat's tab. The key is
            ' cleared either way.
            If Not FILECHAT_KEY.Equals("") AndAlso Not FILECHAT_KEY.Equals(_sendKey.Bare) Then
                If pnlReceive.PointToClient(Cursor.Position).Y < 34 Then 'Drop on tab area
                    webChat.Document.InvokeScript("selectchattab", {FILECHAT_KEY})
                End If
                FILECHAT_KEY = ""
            End If

            Dim xArg As ExtendsChatArgs = Me.GetExtendsArg
            LogData("DROP-DIAG drop on chat window key=" & If(xArg Is Nothing, "", xArg.Key) & " " & DescribeDrag(e.Data) & If(xArg IsNot Nothing AndAlso xArg.IsPlugin, " -> ignored: plugin tab", ""))
            If xArg.IsPlugin Then
                Return
            End If
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim files As String() = e.Data.GetData(DataFormats.FileDrop)
                ' File lists are queued with BeginInvoke, so sending runs after this handler
                ' returns and not inside the drop event.
                Me.BeginInvoke(New Action(Of String())(AddressOf SendDropFiles), New Object() {files})
            Else
                If e.Data.GetDataPresent("FileGroupDescriptor") Then
                    Dim outlookData As New OutlookDataObject(e.Data)
                    Dim fileDescriptors As String() = outlookData.GetData("FileGroupDescriptor")
                    Dim fileContents As MemoryStream() = outlookData.GetData("FileContents")
                    ' Save file to folder to get icon and send it 
                    For i As Integer = 0 To fileDescriptors.Length - 1
                        Dim st As String = Path.GetFileName(fileDescriptors(i))
                        Dim Ms As MemoryStream = fileContents(i)
                        Using fs As FileStream = File.Create(TEMP_PATH & "\" & st)
                            Ms.WriteTo(fs)
                        End Using
                        ' Only entries with a non-empty descriptor name are sent.
                        If Not fileDescriptors(i).ToString.Equals("") Then
                            SendDropFile(TEMP_PATH & "\" & st)
                        End If
                    Next
                ElseIf e.Data.GetDataPresent(DataFormats.Html) Then
                    Dim html As String = e.Data.GetData(DataFormats.Html, True)
                    ' Clipboard HTML carries a text header before the markup, so the search jumps
                    ' to the first <html> tag, ignoring case. A result of 0 or -1 skips sending.
                    Dim startIX As Integer = html.ToString.IndexOf("<html>", StringComparison.InvariantCultureIgnoreCase)
                    If startIX > 0 Then
                        ' The extracted image path is kept in the shared FILEDRAG_PATH, which
                        ' DropStringMessage later reads and clears. An empty result means nothing
                        ' is sent.
                        FILEDRAG_PATH = DD_GetHtmlImages(html.ToString.Substring(startIX))
                        If Not FILEDRAG_PATH.Equals("") Then
                            WaitFileWithCaptionAndSend(FILEDRAG_PATH, "101", "", #1/1/1900#)
                        End If
                    End If
                ElseIf e.Data.GetDataPresent(DataFormats.StringFormat) Then
                    DropStringMessage(xArg, e.Data.GetData(DataFormats.StringFormat))
                Else
                    SendOutlookFile(e)
                End If
            End If
            ' After any handled format the receive panel is enabled, dragging is re-enabled for
            ' CHAT_KEY and the caret is restored.
            DisableDragControls(xArg, True)
            ICHAT_TABS.EnableDragDrop(CHAT_KEY)
            CreateAndShowCaret()
        Catch ex As Exception
            LogData(ex)
            Try
                ' Repeats the restore when the drop fails, so the panel is not left disabled. Its
                ' own failure is logged separately.
                DisableDragControls(Me.GetExtendsArg, True)
                CreateAndShowCaret()
            Catch restoreEx As Exception
                LogData(restoreEx)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Builds the short drag summary used in DROP-DIAG log lines. Checks run in the order file list
    ''' (with count), descriptor-based contents in either descriptor format, HTML, text, then the
    ''' raw format list. Example: dropping two files gives "files=2". A read error returns an
    ''' "unreadable" text instead of throwing.
    ''' </summary>
    Private Shared Function DescribeDrag(ByVal data As IDataObject) As String
        Try
            If data Is Nothing Then Return "no data"
            If data.GetDataPresent(DataFormats.FileDrop) Then
                Dim files = TryCast(data.GetData(DataFormats.FileDrop), String())
                Return "files=" & If(files Is Nothing, 0, files.Length)
            End If
            If data.GetDataPresent("FileGroupDescriptorW") OrElse
                data.GetDataPresent("FileGroupDescriptor") Then Return "file contents (Outlook-style)"
            If data.GetDataPresent(DataFormats.Html) Then Return "html"
            If data.GetDataPresent(DataFormats.StringFormat) Then Return "text"
            Return "formats=" & String.Join(",", data.GetFormats())
        Catch ex As Exception
            Return "unreadable (" & ex.Message & ")"
        End Try
    End Function

    ' Decides, while the drag is still hovering, whether the chat area accepts it
    ' (refused for plugin tabs and for groups with no other member).
    Private Sub webChat_FileDragEnter(ByVal data As IDataObject, ByRef accept As Boolean) Handles webChat.FileDragEnter
        Try
            Dim xArg As ExtendsChatArgs = Me.GetExtendsArg
            Dim reason As String = Nothing
            ' reason stays Nothing only when no refusal rule matches. accept is derived from it,
            ' so the logged reason and the decision always agree.
            If xArg Is Nothing Then
                reason = "no chat"
            ElseIf xArg.IsPlugin Then
                reason = "plugin tab"
            ElseIf xArg.IsGroupChat AndAlso ICHAT_TABS.GetGroupUserCount(ICHAT_TABS.GetGroupChatForm(xArg.Key), xArg) <= 1 Then
                reason = "group chat has no other member"
            End If
            accept = reason Is Nothing
            LogData("DROP-DIAG drag entered chat area key=" & If(xArg Is Nothing, "", xArg.Key) & " " & DescribeDrag(data) & If(accept, " -> accepted", " -> refused: " & reason))
        Catch ex As Exception
            LogData("DROP-DIAG webChat_FileDragEnter", ex)
        End Try
    End Sub

    ' Drops on the chat area are handled by the form-level drop logic.
    Private Sub webChat_FileDrop(ByVal data As IDataObject) Handles webChat.FileDrop
        Try
            LogData("DROP-DIAG drop on chat area key=" & _sendKey.Bare & " " & DescribeDrag(data))
            ' A DragEventArgs is built at the current cursor position, with Copy both allowed and
            ' chosen and key state 0. The form handler receives webChat as its sender and reads
            ' Cursor.Position again for its tab-area test.
            Dim p As Point = Cursor.Position
            ChatMaster_DragDrop(webChat, New DragEventArgs(data, 0, p.X, p.Y, DragDropEffects.Copy, DragDropEffects.Copy))
        Catch ex As Exception
            LogData("DROP-DIAG webChat_FileDrop", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs once when a drag enters the form. Group chats with at most one member get None and keep
    ''' their controls enabled. Other drags grey out the receive panel until DragLeave or DragDrop
    ''' restores it.
    ''' </summary>
    Private Sub ChatMaster_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        Try
            ActiveChatHelper.ClearActiveKey()
            Dim xArg As ExtendsChatArgs = Me.GetExtendsArg
            If xArg.IsGroupChat Then
                Dim cht As ChatMaster = ICHAT_TABS.GetGroupChatForm(xArg.Key)
                If ICHAT_TABS.GetGroupUserCount(cht, xArg) <= 1 Then
                    e.Effect = DragDropEffects.None
                    DisableDragControls(xArg, True)
                    Return
                End If
            End If

            If e.Data.GetDataPresent(DataFormats.Html) Then

                e.Effect = DragDropEffects.Move
                Dim html As String = e.Data.GetData(DataFormats.Html, True)
                ' Reset first so a value from an earlier drag cannot carry over when no <html> tag
                ' is found.
                isfiledrop = False
                Dim startIX As Integer = html.ToString.IndexOf("<html>", StringComparison.InvariantCultureIgnoreCase)
                If startIX > 0 Then
                    isfiledrop = True
                    Dim htmlstring As String = html.ToString.Substring(startIX)
                    ' isfiledrop, which DragOver reads, is True only when the HTML holds images.
                    isfiledrop = GetHtmlImages(htmlstring)
                End If
            End If
            ' Every accepted drag, HTML included, leaves here with Copy. DragOver sets the effect
            ' again on the next move.
            e.Effect = DragDropEffects.Copy
            DisableDragControls(xArg, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles dropped text in two stages. First it settles any pending file: the file in
    ''' FILEDRAG_PATH is sent when CHATDRAG names another chat, and that chat's controls are
    ''' restored. Then the text is routed by Select Case True, where the first matching case wins.
    ''' The send box gets focus at the end.
    ''' </summary>
    Private Sub DropStringMessage(xArg As ExtendsChatArgs, ByVal dragText As String)
        Try
            ' When CHATDRAG equals this chat's own key, the pending file is cleared without being
            ' sent.
            If Not FILEDRAG_PATH.Equals("") AndAlso Not CHATDRAG.Equals(_sendKey.Bare) Then
                Me.SendDropFile(FILEDRAG_PATH)
                FILEDRAG_PATH = String.Empty
                Dim sender As ChatMaster = Nothing
                If ICHAT_TABS.IsChatFormExsits(CHATDRAG) Then
                    sender = ICHAT_TABS.GetChatForm(CHATDRAG)
                End If
                If Not sender Is Nothing Then
                    Dim senderArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(sender, CHATDRAG)
                    sender.DisableDragControls(senderArg, True)
                End If
                CHATDRAG = String.Empty
            Else
                FILEDRAG_PATH = String.Empty
                CHATDRAG = String.Empty
                DisableDragControls(xArg, True)
            End If

            Select Case True
                Case dragText.StartsWith("DRIVEFILE")
                    DragDriveFileToChatWindow(dragText)
                Case Else
                    ' Any non-DRIVEFILE text is taken as a dragged user. It is invited in a group
                    ' chat whose IsRSSingleChat is False; otherwise a new group chat is built with
                    ' it.
                    If xArg.IsGroupChat AndAlso xArg.IsRSSingleChat = False Then ' updated 1.0.1.28 // when RSmember drag drop user to RS group
                        AdduserToGroupChat(dragText)
                    Else
                        CreateGroupChatByDragDrop(xArg, dragText)
                    End If
            End Select
            SetSendFocus(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Default form of the check, using the "/" prefix.
    ''' </summary>
    Private Function IsValidChatCommand() As Boolean
        Return IsValidChatCommand("/")
    End Function

    ''' <summary>
    ''' True only when the trimmed send text is non-empty and starts with cmd. Leading spaces are
    ''' ignored, so "  /task x" matches "/".
    ''' </summary>
    Private Function IsValidChatCommand(cmd As String) As Boolean
        If txtSend.Text.Trim.Equals("") Then
            Return False
        Else
            Return txtSend.Text.Trim.StartsWith(cmd)
        End If
    End Function

    Private Function IsValidAtCommand() As Boolean
        Dim xArg As ExtendsChatArgs = Me.GetExtendsArg
        If Not xArg.IsChatRoom AndAlso xArg.IsGroupChat = False Then
            Return False
        ElseIf txtSend.Text.Trim.Equals("") Then
            Return False
        Else
            Dim txt As String = Strings.Left(txtSend.Text, txtSend.SelectionStart)
            Return StringHelper.IsValidEndWithAtCommand(txt) OrElse StringHelper.IsValidAtCommand(txt)
        End If
    End Function

    ''' <summary>
    ''' Same left-of-caret test, without the chat-type check and without IsValidAtCommand.
    ''' </summary>
    Private Function IsValidEndWithAtCommand() As Boolean
        If txtSend.Text.Trim.Equals("") Then
            Return False
        Else
            Return StringHelper.IsValidEndWithAtCommand(Strings.Left(txtSend.Text, txtSend.SelectionStart))
        End If
    End Function

    Private Sub lstUserArg_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles lstUserArg.CellPainting
        ' The stock renderer draws background, border, error icon and selection, but not the
        ' content foreground. The icon and text are then drawn by hand, and Handled stops default
        ' painting from drawing over them.
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or
             DataGridViewPaintParts.Border Or
             DataGridViewPaintParts.ContentBackground Or
             DataGridViewPaintParts.ErrorIcon Or
             DataGridViewPaintParts.SelectionBackground)
        RenderCellText(e, lstUserArg)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Draws the 24x24 image of this row's column-0 PlainTextAndImageCell 2 px right and 6 px down
    ''' from the cell origin. The cell value is then drawn in 10pt black text at 30 px right and 9
    ''' px down, clear of the icon. A new font is created and disposed for each cell.
    ''' </summary>
    Private Sub RenderCellText(ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs, ByVal dgv As System.Windows.Forms.DataGridView)
        Try
            Dim cellLen As Integer = e.FormattedValue.ToString.Length
            Dim spacing As Integer = 30
            Dim _pt As New Point(e.CellBounds.X + spacing, e.CellBounds.Y + 9)
            Using fnt As New Font("Segoe UI", 10, FontStyle.Regular)
            e.Graphics.DrawImage(CType(dgv(0, e.RowIndex), OM.Common.PlainTextAndImageCell).Image, e.CellBounds.X + 2 _
                        , e.CellBounds.Y + 6, 24, 24)
            Dim selected As Boolean = dgv(e.ColumnIndex, e.RowIndex).Selected
            TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString, fnt, _pt, Color.Black)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds _iChatArgType with one slot per argument, slot i matching argLit(i). DataGridView
    ''' arguments get a list handler on lstUserArg with a user-search callback; String arguments get
    ''' a tooltip handler named after the argument. Other types leave their slot Nothing. Exceptions
    ''' are dropped without logging.
    ''' </summary>
    Private Sub AssignChatArgType(argLit As ChatCommandArgs())
        Try
            ' An empty list gives a zero-length array, so KeyDownProcess finds no slot and hides
            ' the command controls.
            ReDim _iChatArgType(argLit.Length - 1)
            For i As Integer = 0 To argLit.Count - 1
                Dim carg As ChatCommandArgs = argLit(i)
                Select Case carg.Type
                    Case ChatCommandArgsType.DataGridView
                        Dim iChatArg As New ChatCommandListBoxArgType(Me.txtSend, Me.lstUserArg, CShort(i), True, False)
                        iChatArg.SearchCallback = AddressOf LoadShortCutCommandUsersBySearch
                        _iChatArgType(i) = iChatArg
                    Case ChatCommandArgsType.String
                        _iChatArgType(i) = New ChatCommandStringArgType(Me.txtSend, Me.txtCmdArgTooltip, carg.Name, CShort(i))
                    Case Else
                        Continue For
                End Select
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Decides which argument slot receives a key press. The text before the caret loses a known
    ''' prefix, is split with ChatCommandFunc.ConvertToArray, and the last token's index becomes the
    ''' slot. It returns the slot handler's result, True for keys it passes over, or False when an
    ''' exception is logged.
    ''' </summary>
    Private Function KeyDownProcess(e As KeyEventArgs) As Boolean
        Try
            Dim prefix As String = "/c"
            Dim txt As String = ChatCommandStringHelper.BeforeCurPosition(txtSend.Text, ChatCommandStringHelper.GetCurPosition(Me.txtSend))
            Dim keycodes As String() = {Keys.Shift Or Keys.D2, Keys.Control Or Keys.Alt Or Keys.Q}
            Dim isAtCommand As Boolean
            If Not String.IsNullOrEmpty(txt) Then
                ' A key press matching Shift+D2 or Ctrl+Alt+Q, or an @ pattern before the caret,
                ' marks an @ command. That check wins over the slash prefixes below.
                If keycodes.Contains(e.KeyData) OrElse IsValidAtCommand() Then
                    isAtCommand = True
                End If
                If isAtCommand Then
                    prefix = "@"
                ElseIf txt.StartsWith("/ack") Then
                    prefix = "/ack"
                ElseIf txt.StartsWith("/remind") Then
                    prefix = "/remind"
                ElseIf txt.StartsWith("/task") Then
                    prefix = "/task"
                End If
            End If

            ' The prefix is removed only when the text is longer than it. Example: "/task Bob x"
            ' becomes " Bob x", and if ConvertToArray yields two tokens the slot is 1. Text no
            ' longer than the prefix leaves slot 0.
            If Not String.IsNullOrEmpty(txt) AndAlso txt.Length > prefix.Length Then
                txt = txt.Substring(prefix.Length)
            Else
                txt = String.Empty
            End If
            Dim strAry As String()
            Dim ix As Short = 0
            If Not String.IsNullOrEmpty(txt) Then
                strAry = ChatCommandFunc.ConvertToArray(txt)
                If Not strAry Is Nothing AndAlso strAry.Length > 0 Then
                    ix = CShort(strAry.Length - 1)
                    Select Case e.KeyCode
                        Case Keys.Space
                            ' Space moves to the next slot when no list is open, or when the text
                            ' already ends with a space.
                            If Not lstUserArg.Visible AndAlso Not lstBooleanArg.Visible Then
                                ix = ix + 1
                            ElseIf txt.EndsWith(" ") Then

                                ix = ix + 1
                            End If
                    End Select
                End If

            End If
            Select Case e.KeyCode
                ' special case for shortcut key + combinator
                Case Keys.Insert, Keys.Home, Keys.Print, Keys.End, Keys.Prior, Keys.Next, Keys.ShiftKey
                    Return True
                Case Keys.Delete
                    If txtSend.SelectionLength = txtSend.Text.Length Then
                        HideChatCommandControls()
                    End If
                    Return True
                Case Else
                    If ix < 0 Then
                        ix = 0
                    End If
                    ' @ commands always use slot 0, whatever the token count.
                    If isAtCommand Then
                        ix = 0
                    End If
                    ' The slot's handler gets the key first; HideListBoxes closes the controls
                    ' that belong to other argument kinds.
                    If (ix < _iChatArgType.Length) OrElse (ix < _iChatArgType.Length AndAlso isAtCommand) Then
                        HideListBoxes(_iChatArgType(ix))
                        Dim rtn As Boolean = _iChatArgType(ix).TextBoxKeyDown(e)

                        ' Extra handling only when the slot-0 handler leaves the key unhandled on
                        ' an @ command.
                        If rtn = False Then
                            If isAtCommand AndAlso ix = 0 Then
                                Select Case e.KeyCode
                                    ' Tab on an @ mention hands the key to the second slot, when
                                    ' there is one.
                                    Case Keys.Tab
                                        If ix + 1 < _iChatArgType.Length Then
                                            ix = ix + 1
                                            _iChatArgType(ix).TextBoxKeyDown(e)
                                        End If
                                    Case Keys.Enter
                                        ' Enter runs the whole send text as a command. On success
                                        ' the key press is suppressed and the text, command and
                                        ' slot array are cleared, so the next key starts fresh.
                                        If CommandService.ProcessChatCommand(Me.GetExtendsArg.Key, txtSend.Text) Then
                                            e.SuppressKeyPress = True
                                            txtSend.Text = String.Empty
                                            _chatCommand = String.Empty
                                            _iChatArgType = Nothing
                                            _validCommand = False
                                        End If
                                End Select
                            End If
                        End If
                        Return rtn
                    Else
                        HideChatCommandControls()
                        Return True
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Hides both list boxes and the argument tooltip, skipping any that is already hidden.
    ''' </summary>
    Private Sub HideChatCommandControls()
        Try
            If lstUserArg.Visible Then lstUserArg.Hide()
            If lstBooleanArg.Visible Then lstBooleanArg.Hide()
            If txtCmdArgTooltip.Visible Then txtCmdArgTooltip.Hide()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps only the control belonging to the given handler. A string argument hides all three
    ''' controls. A list argument bound to lstUserArg hides lstBooleanArg, and one bound to any
    ''' other grid hides lstUserArg. Exact type comparison means subclasses match neither branch.
    ''' </summary>
    Private Sub HideListBoxes(iChatArgType As IChatCommandArgType)
        Try
            If iChatArgType.GetType.Equals(GetType(ChatCommandStringArgType)) Then
                HideChatCommandControls()
            ElseIf iChatArgType.GetType.Equals(GetType(ChatCommandListBoxArgType)) Then
                If DirectCast(iChatArgType, ChatCommandListBoxArgType).dgvAutoComplete.Name.Equals(Me.lstUserArg.Name) Then
                    If lstBooleanArg.Visible Then lstBooleanArg.Hide()
                Else
                    If lstUserArg.Visible Then lstUserArg.Hide()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A user dragged onto a one-to-one chat: a new group chat is opened with both users (the
    ''' dragged one and the chat's other user) invited, as the contact list does for a custom group.
    ''' </summary>
    Private Sub CreateGroupChatByDragDrop(xArg As ExtendsChatArgs, dragText As String)
        Try
            ' Stops when args, partner or text are missing, when the first TEXT_SEPARATOR part
            ' matches no user, or when it is the chat partner, which would not add a second
            ' person.
            If xArg Is Nothing OrElse xArg.ToUser Is Nothing OrElse String.IsNullOrEmpty(dragText) Then Exit Sub
            Dim dragged As LUser = UserCollection.GetUserByName(dragText.Split(TEXT_SEPARATOR)(0))
            If dragged Is Nothing OrElse dragged.UserId = xArg.ToUser.UserId Then Exit Sub
            ' A fresh room key is opened as a group chat. Both invitations use the new form's
            ' args, looked up by the room's bare key.
            Dim roomKey As Jid = CreateRoomKey()
            Dim gc As ChatMaster = ICHAT_TABS.OpenGroupChat(roomKey, True, True, False, True, "", False, True, "", False)
            If gc Is Nothing Then Exit Sub
            Dim gArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(gc, roomKey.Bare)
            ExtendsGroupChat.InviteUser(gc, gArg, xArg.ToUser.JKey, True)
            ExtendsGroupChat.InviteUser(gc, gArg, dragged.JKey, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
