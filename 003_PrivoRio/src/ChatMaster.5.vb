' Coordinates the call and screen-sharing popups, the housekeeping done when the chat window gains
' or loses focus, the translated UI text, the send-box font and color, and the loading of chat
' history into the embedded browser. The popup routines find the session state for a chat key
' through ICHAT_TABS.GetExtendsArg. That state holds a voice controller (RDVC), a video controller
' (RDV) and a remote-desktop controller (RD), each gated by global flags (VOICECALL, VIDEOCALL,
' REMOTEDESK) and a "G" tag. History loading takes rows from OMLOGDB, renders them to HTML with
' AppendChatLogs, appends them to the browser document, and then scrolls it through page script
' functions.
Imports System.Text
Imports mshtml
Imports OM.Common
Imports OM.OMDB
Imports OM.OMDB.DTO

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Hides the popup of the session that matches xArg and then brings back the popup of any other
    ''' live session, so another session's popup is shown again once this one is gone. The three
    ''' blocks are separate Ifs, not ElseIf, so more than one can run for the same argument. Any
    ''' exception is logged and swallowed, so a popup hidden before the failure stays hidden.
    ''' </summary>
    Private Sub HideRDPopup(xArg As ExtendsChatArgs, Optional isrdclose As Boolean = False)
        Try
            ' Voice case: the key must match VOICECALL_KEY, the voice controller must exist and be
            ' in a voice chat, and the tag must be "G".
            If VOICECALL AndAlso xArg.Key.Equals(VOICECALL_KEY) AndAlso xArg.RDVC IsNot Nothing AndAlso xArg.RDVC.Voicechat AndAlso xArg.VoiceChatTag.Equals("G") Then
                xArg.RDVC.DeActivatePopup()

                ' When isrdclose is set, the voice popup is shown again, using the state that
                ' ICHAT_TABS now holds under VOICECALL_KEY and this argument's mute tag.
                If isrdclose Then
                    If VOICECALL Then
                        Dim xARG1 As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                        If xARG1 IsNot Nothing AndAlso xARG1.RDVC IsNot Nothing AndAlso xARG1.RDVC.Voicechat AndAlso xARG1.VoiceChatTag.Equals("G") Then
                            xARG1.RDVC.ActivatePopup(xArg.MuteChatTag, False, True, False, "")
                        End If
                    End If
                End If

                ' A remote-desktop session on a different key gets its popup back, but only when
                ' this side is the sender (Senderr) and its tag is "G".
                If REMOTEDESK AndAlso Not xArg.Key.Equals(REMOTEDESK_KEY) Then
                    Dim xARG1 As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                    If xARG1 IsNot Nothing AndAlso xARG1.RD IsNot Nothing AndAlso xARG1.RD.RemoteDesktop AndAlso xARG1.RD.Senderr AndAlso xARG1.remotedesktopTag.Equals("G") Then
                        xARG1.RD.ActivatePopup(xArg.MuteChatTag, False, False, True, "")
                    End If
                End If
            End If

            ' The video block also matches against VOICECALL_KEY, so a video session is found by
            ' the same key as a voice session.
            If VIDEOCALL AndAlso xArg.Key.Equals(VOICECALL_KEY) AndAlso xArg.RDV IsNot Nothing AndAlso xArg.RDV.Videochat AndAlso xArg.VideoChatTag.Equals("G") Then

                xArg.RDV.DeActivatePopup()

                If isrdclose Then
                    If VIDEOCALL Then
                        Dim xARG1 As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                        If xARG1 IsNot Nothing AndAlso xARG1.RDV IsNot Nothing AndAlso xARG1.RDV.Videochat AndAlso xARG1.VideoChatTag.Equals("G") Then
                            xARG1.RDV.ActivatePopup(xArg.MuteChatTag, False, True, False, "")
                        End If
                    End If
                End If

                If REMOTEDESK AndAlso Not xArg.Key.Equals(REMOTEDESK_KEY) Then
                    Dim xARG1 As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                    If xARG1 IsNot Nothing AndAlso xARG1.RD IsNot Nothing AndAlso xARG1.RD.RemoteDesktop AndAlso xARG1.RD.Senderr AndAlso xARG1.remotedesktopTag.Equals("G") Then
                        xARG1.RD.ActivatePopup(xArg.MuteChatTag, False, False, True, "")
                    End If
                End If
            End If

            ' Remote-desktop case: after its popup is hidden, a voice popup registered under a
            ' different key is shown again.
            If REMOTEDESK AndAlso xArg.Key.Equals(REMOTEDESK_KEY) AndAlso xArg.RD IsNot Nothing AndAlso xArg.RD.Senderr AndAlso xArg.RD.RemoteDesktop AndAlso xArg.RD.Senderr AndAlso xArg.remotedesktopTag.Equals("G") Then
                xArg.RD.DeActivatePopup()

                If VOICECALL AndAlso Not xArg.Key.Equals(VOICECALL_KEY) Then
                    Dim xARG1 As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                    If xARG1 IsNot Nothing AndAlso xARG1.RDVC IsNot Nothing AndAlso xARG1.RDVC.Voicechat AndAlso xARG1.VoiceChatTag.Equals("G") Then
                        xARG1.RDVC.ActivatePopup(xArg.MuteChatTag, False, True, False, "")
                    End If
                End If

            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the window gains focus. Its steps are ordered so that timers and flashing are
    ''' stopped before the selection and the global CHAT_KEY move to this tab.
    ''' </summary>
    Private Sub ChatMaster_Activated()
        Try
            ' A disposed form can still be reached here, and touching its controls would throw.
            If Me.IsDisposed Then Return

            Dim xArg As ExtendsChatArgs = GetExtendsArg()

            ' With no active tab there is nothing to refresh, so the method leaves before any
            ' timer or the user selection changes.
            If xArg Is Nothing Then Return

            StartRefreshWebbrowserTimer(xArg.Key)

            ' A pending auto-close is cancelled only if its timer is running, so a focused window
            ' does not close under the user.
            If TmrChatclose.Enabled Then
                StopAutoCloseTimer(xArg)
            End If

            FlashWin.StopWin(Me.Handle)

            ' Outside the default view, this window owns the current conversation: the bottom
            ' notification is closed, the user list selection follows this tab, and CHAT_KEY is
            ' set to it.
            If DEFAULTVIEW = False Then
                If MSG_NOTIFY_BOTTOM Then frmMain.CloseNewChatMessageform()
                frmUsers.ChangeUserSelection(xArg.Key, False)
                CHAT_KEY = xArg.Key
            End If

            SetMinSize()

            ' Popup view marks the title label with "M" and turns resizing off.
            If WINDOW_VIEW = WindowViewType.Popup Then
                lblTitle.Tag = "M"
                ENABLE_RESIZE = False
            End If

            ' Paired with DisableDragControls(xArg, False) in ChatMaster_Deactivate.
            DisableDragControls(xArg, True)

            ' Unread messages on this tab move the view to the chat filter tab before
            ' CheckNewMessageExists recomputes the unread state.
            If xArg.NewMessageExists Then
                SwitchToChatFilterTab(xArg)
            End If

            CheckNewMessageExists()

            If DEFAULTVIEW = False Then
                ChangeMinimizedWindowState()
            End If

            ' Focus moves to the send box only when the main window is not the active one.
            If DEFAULTVIEW = False AndAlso Not frmMain.CheckWindowActive("") Then
                SetSendFocus(True)
            End If

        Catch ex As Exception
            LogData("ChatMaster_Activated", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the right popup for the session keyed by xArg2, merging the remote-desktop state into
    ''' the call popup when both share a key. Example: REMOTEDESK is on, REMOTEDESK_KEY equals
    ''' VOICECALL_KEY, and this side sends the desktop. The RD popup is then hidden and the voice
    ''' popup is shown with its fourth argument True, so one popup covers both sessions.
    ''' </summary>
    Public Sub RDPopupInPopupView(xArg2 As ExtendsChatArgs)
        Try
            If VOICECALL AndAlso xArg2.Key.Equals(VOICECALL_KEY) Then
                Dim xARG1 As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                If xARG1 IsNot Nothing AndAlso xARG1.RDVC IsNot Nothing AndAlso xARG1.RDVC.Voicechat AndAlso xARG1.VoiceChatTag.Equals("G") Then
                    ' Same key for desktop and voice: the desktop popup is hidden and its state is
                    ' passed to the voice popup through the REMOTEDESK flag.
                    If REMOTEDESK AndAlso REMOTEDESK_KEY.Equals(VOICECALL_KEY) AndAlso xARG1.RD IsNot Nothing AndAlso xARG1.RD.Senderr Then
                        xARG1.RD.DeActivatePopup()
                        xARG1.RDVC.ActivatePopup(xARG1.MuteChatTag, False, True, REMOTEDESK, xARG1.VoiceChatTag)
                    ElseIf REMOTEDESK AndAlso Not REMOTEDESK_KEY.Equals(VOICECALL_KEY) Then
                        Dim xARG As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                        If xARG IsNot Nothing AndAlso xARG.RD IsNot Nothing AndAlso xARG.RD.Senderr Then
                            xARG.RD.ActivatePopup(xARG.MuteChatTag, False, True, REMOTEDESK, xARG1.VoiceChatTag)
                        End If
                    Else
                        xARG1.RDVC.ActivatePopup(xARG1.MuteChatTag, False, True, False, xARG1.VoiceChatTag)
                    End If
                End If
            ElseIf VIDEOCALL AndAlso xArg2.Key.Equals(VOICECALL_KEY) Then
                Dim xARG1 As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                If xARG1 IsNot Nothing AndAlso xARG1.RDV IsNot Nothing AndAlso xARG1.RDV.Videochat AndAlso xARG1.VideoChatTag.Equals("G") Then
                    ' The video branch mirrors the voice branch but passes True, False as the
                    ' second and third arguments, where the voice branch passes False, True.
                    If REMOTEDESK AndAlso REMOTEDESK_KEY.Equals(VOICECALL_KEY) AndAlso xARG1.RD IsNot Nothing AndAlso xARG1.RD.Senderr Then
                        xARG1.RD.DeActivatePopup()
                        xARG1.RDV.ActivatePopup(xARG1.MuteChatTag, True, False, REMOTEDESK, xARG1.VoiceChatTag)
                    ElseIf REMOTEDESK AndAlso Not REMOTEDESK_KEY.Equals(VOICECALL_KEY) Then
                        Dim xARG As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                        If xARG IsNot Nothing AndAlso xARG.RD IsNot Nothing AndAlso xARG.RD.Senderr Then
                            xARG.RD.ActivatePopup(xARG.MuteChatTag, True, False, REMOTEDESK, xARG1.VoiceChatTag)
                        End If
                    Else
                        xARG1.RDV.ActivatePopup(xARG1.MuteChatTag, False, True, False, xARG1.VoiceChatTag)
                    End If
                End If

            ElseIf REMOTEDESK AndAlso xArg2.Key.Equals(REMOTEDESK_KEY) Then
                Dim xARG1 As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                If xARG1 IsNot Nothing AndAlso xARG1.RD IsNot Nothing AndAlso xARG1.RD.RemoteDesktop AndAlso xARG1.RD.Senderr AndAlso xARG1.remotedesktopTag.Equals("G") Then
                    ' Remote-desktop-only case: the current VIDEOCALL and VOICECALL flags are
                    ' passed so the popup can show which calls are active.
                    xARG1.RD.ActivatePopup(xARG1.MuteChatTag, VIDEOCALL, VOICECALL, True, xARG1.VoiceChatTag)
                End If
            End If
            ' These steps run whichever branch was taken: the pro popup voice state is refreshed
            ' for xArg2's key, and then a clear of that popup is queued.
            If xArg2 IsNot Nothing Then
                RefreshRDProPopupVoice(xArg2.Key, xArg2.VoiceChatTag)
            End If
            QueueRDProPopupClear()
        Catch ex As Exception
            LogData("RDPopupInPopupView", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Puts the window back at the stored CHAT_LEFT, CHAT_TOP, CHAT_WIDTH and CHAT_HEIGHT. CInt
    ''' rounds them to whole pixels, and the method does nothing in the default view.
    ''' </summary>
    Private Sub Normalwindowstate()
        Try
            If _defaultView = False Then
                Me.Location = New Point(CInt(CHAT_LEFT), CInt(CHAT_TOP))
                Me.Left = CInt(CHAT_LEFT)
                Me.Top = CInt(CHAT_TOP)
                Me.Width = CInt(CHAT_WIDTH)
                Me.Height = CInt(CHAT_HEIGHT)
            End If
        Catch ex As Exception
            LogData("Normalwindowstate", ex)
        End Try
    End Sub
    ''' <summary>
    ''' On losing focus, the typed draft is saved into the tab state and the recent tab is updated
    ''' with it. An empty send box is not written, so a draft saved earlier is left in place.
    ''' </summary>
    Private Sub ChatMaster_Deactivate()
        Try
            If _defaultView = False Then
                Dim xArg As ExtendsChatArgs = GetExtendsArg()
                DisableDragControls(xArg, False)
                If Not String.IsNullOrEmpty(txtSend.Text) AndAlso xArg IsNot Nothing Then
                    ' The text is saved only when the send box is not bound to a key (_sendBoxKey
                    ' empty) or is bound to this tab's key, so text typed for another tab is not
                    ' stored as this tab's draft.
                    If String.IsNullOrEmpty(_sendBoxKey) OrElse String.Equals(_sendBoxKey, xArg.Key) Then
                        xArg.SendBox = txtSend.Text
                        ChangeDraftmsginRecentTab(xArg, xArg.Key, xArg.SendBox, False)
                    End If
                End If
            End If

        Catch ex As Exception
            LogData("ChatMaster_Deactivate", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prepares the browser control. The document must be written before DomDocument is read into
    ''' _htmlDocument and before the stylesheet is loaded; only then is the tab registered with
    ''' ICHAT_TABS.
    ''' </summary>
    Private Sub ChatMaster_Initiate()
        Try

            RemoveWebbrowserControlHandler()
            BrowserControlDocumentWrite()
            _htmlDocument = TryCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2)
            LoadStyleSheet(webChat)
            ' The scripting object is assigned only when none is set, so an object already in
            ' place is not replaced.
            If webChat.ObjectForScripting Is Nothing Then webChat.ObjectForScripting = ChatScript

            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me.Key)
            ICHAT_TABS.AddWebChatTab(Me, xArg, True)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Compact view only: builds the send-box font from the chat font settings. Each style is added
    ''' as a flag unless its setting is the neutral word. Example: bold "Bold", italic "Normal" and
    ''' underline "underline" give Bold Or Underline. The size is read as pixels, and a size that is
    ''' not numeric makes Convert.ToSingle throw; the error is logged and the old font is kept.
    ''' </summary>
    Public Sub GetRTFHtmlHeaderStyle()
        Dim styles As FontStyle
        Try

            If COMPACT_CHAT_VIEW = False Then Return

            If CHAT_FONT_BOLD.Equals("Normal") = False Then styles = styles Or FontStyle.Bold
            If CHAT_FONT_ITALIC.Equals("Normal") = False Then styles = styles Or FontStyle.Italic
            If CHAT_FONT_UNDERLINE.Equals("none") = False Then styles = styles Or FontStyle.Underline
            txtSend.Font = New Font(CHAT_FONT_NAME, Convert.ToSingle(CHAT_FONT_SIZE), styles, GraphicsUnit.Pixel)

            SetSendBoxForeColor()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the compact-view font CSS to the chat document as a new stylesheet. Before that, a
    ''' black or "#D4D4D4" CHAT_FONT_COLOR is replaced with the template's fore color. The hex
    ''' values are compared case-sensitively; only "black" is lowercased first.
    ''' </summary>
    Public Sub AppendFontStyleCompactView()
        Try

            If CHAT_FONT_COLOR = "#000000" OrElse CHAT_FONT_COLOR = "#D4D4D4" OrElse CHAT_FONT_COLOR.ToLower = "black" Then
                CHAT_FONT_COLOR = ColorTranslator.ToHtml(Template.FORE_COLOR)
            End If

            Dim doc As IHTMLDocument2 = CType(webChat.Document.DomDocument, IHTMLDocument2)
            ' The stylesheet is inserted at index styleSheets.length, after all existing sheets,
            ' so its rules win over earlier rules of equal specificity.
            Dim style As Object = CType(doc.createStyleSheet("", doc.styleSheets.length), IHTMLStyleSheet2)
            style.cssText = HtmlHelper.GetFontCSSCompactView()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Compact view uses the configured chat color, after the same black and "#D4D4D4"
    ''' substitution, which also rewrites the global CHAT_FONT_COLOR. Other views always use the
    ''' template's fore color.
    ''' </summary>
    Private Sub SetSendBoxForeColor()
        Try
            If COMPACT_CHAT_VIEW Then
                If CHAT_FONT_COLOR = "#000000" OrElse CHAT_FONT_COLOR = "#D4D4D4" OrElse CHAT_FONT_COLOR.ToLower = "black" Then
                    CHAT_FONT_COLOR = FromColor(Template.FORE_COLOR)
                End If
                txtSend.ForeColor = ColorTranslator.FromHtml(CHAT_FONT_COLOR)
            Else
                txtSend.ForeColor = Template.FORE_COLOR
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Replaces menu, label and tooltip text with the output of ChangeLanguageForText. For English
    ''' it returns at once, because the designer text is already English.
    ''' </summary>
    Public Sub ChangeChatLanguage()
        Try

            If OM_LANGUAGE.Equals("English") Then Return

            Me.mnuCloseOtherTab.Text = ChangeLanguageForText("Close Other Tabs")
            Me.mnuCloseTab.Text = ChangeLanguageForText("Close Tab")
            Me.mnuAllowEnter.Text = ChangeLanguageForText("Allow Enter")
            Me.mnuAIBot.Text = ChangeLanguageForText("Improve Reply")
            Me.mnuNewReminder.Text = ChangeLanguageForText("New Meeting")
            Me.mnuNewTask.Text = ChangeLanguageForText("New Task")
            Me.mnuNewLeave.Text = ChangeLanguageForText("New Leave Request")
            Me.lblSearchStatus.Text = ChangeLanguageForText("No Matches Found!")
            Me.mnuEarlierMessage.Text = ChangeLanguageForText("Load Earlier Messages")

            ToolTip1.SetToolTip(Me.picChatTab, ChangeLanguageForText("Chat Tab"))
            ToolTip1.SetToolTip(Me.lblViewLog, ChangeLanguageForText("View Log"))
            ToolTip1.SetToolTip(Me.picVideoconference, ChangeLanguageForText("Video Conference"))
            ToolTip1.SetToolTip(Me.picSmiley, ChangeLanguageForText("Smiley"))
            ToolTip1.SetToolTip(Me.picAcknowledgment, ChangeLanguageForText("Acknowledgment Message"))
            ToolTip1.SetToolTip(Me.picVoiceChat, ChangeLanguageForText("Voice Call"))
            ToolTip1.SetToolTip(Me.picSeal, ChangeLanguageForText("Off-the-Record"))
            ToolTip1.SetToolTip(Me.picPresetMessage, ChangeLanguageForText("Preset Messages"))
            ToolTip1.SetToolTip(Me.picBuzz, ChangeLanguageForText("Buzz"))
            ' The shortcut hint and the "..." suffixes below are added outside the translation, so
            ' they appear the same in every language.
            ToolTip1.SetToolTip(picScreenClipper, String.Format("{0} (Ctrl+S)", ChangeLanguageForText("Screen Clipper")))
            ToolTip1.SetToolTip(Me.picText, ChangeLanguageForText("Font"))
            ToolTip1.SetToolTip(Me.picFileSend, ChangeLanguageForText("Send File"))
            ToolTip1.SetToolTip(Me.picViewDesktop, ChangeLanguageForText("Share Desktop/Screen"))
            ToolTip1.SetToolTip(Me.picViewDesktopTest, ChangeLanguageForText("Remote Desktop"))
            ToolTip1.SetToolTip(Me.picVideoChat, ChangeLanguageForText("Video Call"))
            ToolTip1.SetToolTip(Me.picMicMute, ChangeLanguageForText("Mic Mute"))
            ToolTip1.SetToolTip(Me.picAudioRec, ChangeLanguageForText("Voice Record"))

            txtSearchLog.Text = ChangeLanguageForText("Search")

            mnuCopyReceive.Text = ChangeLanguageForText("Copy")
            mnuShowToolbar.Text = ChangeLanguageForText("Show Toolbar")
            mnuCopyLastMessage.Text = ChangeLanguageForText("Copy Last Message")
            mnuPrint.Text = ChangeLanguageForText("Print")
            mnuEditMessage.Text = ChangeLanguageForText("Edit Message")
            mnuDeleteMessage.Text = ChangeLanguageForText("Delete Message")
            mnuSendAcknowledgedMessage.Text = ChangeLanguageForText("Send Acknowledgment")
            mnuAcknowledgeMessage.Text = ChangeLanguageForText("Acknowledge Message")
            mnuQuoteSelection.Text = ChangeLanguageForText("Reply with Quote")
            mnuReplyMessage.Text = ChangeLanguageForText("Reply Message")
            mnuReplyPrivately.Text = ChangeLanguageForText("Reply Privately")
            mnuOpenChat.Text = ChangeLanguageForText("Open Chat")
            mnuReactMessage.Text = ChangeLanguageForText("React Message")
            mnuReminderMessage.Text = ChangeLanguageForText("Reminder Message")
            mnuPinMessage.Text = ChangeLanguageForText("Pin Message")
            mnuUnpinMessage.Text = ChangeLanguageForText("Unpin Message")
            mnuGoToMessage.Text = ChangeLanguageForText("Go To Message")
            mnuForwardMessage.Text = String.Concat(ChangeLanguageForText("Forward Message"), "...")
            mnuSelectMessages.Text = ChangeLanguageForText("Select Messages")
            mnuOpenFileFolder.Text = ChangeLanguageForText("Open Folder")
            mnuMoveFile.Text = ChangeLanguageForText("Move File")
            mnuSelectAllChat.Text = ChangeLanguageForText("Select All")
            mnuViewLog.Text = ChangeLanguageForText("View Log")
            mnuSendClipboardImage.Text = ChangeLanguageForText("Send Clipboard Image")
            mnuToday.Text = ChangeLanguageForText("Today")
            mnuCustom.Text = ChangeLanguageForText("Custom...")
            mnuYesterday.Text = ChangeLanguageForText("From Yesterday")
            mnuLast3Days.Text = ChangeLanguageForText("Last 3 Days")
            mnuLast7Days.Text = ChangeLanguageForText("Last 7 Days")
            mnuLast1Month.Text = ChangeLanguageForText("Last 1 Month")
            mnuLast3Months.Text = ChangeLanguageForText("Last 3 Months")
            mnuToday1.Text = ChangeLanguageForText("Today")
            mnuYesterday1.Text = ChangeLanguageForText("From Yesterday")
            mnuLast3Days1.Text = ChangeLanguageForText("Last 3 Days")
            mnuLast7Days1.Text = ChangeLanguageForText("Last 7 Days")
            mnuLast1Month1.Text = ChangeLanguageForText("Last 1 Month")
            mnuLast3Months1.Text = ChangeLanguageForText("Last 3 Months")
            mnuAllHistory.Text = ChangeLanguageForText("All")
            mnuAllLog.Text = ChangeLanguageForText("All")
            mnuCutSend.Text = ChangeLanguageForText("Cut")
            mnuCopySend.Text = ChangeLanguageForText("Copy")
            mnuPasteSend.Text = ChangeLanguageForText("Paste")
            mnuDeleteSend.Text = ChangeLanguageForText("Delete")
            mnuSelectAllSend.Text = ChangeLanguageForText("SelectAll")

            mnuPresetMessages.Text = ChangeLanguageForText("Preset Messages")
            mnustarredmsg.Text = ChangeLanguageForText("Star this Message")
            mnuCreateAsTask.Text = ChangeLanguageForText("Create As Task") & "..."

            mnuUsers.Text = ChangeLanguageForText("Users") & "..."
            mnuChatGroups.Text = ChangeLanguageForText("Groups")
            mnuGroups.Text = ChangeLanguageForText("Departments")
            mnuOutputDrive.Text = ChangeLanguageForText("Output Drive")
            mnuMyComputerFiles.Text = ChangeLanguageForText("My Computer Files")

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Loads a date range of chat log while the page's own scrolling is turned off.
    ''' Application.DoEvents lets the browser handle pending messages before resetscroll runs
    ''' against the new content. Months defaults to 1 here.
    ''' </summary>
    Private Sub GetChatLogforDate(xArg As ExtendsChatArgs, chatKey As String, startdate As DateTime, enddate As DateTime, Optional months As Integer = 1)
        Try

            webChat.Document.InvokeScript("disablechatscroll", New String() {xArg.Key})
            GetChatLogforDate(xArg, New ChatLogArg With {.ChatKey = chatKey, .StartDate = startdate, .EndDate = enddate, .Months = months})
            Application.DoEvents()
            webChat.Document.InvokeScript("resetscroll", New String() {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Gallery counterpart of GetChatLogforDate, without any scroll handling; Months defaults to 0,
    ''' not 1.
    ''' </summary>
    Private Sub GetGalleryLogforDate(xArg As ExtendsChatArgs, chatKey As String, startdate As DateTime, enddate As DateTime, Optional months As Integer = 0)
        Try
            GetGalleryLogforDate(xArg, New ChatLogArg With {.ChatKey = chatKey, .StartDate = startdate, .EndDate = enddate, .Months = months})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the tab with recent group chat history, or with history around a searched message when
    ''' SearchMessageID is set. Rows and the subject row come back through ByRef arguments, are
    ''' rendered to HTML in one pass, and are then appended and scrolled.
    ''' </summary>
    Public Sub GetGroupChatLogforRecentTab(xArg As ExtendsChatArgs)

        Try
            Dim chatlog As List(Of UserLog)
            Dim user As UserLog

            If Not String.IsNullOrEmpty(xArg.SearchMessageID) Then
                OMLOGDB.GetGroupChatSearchLogAndSubject(xArg.Key, chatlog, user, xArg.SearchMessageDate)
            Else
                OMLOGDB.GetGroupChatRecentLogAndSubject(xArg.Key, chatlog, user)
            End If

            ' With no rows the method returns before the page or ActivatedShowPreviousMessages is
            ' touched.
            If chatlog Is Nothing OrElse chatlog.Count = 0 Then Return

            Dim xHistoryFirstMessageDate As DateTime = xArg.HistoryFirstMessageDate
            Dim xHistoryFirstMessageID As String = xArg.HistoryFirstMessageID
            Dim count As Integer = 0
            Dim firstmessage As String = String.Empty
            Dim firstMessageTime As DateTime = New DateTime(1900, 1, 1)
            Dim firstMessageUnread As Boolean
            Dim completed As Boolean = False
            ' The flag is read and then reset, so its effect lasts for only one load.
            Dim previousActive As Boolean = xArg.ActivatedShowPreviousMessages
            Dim previouslogs As New StringBuilder
            xArg.ActivatedShowPreviousMessages = False

            Dim pageLimit As Integer = 200

            ' A missing document is written and styled first, so the DOM reference below is never
            ' taken from a document that does not exist.
            If webChat.Document Is Nothing Then
                BrowserControlDocumentWrite()
                LoadStyleSheet()
            End If
            _htmlDocument = TryCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2)

            ' The subject row, when returned, is put at the top of the log.
            If user IsNot Nothing Then chatlog.Insert(0, user)

            ' chatlog was checked as non-empty above, so this block always runs. firstMessageTime
            ' ends up as the CreatedTime of the last row, overwriting the value taken from row 0.
            ' IsUnread.Value throws if that row has no unread value, and the catch then abandons
            ' the load.
            If chatlog IsNot Nothing AndAlso chatlog.Count > 0 Then
                If String.IsNullOrEmpty(firstmessage) Then
                    firstmessage = chatlog(0).MessageID
                    firstMessageTime = OM.Common.Modcommon.ToDateTime(chatlog(0).CreatedTime)
                End If
                firstMessageTime = OM.Common.Modcommon.ToDateTime(chatlog(chatlog.Count - 1).CreatedTime)
                firstMessageUnread = chatlog(chatlog.Count - 1).IsUnread.Value
                previouslogs.Append(AppendChatLogs(xArg, chatlog, False, False))
                count = chatlog.Count
            End If
            If chatlog IsNot Nothing AndAlso chatlog.Count > 0 Then
                chatlog.Clear()
                chatlog = Nothing
            End If

            If count <> 0 Then

                ' A normal load clears the body and inserts the top loading image. When the
                ' previous-messages flag was set, the existing body is kept and the new HTML is
                ' appended to it.
                If Not previousActive Then
                    ICHAT_TABS.ClearBody(Me, xArg)
                    InsertTopLoadingImage(xArg)
                End If
            End If

            AppendHtml(xArg.Key, previouslogs.ToString, "")

            If Not String.IsNullOrEmpty(xArg.SearchMessageID) Then
                ScrollToSearchElement(xArg)
            Else
                ScrollToBottom(xArg, False, False)
            End If

            ' 1900 marks "no time found". Example: a last row from yesterday gives DateDiff 1, so
            ' manualscrollwindow runs; a row from today gives 0, and it does not.
            If firstMessageTime.Year > 1900 Then
                If DateDiff(DateInterval.Day, firstMessageTime.Date, Now.Date) > 0 Then
                    webChat.Document.InvokeScript("manualscrollwindow", New String() {xArg.Key})
                End If
            End If

            previouslogs.Clear()
        Catch ex As Exception
            LogData("GetChatLogforDate", ex)
        End Try

    End Sub

End Class
