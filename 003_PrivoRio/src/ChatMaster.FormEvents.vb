' Handles the chat form's construction and its window events. The constructors fill ExtendsArgs
' for either a group chat room or a one-to-one chat. DisplayInitialMessage later loads the
' history, renders, sends or routes the message the form was opened with, and then registers the
' args with ICHAT_TABS again. Activation restarts the browser refresh timer, stops the auto-close
' timer, syncs the user selection and the global CHAT_KEY, and may focus the send box;
' deactivation and closing save the typed text as a draft. HideRDPopup and RDPopupInPopupView move
' the voice, video and remote-desktop popups between the tabs found under VOICECALL_KEY and
' REMOTEDESK_KEY.
Imports System.ComponentModel
Imports OM.Common
Imports OM.Plugin
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Snip

Partial Public Class ChatMaster
    Inherits Details
    Public ChatScript As New ChatScriptHelper(Me)
    Dim _defaultlang As String = "en"
    Private userloglistcount As Integer = 0
    Private _isPresetMsg As Boolean = False
    ''' <summary>
    ''' Per-form chat state that the constructors fill and that is handed to
    ''' ICHAT_TABS.AddControlsHandler.
    ''' </summary>
    Public ExtendsArgs As New ExtendsChatArgs()
    Dim sendmousedown As Boolean = False
    Dim isfiledrop As Boolean = True
    Public Chatwindow As String = String.Empty
    Private _sendLostfocus As Boolean = True
    Dim _chatInterval As Short = -1
    Dim _chatStatusShowingInterval As Short = -1
    Dim _nextFind As Boolean = False
    ''' <summary>
    ''' Background colour parsed from an HTML hex string when the form is built.
    ''' </summary>
    Public _chatBackColor As Color = System.Drawing.ColorTranslator.FromHtml("#fdfafa")
    Dim _chatCommand As String = String.Empty

    Dim _noOfMessage As Short = 10
    Dim _prevChatType As String = String.Empty

    Dim _shortCutUsersKey As String = String.Empty

    ''' <summary>
    ''' Default watermark text, which names Enter as the send key.
    ''' </summary>
    Dim _waterMarkText As String = "Add Caption.... (press enter to send)"
    Private WithEvents _snipImageEditor As ImageEditor
    ''' <summary>
    ''' Shared by every ChatMaster, so only one form at a time is recorded as the snip editor's
    ''' owner; FormClosing compares it with Me so that only the owning form reopens the editor's
    ''' chat.
    ''' </summary>
    Private Shared _snipEditorOwner As ChatMaster
    Private ReadOnly _lock As New Object()
    Private Filez As String = ""
    Private isrecording As Boolean = False
    ''' <summary>
    ''' These two values match the Win32 mouse_event flags for the left button going down and coming
    ''' up.
    ''' </summary>
    Private MOUSEEVENTF_LEFTDOWN As Integer = 2
    Private MOUSEEVENTF_LEFTUP As Integer = 4
    ''' <summary>
    ''' Instruction text for grammar correction; it asks that the input's line breaks be kept.
    ''' </summary>
    Private Promptalternate As String = "Identify and correct only the grammatical errors in this sentence. If the sentence is incomplete or unclear, rephrase it into a grammatically correct and natural-sounding statement while preserving the intended meaning. Do not add any extra commentary or explanation. The output must be a fluent, well-structured sentence. Preserve all original line breaks exactly as they appear in the input."
    ''' <summary>
    ''' Instruction text for a short, affirmative reply suggestion; it asks that any line numbers in
    ''' the input appear in the output.
    ''' </summary>
    Private Promptreply As String = "Suggest a clear, concise, and professional reply to the following content. The response should be short, direct, and affirmative when applicable. Do not add unnecessary details, explanations, or questions. Ensure the response is minimal while still addressing the request appropriately. If the input is a request that can be fulfilled, respond affirmatively. If the input lacks sufficient clarity, respond only with "". If line numbers are present in the input, include them in the output, matching the input."

    ''' <summary>
    ''' The controls only; the derived form's constructor sets the chat (chat room, plug-in tab).
    ''' </summary>
    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Builds a group chat tab. Key is the room's bare JID, and the send key adds this user's
    ''' display name as the resource: a room "team@conf" with display name "Ann" gives
    ''' "team@conf/Ann". Any exception here is discarded without logging.
    ''' </summary>
    Sub New(roomKey As Jid)
        Try

            ' This call is required by the designer.
            InitializeComponent()
            ' Add any initialization after the InitializeComponent() call.
            DoubleBuffered = True
            ' Double buffering is applied to every child control as well as the form, to cut
            ' flicker when they repaint.
            DoubleBufferedToAllControls(Me)
            Key = roomKey.Bare
            ExtendsArgs.Key = Key
            ImageKey = "GChat"
            _sendKey = New Jid(String.Format("{0}/{1}", roomKey.Bare, ExClient.Client().Displayname))
            ExtendsArgs.SendKey = _sendKey
            ExtendsArgs.MessageType = MessageType.groupchat
            Me.Text = "Group Chat"
            Me.Icon = My.Resources.chat_bubble1
            ExtendsArgs.IsGroupChat = True
            ' Registration comes after ExtendsArgs is filled, so the handler receives the key, the
            ' send key and the group chat type already set.
            ICHAT_TABS.AddControlsHandler(Me, ExtendsArgs)
            webChat.AllowWebBrowserDrop = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-to-one chat. Key is the user's bare JID, while the send key keeps the full JID.
    ''' The message is stored as DefaultMessage, and autoSend is stored too, so that
    ''' DisplayInitialMessage can render or send it later; this constructor does not register with
    ''' ICHAT_TABS.
    ''' </summary>
    Sub New(toU As LUser, msg As OM.Packet.protocol.client.Message, Optional autoSend As Boolean = False, Optional Open As Boolean = False, Optional Notes As Boolean = False, Optional AlertOnStatus As Boolean = False)
        Try

            InitializeComponent()

            ExtendsArgs.ToUser = toU
            _sendKey = toU.JKey
            Key = toU.JKey.Bare
            ExtendsArgs.Key = Key
            ExtendsArgs.SendKey = _sendKey
            ExtendsArgs.ToUser = toU
            ExtendsArgs.Open = Open
            ImageKey = "Chat"
            Icon = My.Resources.chat_bubble1
            Text = ExtendsArgs.ToUser.Name & " - Chat"
            Tag = "Chat"
            ExtendsArgs.MessageType = MessageType.chat
            ExtendsArgs.AutoSend = autoSend
            _AlertOnStatus = AlertOnStatus
            ExtendsArgs.DefaultMessage = msg

            ' LastMessage copies the body only when a message was passed in; otherwise it keeps
            ' its prior value.
            If ExtendsArgs.DefaultMessage IsNot Nothing Then
                ExtendsArgs.LastMessage = ExtendsArgs.DefaultMessage.Body
            End If

            ExtendsArgs.IsNotes = Notes
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' In the default view the title is left untouched; otherwise the window text and lblTitle both
    ''' become the name followed by " - Chat".
    ''' </summary>
    Public Sub SetTitle(xArg As ExtendsChatArgs)
        Try

            If DEFAULTVIEW Then
                Exit Sub
            End If
            Text = xArg.Name & " - Chat"
            lblTitle.Text = Text

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Resets the log list count and the gallery view. When the search panel is visible,
    ''' gallerydisplay True removes the view-log and starred labels, and False adds both back only
    ''' if lblViewLog is absent, so the pair is never added twice.
    ''' </summary>
    Public Sub UnCheckGalleryMenu(xArg As ExtendsChatArgs, Optional gallerydisplay As Boolean = True)
        Try

            userloglistcount = 0
            xArg.GalleryView = GalleryType.None
            If pnlSearch.Visible Then
                If gallerydisplay Then
                    pnlSearch.Controls.Remove(lblViewLog)
                    pnlSearch.Controls.Remove(lblStarredMsg)
                ElseIf Not pnlSearch.Contains(lblViewLog) Then
                    pnlSearch.Controls.Add(lblViewLog)
                    pnlSearch.Controls.Add(lblStarredMsg)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' First loads history from the searched message when SearchMessageId is set, or from the
    ''' history start otherwise. Then one of three cases handles DefaultMessage: auto-send renders
    ''' and transmits it, a message from this user is shown as outgoing, and anything else is shown
    ''' as incoming with its event handled. Finally the message is cleared and the form is
    ''' registered again.
    ''' </summary>
    Public Sub DisplayInitialMessage(xArg As ExtendsChatArgs, Optional isActive As Boolean = True, Optional noScrolling As Boolean = False)
        Try

            If xArg.SearchMessageId Is Nothing OrElse
                    String.IsNullOrEmpty(xArg.SearchMessageId) Then
                LoadSmoothChatLogs(xArg, xArg.HistoryFromDate, xArg.HistoryFirstMessageID, True, False, noScrolling)
            Else
                LoadSmoothChatLogs(xArg, xArg.SearchMessageDate, xArg.SearchMessageId, True, False, noScrolling)
            End If

            If xArg.AutoSend Then
                ' The browser document is created first if absent, so the message has a document
                ' to render into before it is sent.
                BrowserControlDocumentWrite()
                OutgoingMessage(xArg, xArg.DefaultMessage, False)
                ExClient.Client().Send(xArg.DefaultMessage)
            ElseIf xArg.DefaultMessage IsNot Nothing Then
                Dim field As OM.Packet.protocol.x.Event
                Dim name As String
                ' From is checked before Bare is read; a message without a sender falls to the
                ' incoming branch.
                If xArg.DefaultMessage.From IsNot Nothing AndAlso
                            xArg.DefaultMessage.From.Bare = ExClient.Client().UserKey Then
                    ' Seal mode is switched on only if it is not already on and the message type
                    ' is seal or secret.
                    If Not xArg.IsSeal AndAlso (xArg.DefaultMessage.Type = MessageType.seal OrElse xArg.DefaultMessage.Type = MessageType.secret) Then
                        ToggleSeal(xArg, True)
                    End If

                    ' Own messages that carry a task attribute are rendered as incoming rather
                    ' than outgoing.
                    If xArg.DefaultMessage.HasAttribute("task") Then
                        IncomingMessage(xArg, xArg.DefaultMessage, False, False)
                    Else
                        OutgoingMessage(xArg, xArg.DefaultMessage, True)
                    End If

                Else
                    If xArg.DefaultMessage.Type = MessageType.seal Then
                        ' The third argument is True only when the sender's user id equals this
                        ' client's own id.
                        SetSeal(xArg, True, UserID(xArg.DefaultMessage.From).Equals(CStr(ExClient.Client.UserId)))
                    End If

                    IncomingMessage(xArg, xArg.DefaultMessage, False, False)
                    ' An acknowledgement event only converts emoji in the default view; a reaction
                    ' or vote selects the target message and raises a notification naming who
                    ' reacted.
                    If xArg.DefaultMessage.SelectSingleElement(GetType(OM.Packet.protocol.x.Event)) IsNot Nothing Then
                        field = DirectCast(xArg.DefaultMessage.SelectSingleElement(GetType(OM.Packet.protocol.x.Event)), OM.Packet.protocol.x.Event)
                        If field.Acknowledge Then
                            If DEFAULTVIEW Then
                                ChangeEmojiMsgToCodeIntab(xArg, xArg.DefaultMessage, False)
                            End If

                        ElseIf field.Reacted OrElse field.Voted Then
                            SelectMessageWithoutFocus(xArg, field.Id)
                            ' In rooms and group chats the sender's name is the JID resource; in a
                            ' one-to-one chat it is the contact's name. If neither applies, name
                            ' stays Nothing.
                            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                                name = xArg.DefaultMessage.From.Resource
                            ElseIf xArg.ToUser IsNot Nothing Then
                                name = xArg.ToUser.Name
                            End If
                            ' Emoji are converted only for other people's reactions, so this
                            ' user's own reaction echoing back is skipped.
                            If DEFAULTVIEW AndAlso name <> ExClient.Client().Displayname Then
                                ChangeEmojiMsgToCodeIntab(xArg, xArg.DefaultMessage, False)
                            End If

                            Dim mTable As String = xArg.DefaultMessage.GetAttribute("mtable")
                            ShowReactNotify(xArg, field.Id, name, xArg.DefaultMessage.GetAttribute("rm"), mTable, Nothing, field.Voted)

                        End If
                    End If

                End If

            End If

            ' Notes never mark the chat as new, and neither does a call made without a message.
            If xArg.DefaultMessage IsNot Nothing AndAlso Not xArg.IsNotes Then
                xArg.NewChat = True
            End If
            ' Cleared so that a later call neither renders nor sends the same message again.
            xArg.DefaultMessage = Nothing
            ICHAT_TABS.AddControlsHandler(Me, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only while the browser has no document. It builds the HTML, navigates to about:blank,
    ''' opens a fresh document and writes the HTML into it, so an existing document is never
    ''' replaced.
    ''' </summary>
    Public Sub BrowserControlDocumentWrite()
        Try
            If webChat.Document Is Nothing Then
                Dim html As String
                html = GetBrowserDocumentText()
                webChat.Navigate("about:blank")
                webChat.Document.OpenNew(True)
                webChat.Document.Write(html)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records the scroll position only once the document and its body exist; errors are ignored.
    ''' </summary>
    Public Overridable Sub Init()
        Try

            If webChat.Document IsNot Nothing AndAlso
                    webChat.Document.Body IsNot Nothing Then
                SetScrollPosition(GetExtendsArg())
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' True only while the form is hosted in the Windows Forms designer.
    ''' </summary>
    Private Function IsDesignerWindow() As Boolean
        Return LicenseManager.UsageMode = LicenseUsageMode.Designtime
    End Function

    ''' <summary>
    ''' Stores the body's bottom scroll offset in ScrollBot; it does nothing until the browser has a
    ''' document, and errors are ignored.
    ''' </summary>
    Public Sub SetScrollPosition(xArg As ExtendsChatArgs)
        Try
            If webChat.Document Is Nothing Then
                Exit Sub
            End If

            xArg.ScrollBot = ICHAT_TABS.GetBodyScrollBottom(Me, xArg)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Applies only to popup windows: it sets a 450 by 400 minimum size when the width differs,
    ''' then checks the window location.
    ''' </summary>
    Private Sub SetMinSize()
        Try
            If WINDOW_VIEW <> WindowViewType.Popup Then
                Exit Sub
            End If
            If MinimumSize.Width <> 450 Then
                MinimumSize = New Size(450, 400)
            End If
            CheckWindowLocation()
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Reopens the snip editor's chat when this form owns the editor, then decides what happens to
    ''' typed text. A group chat that is not a room prompts about unsent text, and "/q" or blank
    ''' text skips the prompt. Other non-group chats, except the Announcement plug-in, store the
    ''' text as a draft. A group chat room saves nothing.
    ''' </summary>
    Private Sub ChatMaster_FormClosing(ByVal sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            Dim cmsg As String = String.Empty
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub
            'clearing users list right click selected usercontrol
            frmUsers.ClearSelectedUserPopupview()
            If _snipImageEditor IsNot Nothing AndAlso _snipEditorOwner Is Me Then
                If Not _snipImageEditor.IsDisposed Then
                    _snipImageEditor.OpenChat(_snipImageEditor.ChatKey)

                End If
            End If

            ' Nothing is saved when tab closing was cancelled or when the chat key is the user's
            ' own key.
            If CLOSETAB_CANCEL OrElse xArg.Key = ExClient.Client().UserKey Then Exit Sub
            If ((Not txtSend.Text.Trim.Equals("")) AndAlso (Not txtSend.Text.Trim.Equals("/q"))) AndAlso Not xArg.IsChatRoom AndAlso xArg.IsGroupChat Then
                ' Answering No cancels the close and sets CLOSE_CANCEL; Yes turns the draft into
                ' the recent-tab entry.
                If MessageBox.Show(ChangeLanguageForText("There is an unsent message. Discard it?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                    CLOSE_CANCEL = True
                    e.Cancel = True
                Else
                    ChangeDraftMsgToLastRecentMessage(xArg)
                    CLOSE_CANCEL = False
                End If
            ElseIf (Not xArg.IsGroupChat) AndAlso xArg.PluginName <> "Announcement" Then

                ' The text box holds this chat's text only when it is the active chat; otherwise
                ' the text saved earlier in SendBox is used.
                If IsActiveChatKey(xArg) Then
                    cmsg = txtSend.Text
                Else
                    cmsg = xArg.SendBox
                End If

                ' Text that forms a valid chat command is not stored as a draft.
                If Not IsValidChatCommand() Then
                    OMDB.UpdateDraftMessage(UserID(xArg.Key), cmsg, xArg.Key, xArg.IsChatRoom)
                    ChangeDraftmsginRecentTab(xArg, xArg.Key, cmsg, True)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Hides the voice or video call popup when this tab is the call's key and the call is tagged
    ''' "G". If the tab itself is closing, the popup of the args under VOICECALL_KEY is shown again
    ''' with the current mute state. A remote desktop under another key, where this side is the
    ''' sender, gets its popup shown instead.
    ''' </summary>
    Private Sub HideRDPopup(xArg As ExtendsChatArgs, Optional isrdclose As Boolean = False)
        Try

            If VOICECALL AndAlso xArg.Key.Equals(VOICECALL_KEY) AndAlso xArg.RDVC IsNot Nothing AndAlso xArg.RDVC.Voicechat AndAlso xArg.VoiceChatTag.Equals("G") Then
                xArg.RDVC.DeActivatePopup()
                If isrdclose AndAlso VOICECALL Then
                    Dim tgxarg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                    If tgxarg IsNot Nothing AndAlso tgxarg.RDVC IsNot Nothing AndAlso tgxarg.RDVC.Voicechat AndAlso tgxarg.VoiceChatTag.Equals("G") Then
                        tgxarg.RDVC.ActivatePopup(xArg.MuteChatTag, False, True, False, "")
                    End If
                End If
                ' Only a remote desktop under a different key, with this side as sender and tagged
                ' "G", has its popup brought up.
                If REMOTEDESK AndAlso Not xArg.Key.Equals(REMOTEDESK_KEY) Then
                    Dim rdargs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                    If rdargs IsNot Nothing AndAlso rdargs.RD IsNot Nothing AndAlso rdargs.RD.RemoteDesktop AndAlso rdargs.RD.Senderr AndAlso rdargs.remotedesktopTag.Equals("G") Then
                        rdargs.RD.ActivatePopup(xArg.MuteChatTag, False, False, True, "")
                    End If
                End If
            End If
            If VIDEOCALL AndAlso xArg.Key.Equals(VOICECALL_KEY) AndAlso xArg.RDV IsNot Nothing AndAlso xArg.RDV.Videochat AndAlso xArg.VideoChatTag.Equals("G") Then
                xArg.RDV.DeActivatePopup()
                If isrdclose AndAlso VIDEOCALL Then
                    Dim tgxarg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                    If tgxarg IsNot Nothing AndAlso tgxarg.RDV IsNot Nothing AndAlso tgxarg.RDV.Videochat AndAlso tgxarg.VideoChatTag.Equals("G") Then
                        tgxarg.RDV.ActivatePopup(xArg.MuteChatTag, False, True, False, "")
                    End If
                End If
                If REMOTEDESK AndAlso Not xArg.Key.Equals(REMOTEDESK_KEY) Then
                    Dim rdargs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                    If rdargs IsNot Nothing AndAlso rdargs.RD IsNot Nothing AndAlso rdargs.RD.RemoteDesktop AndAlso rdargs.RD.Senderr AndAlso rdargs.remotedesktopTag.Equals("G") Then
                        rdargs.RD.ActivatePopup(xArg.MuteChatTag, False, False, True, "")
                    End If
                End If
            End If
            ' For a remote-desktop tab the order is reversed: its popup is hidden, and a "G" voice
            ' call under another key gets its popup shown.
            If REMOTEDESK AndAlso xArg.Key.Equals(REMOTEDESK_KEY) AndAlso xArg.RD IsNot Nothing AndAlso xArg.RD.Senderr AndAlso xArg.RD.RemoteDesktop AndAlso xArg.RD.Senderr AndAlso xArg.remotedesktopTag.Equals("G") Then
                xArg.RD.DeActivatePopup()
                If VOICECALL AndAlso Not xArg.Key.Equals(VOICECALL_KEY) Then
                    Dim vctgxarg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                    If vctgxarg IsNot Nothing AndAlso vctgxarg.RDVC IsNot Nothing AndAlso vctgxarg.RDVC.Voicechat AndAlso vctgxarg.VoiceChatTag.Equals("G") Then
                        vctgxarg.RDVC.ActivatePopup(xArg.MuteChatTag, False, True, False, "")
                    End If
                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

#Region "KeyPress Event"
    ''' <summary>
    ''' The whole method runs only for a live form whose args exist.
    ''' </summary>
    Private Sub ChatMaster_Activated() Handles MyBase.OnFormActivated
        Try

            If Me.IsDisposed Then Exit Sub
            Dim xArg As ExtendsChatArgs = Me.GetExtendsArg
            If xArg Is Nothing Then
                Exit Sub
            End If
            StartRefreshWebbrowserTimer(xArg.Key)
            ' A running auto-close timer is stopped when the window gains focus.
            If Me.TmrChatclose.Enabled = True Then
                StopAutoCloseTimer(xArg)
            End If
            FlashWin.StopWin(Me.Handle)
            ' Outside the default view, the bottom notification closes, the user list selects this
            ' chat, and the global CHAT_KEY is set to this chat.
            If DEFAULTVIEW = False Then
                If MSG_NOTIFY_BOTTOM Then
                    frmMain.CloseNewChatMessageform()
                End If
                frmUsers.ChangeUserSelection(xArg.Key, False)
                CHAT_KEY = xArg.Key
            End If
            SetMinSize()
            If WINDOW_VIEW = WindowViewType.Popup Then
                Me.lblTitle.Tag = "M"
                ENABLE_RESIZE = False
            End If
            DisableDragControls(xArg, True)
            ' Unread messages switch the view to the chat filter tab before the new-message check
            ' runs.
            If xArg.NewMessageExists Then
                SwitchToChatFilterTab(xArg)
            End If
            CheckNewMessageExists()
            If Not DEFAULTVIEW Then
                ChangeMinimizedWindowState()
            End If
            ' The send box is focused only when frmMain.CheckWindowActive("") returns False.
            If DEFAULTVIEW = False AndAlso Not frmMain.CheckWindowActive("") Then
                SetSendFocus(True)
            End If
        Catch ex As Exception
            LogData("ChatMaster_Activated", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows one popup for the feature whose key matches xArg2, checking voice first, then video,
    ''' then remote desktop. If the remote desktop shares the call's key and this side sends, its
    ''' popup is hidden and the call popup shows with the remote-desktop flag. If it runs under
    ''' another key, the remote-desktop popup is shown instead. Otherwise only the call popup shows.
    ''' </summary>
    Public Sub RDPopupInPopupView(xArg2 As ExtendsChatArgs)
        Try

            If VOICECALL AndAlso xArg2.Key.Equals(VOICECALL_KEY) Then
                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                If xArg IsNot Nothing AndAlso xArg.RDVC IsNot Nothing AndAlso xArg.RDVC.Voicechat AndAlso xArg.VoiceChatTag.Equals("G") Then
                    If REMOTEDESK AndAlso REMOTEDESK_KEY.Equals(VOICECALL_KEY) AndAlso xArg.RD IsNot Nothing AndAlso xArg.RD.Senderr Then
                        xArg.RD.DeActivatePopup()
                        xArg.RDVC.ActivatePopup(xArg.MuteChatTag, False, True, REMOTEDESK, xArg.VoiceChatTag)
                    ElseIf REMOTEDESK AndAlso Not REMOTEDESK_KEY.Equals(VOICECALL_KEY) Then
                        Dim tgxarg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                        If tgxarg IsNot Nothing AndAlso tgxarg.RD IsNot Nothing AndAlso tgxarg.RD.Senderr Then
                            tgxarg.RD.ActivatePopup(tgxarg.MuteChatTag, False, True, REMOTEDESK, xArg.VoiceChatTag)
                        End If
                    Else
                        xArg.RDVC.ActivatePopup(xArg.MuteChatTag, False, True, False, xArg.VoiceChatTag)
                    End If
                End If
            ElseIf VIDEOCALL AndAlso xArg2.Key.Equals(VOICECALL_KEY) Then
                Dim tgxarg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                If tgxarg IsNot Nothing AndAlso tgxarg.RDV IsNot Nothing AndAlso tgxarg.RDV.Videochat AndAlso tgxarg.VideoChatTag.Equals("G") Then
                    If REMOTEDESK AndAlso REMOTEDESK_KEY.Equals(VOICECALL_KEY) AndAlso tgxarg.RD IsNot Nothing AndAlso tgxarg.RD.Senderr Then
                        tgxarg.RD.DeActivatePopup()
                        tgxarg.RDV.ActivatePopup(tgxarg.MuteChatTag, True, False, REMOTEDESK, tgxarg.VoiceChatTag)
                    ElseIf REMOTEDESK AndAlso Not REMOTEDESK_KEY.Equals(VOICECALL_KEY) Then
                        Dim rdargs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                        If rdargs IsNot Nothing AndAlso rdargs.RD IsNot Nothing AndAlso rdargs.RD.Senderr Then
                            rdargs.RD.ActivatePopup(rdargs.MuteChatTag, True, False, REMOTEDESK, tgxarg.VoiceChatTag)
                        End If
                    Else
                        tgxarg.RDV.ActivatePopup(tgxarg.MuteChatTag, False, True, False, tgxarg.VoiceChatTag)
                    End If
                End If
            ElseIf REMOTEDESK AndAlso xArg2.Key.Equals(REMOTEDESK_KEY) Then
                Dim tgxarg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                If tgxarg IsNot Nothing AndAlso tgxarg.RD IsNot Nothing AndAlso tgxarg.RD.RemoteDesktop AndAlso tgxarg.RD.Senderr AndAlso tgxarg.remotedesktopTag.Equals("G") Then
                    tgxarg.RD.ActivatePopup(tgxarg.MuteChatTag, VIDEOCALL, VOICECALL, True, tgxarg.VoiceChatTag)
                End If
            End If
        Catch ex As Exception
            LogData("RDPopupInPopupView", ex)
        End Try


    End Sub

    ''' <summary>
    ''' Outside the default view, restoring the window moves and sizes it to the stored CHAT_LEFT,
    ''' CHAT_TOP, CHAT_WIDTH and CHAT_HEIGHT.
    ''' </summary>
    Private Sub Normalwindowstate() Handles MyBase.NormalState
        Try

            If _defaultView = False Then
                Me.Location = New Point(CHAT_LEFT, CHAT_TOP)
                Me.Left = CHAT_LEFT
                Me.Top = CHAT_TOP
                Me.Width = CHAT_WIDTH
                Me.Height = CHAT_HEIGHT
            End If
        Catch ex As Exception
            LogData("Normalwindowstate", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Outside the default view, dragging is disabled. Non-empty send text is kept in SendBox and
    ''' shown as a draft in the recent tab. Empty text leaves the earlier SendBox unchanged.
    ''' </summary>
    Private Sub ChatMaster_Deactivate() Handles MyBase.OnFormDeactivated
        Try

            If _defaultView = False Then
                Dim xArg As ExtendsChatArgs = Me.GetExtendsArg
                DisableDragControls(xArg, False)
                If Not String.IsNullOrEmpty(txtSend.Text) Then
                    xArg.SendBox = txtSend.Text
                    ChangeDraftmsginRecentTab(xArg, xArg.Key, xArg.SendBox, False)
                End If

            End If


        Catch ex As Exception
            LogData("ChatMaster_Deactivate", ex)
        End Try
    End Sub

#End Region

End Class
