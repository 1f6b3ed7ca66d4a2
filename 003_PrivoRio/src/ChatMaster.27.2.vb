' Partial ChatMaster form logic that drives the embedded chat web page (webChat) through named
' script calls with string arguments. It scrolls to and acknowledges messages, applies theme and
' bubble styling, picks the recent chat tool icon, draws a custom caret in txtSend, and opens the
' file gallery. Per-chat state lives in ExtendsChatArgs objects looked up by chat key, and history
' must be loaded into the page before a scroll script can find an element. Nearly every method
' catches exceptions and passes them to LogData instead of rethrowing.
#Region " Imports "
Imports OM
Imports OM.Common
#End Region

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Public Methods"

    ''' <summary>
    ''' Scrolls the chat to the given message.
    ''' </summary>
    ''' <param name="messageID">The message identifier.</param>
    ''' <param name="chatKey">The chat key.</param>
    ''' <param name="times">The times.</param>
    Public Sub FocusToMessage(ByVal messageID As String, ByVal chatKey As String, ByVal times As Short,
                              Optional ByVal replyID As String = "", Optional ByVal replyParentMessageDate As Date = #1/1/1900#)
        ' While times is below 6, the method loads the matching history and hands scrolling to the
        ' page script, returning early for chat rooms or when the history type is not All.
        ' Otherwise it marks the message as viewed, updates acknowledgements, and, if a reply
        ' parent date was given, reloads history around that date before scrolling.
        Try
            ' An unknown chat key ends the method with no effect.
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            If xArg Is Nothing Then
                Return
            End If
            Dim alreadyLoad As Boolean
            If times < 6 Then
                Dim fullDate As String = String.Empty
                ' The default #1/1/1900# means no parent date was supplied, so only a later year
                ' is formatted; otherwise the script receives an empty date string.
                If replyParentMessageDate.Year > 1900 Then
                    fullDate = ToStandardDateString(replyParentMessageDate)
                End If
                ' Chat rooms load their own history (second argument False) before the script is
                ' asked to scroll to the element.
                If xArg.IsChatRoom Then
                    LoadChatRoomHistoryLogs(xArg, False)
                    webChat.Document.InvokeScript("scrolltoelement", New [String]() {messageID, chatKey, times.ToString(), replyID, fullDate})
                    alreadyLoad = True
                    Return
                End If
                ' When the history type is not All, the message may not be in the page yet, so
                ' logs are loaded from the stored HistoryFromDate and HistoryFirstMessageID first.
                If xArg.ChatHistoryType <> ChatHistoryType.All Then
                    'need for load history before focus message
                    LoadSmoothChatLogs(xArg, xArg.HistoryFromDate, xArg.HistoryFirstMessageID, False, False, False)
                    webChat.Document.InvokeScript("scrolltoelement", New [String]() {messageID, chatKey, times.ToString(), replyID, fullDate})
                    alreadyLoad = True
                    Return
                End If
            End If

            If Not alreadyLoad Then
                ' Page element ids are "c_" plus the message id (see
                ' CheckMessageExistsInWebbrowser), so the prefix is stripped for database calls;
                ' for example "c_42" becomes "42".
                messageID = messageID.Replace("c_", "")
                ' Group chats record the viewed acknowledgement against the chat key, and
                ' one-to-one chats against the user id derived from it.
                If xArg.IsGroupChat Then
                    OMLOGDB.UpdateGroupChatViewedAcknowledgeMessage(chatKey, messageID)
                Else
                    OMLOGDB.UpdateViewedAcknowledgeMessage(UserID(chatKey), messageID)
                End If
                ' The acknowledgement is updated in each month table returned; a Nothing result
                ' skips this step.
                Dim tablelogs As List(Of OM.OMDB.DTO.TableLog) = OMLOGDB.GetLastTwoMonthTables()
                If tablelogs IsNot Nothing Then
                    For Each table In tablelogs
                        MessageAcknowledgement.UpdateAcknowledgement(DirectCast(Me, ChatMaster), xArg, messageID, table.MonthTableName, True)
                    Next
                End If
                ' The search target is stored on xArg, logs are reloaded around the parent date,
                ' and the scroll uses the re-prefixed "c_" id with only three arguments.
                If replyParentMessageDate.Year > 1900 Then
                    xArg.SearchMessageId = messageID
                    xArg.SearchMessageDate = Common.ToFullDate(replyParentMessageDate)
                    LoadSmoothChatLogs(xArg, replyParentMessageDate, messageID, True, False, False)
                    webChat.Document.InvokeScript("scrolltoelement", New [String]() {String.Format("c_{0}", messageID), chatKey, times.ToString()})
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only if an element with id "c_" plus messageID is in the page; any exception,
    ''' such as a document that is not ready, is swallowed and yields False.
    ''' </summary>
    Public Function CheckMessageExistsInWebbrowser(messageID As String) As Boolean
        Try
            Dim htmlElement As HtmlElement = webChat.Document.GetElementById(String.Format("c_{0}", messageID))
            If htmlElement IsNot Nothing Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    Private Sub mnuOpenFileFolder_Click(sender As Object, e As EventArgs) Handles mnuOpenFileFolder.Click
        Try
            ' Only a selected message that exists, is valid and is a file continues; its Content
            ' is passed as the file to open.
            Dim args As SelectMessageArg = GetSelectMessageDetails(False)
            If _
                args Is Nothing OrElse Not args.IsValid OrElse
                Not args.IsFile Then Return
            HtmlHelper.OpenFile(args.Content, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuMoveFile_Click(sender As Object, e As EventArgs) Handles mnuMoveFile.Click
        Try
            ' Uses the same guard as the open-folder menu, then hands the file content to
            ' HtmlHelper.MoveFile.
            Dim args As SelectMessageArg = GetSelectMessageDetails(False)
            If _
                args Is Nothing OrElse Not args.IsValid OrElse
                Not args.IsFile Then Return
            HtmlHelper.MoveFile(args.Content)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DisplayIE9AlertMessage()
        Try
            If IE_VERSION >= 9 Then Return
            If WINDOW_VIEW = ChatWindowView.Single Then
                Dim notify As New MessageNotification("For Tab View Internet Explorer 9+ is required. Switching to Pop-up View.",
                                                      "", ALERTCOUNT, Nothing, Nothing, False, False, False, False, "", "", False, "", "", False, False)
                notify.Notify(True)
                ToDoIntervalTask.Add("SwitchWindowView", AddressOf SwitchToPopupView, 1)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SwitchToPopupView()
        Try
            ' Persists "Popup" as the display option through frmUsers.
            frmUsers.SaveDisplayOptions("Popup", "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tag holds three pipe-separated fields: message id, chat key, and a date string. For example,
    ''' Tag "42|k|d" scrolls to element "c_42" in chat "k", with times "6" and an empty reply id. A
    ''' Tag with fewer than three fields throws, and the exception is logged.
    ''' </summary>
    Private Sub picReplyMsgArrow_Click(sender As Object, e As EventArgs) Handles picReplyMsgArrow.Click
        Try
            ' The arrow is hidden and the flag on the current chat args is cleared before
            ' scrolling.
            picReplyMsgArrow.Visible = False
            GetXArg().IsReplyMsgArrow = False
            Dim s As String() = Split(picReplyMsgArrow.Tag, "|")
            webChat.Document.InvokeScript("scrolltoelement", New [String]() {String.Format("c_{0}", s(0)), s(1), 6.ToString(), "", s(2)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub picArrowBlink_Click(sender As Object, e As EventArgs) Handles picArrowBlink.Click
        Try
            picArrowBlink.Visible = False
            ' Hides the blinking arrow, scrolls the current chat to the bottom and returns focus
            ' to the send box.
            ScrollToBottom(GetExtendsArg(), False, False)
            SetSendFocus(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called when [theme change].
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            ' A disposed form can still receive the theme event, so it only detaches its handlers
            ' and stops.
            If IsDisposed Then
                RemoveControlsHandler(Nothing)
                Return
            End If
            ' Order: theme image (which also rebuilds the body class), form colors, stylesheet,
            ' then the reply/forward bar color.
            SetThemeImage()
            SetBgColor()
            AppendStyleSheet()
            If _replyControl IsNot Nothing Then
                ' IIf evaluates both color calls and then picks the forward color when the bar
                ' shows a forwarded message, or the reply color otherwise.
                _replyControl.SetColor(IIf(_replyControl.IsForwardMessage, ICHAT_DESIGN.GetForwardMessageColor(True), ICHAT_DESIGN.GetReplyMessageColor(True)))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called when [chat bubble change].
    ''' </summary>
    ''' <param name="oldClass">The old class.</param>
    ''' <param name="newClass">The new class.</param>
    Private Sub OnChatBubbleChange(oldClass As String, newClass As String)
        Try
            ' Exactly one branch runs: if either class is non-empty, the body class is rebuilt; if
            ' both are empty, only the font style is appended.
            If (Not String.IsNullOrEmpty(oldClass)) OrElse (Not String.IsNullOrEmpty(newClass)) Then
                SetBodyClassName()
            End If
            If String.IsNullOrEmpty(oldClass) AndAlso String.IsNullOrEmpty(newClass) Then
                AppendFontStyle()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the theme image.
    ''' </summary>
    Private Sub SetThemeImage()
        Try
            ' With no template file, abspath stays empty and that empty path is what the page
            ' script receives.
            Dim abspath As String = String.Empty
            If Not String.IsNullOrEmpty(Template.TEMPLATE_FILE_NAME) Then
                abspath = ToAbsPath(IO.Path.Combine(THEME_PATH, Template.TEMPLATE_FILE_NAME))
            End If
            ' Rebuilds the body class first, so "custom-theme" matches the current template before
            ' the image is set.
            SetBodyClassName()
            webChat.Document.InvokeScript("setthemeimage", New [String]() {abspath})
            ' The same embedded image is sent to both the "load" and "top_load" icons.
            Dim imgload As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"))
            webChat.Document.InvokeScript("changeloadicon", New [String]() {"load", imgload})
            webChat.Document.InvokeScript("changeloadicon", New [String]() {"top_load", imgload})
            SingleViewDisplayNewMessageNotification()
            If DEFAULTVIEW Then
                ' The plugin container is resized only in DEFAULTVIEW.
                ResizePluginContainer(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the name of the body class.
    ''' </summary>
    Private Sub SetBodyClassName()
        Try
            ' Builds one space-separated class list from theme flags and bubble settings. For
            ' example, with a dark custom theme, style "s1", send "b-gfull", receive "r" and an
            ' empty shadow, the result is "dark-theme custom-theme s1 b-gbottom b-gfull r". Trim
            ' removes only leading and trailing spaces, so empty middle parts can leave double
            ' spaces inside.
            Dim bodiclassname As String = String.Empty
            If Template.IS_DARK_THEME Then
                bodiclassname = "dark-theme"
            End If
            If Not String.IsNullOrEmpty(Template.TEMPLATE_FILE_NAME) Then
                bodiclassname &= " custom-theme"
            End If
            Dim receiveColor As String = CHAT_BUBBLE_RECEIVE_COLOR
            Dim sendColor As String = CHAT_BUBBLE_SEND_COLOR
            ' Null colors become empty strings so the IndexOf calls below cannot throw.
            If receiveColor Is Nothing Then
                receiveColor = String.Empty
            End If
            If sendColor Is Nothing Then
                sendColor = String.Empty
            End If
            ' A "-gfull" color gets a matching "-gbottom" class placed in front of it; Replace
            ' changes every occurrence.
            If receiveColor.IndexOf("-gfull") > -1 Then
                receiveColor = String.Format("{0} {1}", receiveColor.Replace("-gfull", "-gbottom"), receiveColor)
            End If
            If sendColor.IndexOf("-gfull") > -1 Then
                sendColor = String.Format("{0} {1}", sendColor.Replace("-gfull", "-gbottom"), sendColor)
            End If

            bodiclassname = String.Format("{0} {1} {2} {3} {4}", bodiclassname, CHAT_BUBBLE_STYLE, sendColor, receiveColor, CHAT_BUBBLE_SHADOW).Trim()
            If IS_SINGLE_WINDOW_VIEW Then
                bodiclassname &= " single-view"
            End If
            webChat.Document.InvokeScript("setbodyclassname", New [String]() {bodiclassname})
            ' Chat tabs are resized only outside single-window view.
            If Not IS_SINGLE_WINDOW_VIEW Then
                webChat.Document.InvokeScript("resizechattabs")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AppendBodyClassName(oldClass As String, newClass As String)
        Try
            ' Passes both class names unchanged to the page script.
            webChat.Document.InvokeScript("appendbodyclassname", New [String]() {oldClass, newClass})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds or removes the "chat-blur" class on the panel body for xArg.Key; a Nothing xArg throws,
    ''' and the exception is logged.
    ''' </summary>
    Public Sub SetChatBlurToBodyClass(ByVal xArg As ExtendsChatArgs, ByVal isSet As Boolean)
        Try
            Const blurClass As String = "chat-blur"
            Dim scriptName As String
            If isSet Then
                scriptName = "addclasspanelbody"
            Else
                scriptName = "removeclasspanelbody"
            End If

            webChat.Document.InvokeScript(scriptName, New [String]() {xArg.Key, blurClass})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the color of the send box.
    ''' </summary>
    Private Sub SetSendBoxColor()
        ' ResumeLayout sits outside the Try, so layout resumes even if a color assignment fails.
        SuspendLayout()
        Try
            pnlSendContainer.BackColor = Template.CHAT_SENDBOX_COLOR
            pnlReceive.BackColor = Template.CHAT_BG_COLOR
            SplitterEX1.BackColor = Template.CHAT_TOOLBAR_LINE_COLOR
            SplitterEX1.MainColor = Template.BACKGROUND_COLOR
            SplitterEX1.MainColor = Template.CHAT_BG_COLOR
            pnlChatTool.BackColor = Template.CHAT_TOOLBAR_COLOR
            pnlChatToolContainer.BackColor = Template.CHAT_TOOLBAR_COLOR
            picMore.BackColor = Template.CHAT_TOOLBAR_COLOR
            pnlMoreIcons.BackColor = Template.CHAT_TOOLBAR_COLOR
            lblChatStatus.BackColor = Template.CHAT_TOOLBAR_COLOR
            lblCallCancel.BackColor = Template.CHAT_TOOLBAR_COLOR
            lblspellcheck.BackColor = Template.CHAT_TOOLBAR_COLOR
            txtSend.BackColor = Template.BACKGROUND_COLOR
            txtSend.BackColor = Template.CHAT_BG_COLOR
            txtSend.ForeColor = Template.FORE_COLOR
            reqPanel.BackColor = Template.BACKGROUND_COLOR
            pnlPluginContainer.BackColor = Template.CHAT_BG_COLOR
            pnlViewLog.BackColor = Template.BACKGROUND_COLOR
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' Group chats rerun GroupChatDisableSend after recoloring the send area.
            If xArg IsNot Nothing AndAlso xArg.IsGroupChat Then
                ICHAT_TABS.GroupChatDisableSend(Me, xArg)
            End If
            ' The request panel refreshes its accept image only when one exists.
            If _req IsNot Nothing Then
                _req.SetAcceptImage()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        ResumeLayout()
    End Sub

    ''' <summary>
    ''' Sets the background color.
    ''' </summary>
    Public Overloads Sub SetBgColor()
        Try
            ' Applies the base form colors from the template and then the send box colors; the
            ' last argument is an empty string.
            MyBase.SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR2, Template.POPUP_INACTIVE_BG_COLOR, "")
            SetSendBoxColor()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ChatPanel_ClientSizeChanged(sender As Object, e As EventArgs) Handles ChatPanel.ClientSizeChanged
        Try
            ' Re-docks the chat panel to Fill on each size change and redraws the users grid on
            ' frmUsers.
            ChatPanel.Dock = DockStyle.Fill
            frmUsers.dgvUsers.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Private Methods"

    Private Sub ChatToolOptionsClick(sender As Object, e As EventArgs) _
        Handles picVoiceChat.Click,
                picPresetMessage.Click,
                picBuzz.Click,
                picVideoconference.Click,
                picSeal.Click,
                picFileSend.Click,
                picViewDesktop.Click,
                picVideoChat.Click,
                picAudioRec.Click,
                picAcknowledgment.Click,
                picScreenClipper.Click
        Try
            ' Maps the clicked picture to a ChatToolsType by control name. picVoiceChat and any
            ' unmatched sender keep the default VOICE_CHAT.
            Dim toolType As ChatToolsType = ChatToolsType.VOICE_CHAT
            Dim picName = CType(sender, PictureBox).Name
            If picName = picScreenClipper.Name Then
                toolType = ChatToolsType.SCREEN_CLIPPER
            ElseIf picName = picSeal.Name Then
                toolType = ChatToolsType.OTR
            ElseIf picName = picVideoconference.Name Then
                toolType = ChatToolsType.VIDEO_CONFERENCE
            ElseIf picName = picPresetMessage.Name Then
                toolType = ChatToolsType.PRESET_MESSAGE
            ElseIf picName = picBuzz.Name Then
                toolType = ChatToolsType.BUZZ
            ElseIf picName = picAcknowledgment.Name Then
                toolType = ChatToolsType.ACKNOWLEDGE_MESSAGE
            ElseIf picName = picFileSend.Name Then
                toolType = ChatToolsType.FILE_SEND
            ElseIf picName = picViewDesktop.Name Then
                toolType = ChatToolsType.SHARE_SCREEN
            ElseIf picName = picVideoChat.Name Then
                toolType = ChatToolsType.VIDEO_CHAT
            ElseIf picName = picAudioRec.Name Then
                toolType = ChatToolsType.AUDIO_RECORD
            End If

            ' CStr of the enum gives its numeric value as text, which DisplayChatToolRecentIcon
            ' reads back with Val. The value is kept in CHAT_TOOL_RECENT and also saved to user
            ' settings.
            CHAT_TOOL_RECENT = CStr(toolType)
            UserSettings.SetChatToolRecentOption(New ChatToolOptions With {.ChatToolRecent = CStr(toolType)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Displays the chat tool recent icon.
    ''' </summary>
    ''' <param name="xArg">The ExtendsChatArgs object.</param>
    Private Sub DisplayChatToolRecentIcon(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Return
            ' The value is loaded from settings only when nothing is cached; an empty result means
            ' no recent tool, so no icon is added.
            If CHAT_TOOL_RECENT Is Nothing Then
                CHAT_TOOL_RECENT = UserSettings.GetChatToolRecentOption().ChatToolRecent
            End If
            If String.IsNullOrEmpty(CHAT_TOOL_RECENT) Then
                Return
            End If
            Dim pic As PictureBox = Nothing
            ' Val returns 0 for non-numeric text, and the result is compared as a Double with each
            ' enum value.
            Dim toolType As Double = Val(CHAT_TOOL_RECENT)
            If toolType = CDbl(ChatToolsType.SCREEN_CLIPPER) Then
                pic = picScreenClipper
            ElseIf toolType = CDbl(ChatToolsType.OTR) Then
                ' The seal icon is used only when confidential messages are enabled, the chat is
                ' not already sealed, the client is a manager, and the chat is one-to-one.
                If (ENABLE_CONFIDENTICAL_MESSAGE AndAlso Not xArg.IsSeal AndAlso ExClient.Client().IsManager) _
                    AndAlso Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom Then
                    pic = picSeal
                End If
            ElseIf toolType = CDbl(ChatToolsType.PRESET_MESSAGE) Then
                pic = picPresetMessage
            ElseIf toolType = CDbl(ChatToolsType.BUZZ) Then
                If ENABLE_BUZZ Then
                    pic = picBuzz
                End If
            ElseIf toolType = CDbl(ChatToolsType.VIDEO_CONFERENCE) Then
                If (ENABLE_VIDEO_CHAT AndAlso PluginServices.IsVideoConferencePluginEnabled()) Then
                    pic = picVideoconference
                End If

            ElseIf toolType = CDbl(ChatToolsType.ACKNOWLEDGE_MESSAGE) Then
                If ENABLED_ACKNOWLEDGEMENT_MESSAGE AndAlso Not xArg.IsActiveAcknowledgement Then
                    pic = picAcknowledgment
                End If
            ElseIf toolType = CDbl(ChatToolsType.FILE_SEND) Then
                If Not FILE_BLOCK Then
                    pic = picFileSend
                End If
            ElseIf toolType = CDbl(ChatToolsType.SHARE_SCREEN) Then
                If ENABLE_REMOTE_DESKTOP AndAlso String.IsNullOrEmpty(xArg.remotedesktopTag) Then
                    pic = picViewDesktop
                End If
            ElseIf toolType = CDbl(ChatToolsType.VIDEO_CHAT) Then
                If (ENABLE_VIDEO_CHAT AndAlso String.IsNullOrEmpty(xArg.VideoChatTag)) Then
                    pic = picVideoChat
                End If
            ElseIf toolType = CDbl(ChatToolsType.AUDIO_RECORD) Then
                If ENABLE_AUDIO_RECORD AndAlso String.IsNullOrEmpty(xArg.audiorec) Then
                    pic = picAudioRec
                End If
            ElseIf toolType = CDbl(ChatToolsType.VOICE_CHAT) Then
                ' VOICE_CHAT leaves the toolbar unchanged, and any value without a match leaves
                ' pic as Nothing.
                Return
            End If
            If pic Is Nothing Then Return
            pnlChatToolContainer.SuspendLayout()
            ' Adding the chosen icon to the container moves it there. Because each later
            ' BringToFront goes above the earlier ones, reqPanel ends up front-most, then
            ' picSmiley, then the icon.
            pnlChatToolContainer.Controls.Add(pic)
            pic.BringToFront()
            picSmiley.BringToFront()
            reqPanel.BringToFront()
            pnlChatToolContainer.ResumeLayout()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' picAudioRec.Click is also handled by ChatToolOptionsClick, so one click records the recent
    ''' tool and also starts audio recording for the current chat.
    ''' </summary>
    Private Sub picAudioRec_Click(sender As Object, e As MouseEventArgs) Handles picAudioRec.Click
        Try
            AudioRec_click(GetExtendsArg())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSendAsTable_Click(sender As Object, e As EventArgs) Handles mnuSendAsTable.Click
        Try
            ' Sends the current send box text with an empty second argument and True as the third.
            Send(txtSend.Text, "", True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuAllowEnter_Click(sender As Object, e As EventArgs) Handles mnuAllowEnter.Click
        ' Flips ALLOW_ENTER, keeps the menu check mark in step, and saves the new value as the
        ' "AllowEnter" setting.
        Try
            Dim list As New List(Of OM.OMDB.DTO.Settings)
            If ALLOW_ENTER Then
                ALLOW_ENTER = False
                mnuAllowEnter.CheckState = CheckState.Unchecked
            Else
                ALLOW_ENTER = True
                mnuAllowEnter.CheckState = CheckState.Checked
            End If
            list.Add(New OM.OMDB.DTO.Settings With {.Type = "AllowEnter", .Value = ALLOW_ENTER})
            OMDB.SaveSettings(list)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub CreateAndShowCaret()
        Try
            ' The caret is drawn only while the send box has focus.
            If txtSend.Focused = False Then Return
            StartCaretTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub StartCaretTimer()
        Try
            ' A running timer is left alone. Otherwise a new 50 ms timer is created whose tick
            ' calls CaretTimerElapsed, which stops it, so it fires once.
            If _caretTimer IsNot Nothing AndAlso _caretTimer.Enabled Then Return
            _caretTimer = New Timer
            _caretTimer.Enabled = True
            _caretTimer.Interval = 50
            AddHandler _caretTimer.Tick, Sub(sender As Object, e As EventArgs) CaretTimerElapsed()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub StopCaretTimer()
        Try
            ' Disables the timer and drops the reference so the next start creates a new one.
            If _caretTimer Is Nothing Then Return
            _caretTimer.Enabled = False
            _caretTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CaretTimerElapsed()
        Try
            ' The selection is saved first and restored after the caret is created. The caret is 1
            ' pixel wide and as tall as an "x" in the send box font.
            Dim pos = txtSend.SelectionStart
            StopCaretTimer()
            Dim size As Size = TextRenderer.MeasureText("x", txtSend.Font)
            CreateCaret(txtSend.Handle, IntPtr.Zero, 1, size.Height)
            ShowCaret(txtSend.Handle)
            txtSend.SelectionStart = pos
            txtSend.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub mnuallclick()

        Try

            ' Switches the gallery to All Files. Old content is cleared if the gallery is already
            ' shown or held another type, and the paging marker resets to 1900 with an empty id.
            ' The gallery is toggled open only if it was not already shown. Files load from the
            ' first day of the current month through today.
            Dim xArg = GetExtendsArg()
            UnCheckGalleryMenu(xArg, True)
            ' InvokeScript returns Object, so the script's result is cast to Boolean.
            Dim bExists = CType(webChat.Document.InvokeScript("checkgalleryexists", New [String]() {xArg.Key}), Boolean)
            If bExists OrElse xArg.GalleryChatHistoryType <> GalleryType.AllFiles Then
                ICHAT_TABS.GalleryClearBody(Me, xArg)
            End If
            webChat.Document.InvokeScript("changegallerycaption", New [String]() {xArg.Key, ChangeLanguageForText("All Files")})
            xArg.GalleryHistoryFirstMessageDate = New Date(1900, 1, 1)
            xArg.GalleryHistoryFirstMessageID = String.Empty
            xArg.GalleryView = GalleryType.AllFiles
            xArg.GalleryChatHistoryType = GalleryType.AllFiles
            If Not bExists Then
                webChat.Document.InvokeScript("togglegallery", New [String]() {xArg.Key})
            End If
            GetGalleryLogforDate(xArg, xArg.Key, New DateTime(Now.Year, Now.Month, 1), Today, 0)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Sub mnufilesclick()

        Try

            ' Uses the same flow as mnuallclick, but for the WordEXCELPDF type with the "Word"
            ' caption.
            Dim xArg = GetExtendsArg()
            UnCheckGalleryMenu(xArg, True)
            Dim bExists = CType(webChat.Document.InvokeScript("checkgalleryexists", New [String]() {xArg.Key}), Boolean)
            If bExists OrElse xArg.GalleryChatHistoryType <> GalleryType.WordEXCELPDF Then
                ICHAT_TABS.GalleryClearBody(Me, xArg)
            End If

            webChat.Document.InvokeScript("changegallerycaption", New [String]() {xArg.Key, ChangeLanguageForText("Word")})
            xArg.GalleryHistoryFirstMessageDate = New Date(1900, 1, 1)
            xArg.GalleryHistoryFirstMessageID = String.Empty
            xArg.GalleryView = GalleryType.WordEXCELPDF
            xArg.GalleryChatHistoryType = GalleryType.WordEXCELPDF
            If Not bExists Then
                webChat.Document.InvokeScript("togglegallery", New [String]() {xArg.Key})
            End If
            GetGalleryLogforDate(xArg, xArg.Key, New DateTime(Now.Year, Now.Month, 1), Today, 0)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

#End Region

End Class
