' Drives the chat window's on-screen aids around a web-browser chat body: the scroll-to-bottom and
' reply arrows, jumping to a given message, theme and bubble styling, the recent chat-tool icon,
' the Enter-key option and a caret timer. Each entry point resolves an ExtendsChatArgs for the
' chat, from the caller or from ICHAT_TABS by chat key, and reads the body geometry through
' ICHAT_TABS. It then sets flags on that object, toggles picture boxes, or calls named scripts on
' webChat.Document. The reply arrow's Tag carries a "|"-joined message id, chat key and date from
' ShowReplyArrow to picReplyMsgArrow_Click. Almost every member catches its own exceptions and
' passes them to LogData, so a failing step ends that call quietly.
Imports System.Linq
Imports OM.OMDB.DTO
Imports System.Windows.Forms
Imports OM.Common
Imports OM.Common.Func
Imports OM.Common.Template
Imports OM.Common.Modcommon
Imports System.Drawing
Imports System.IO
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol
Imports OM.Client.Modclient
Imports System.Threading
Imports System.Collections.Generic
Imports OM.Client
Imports OM.Packet
Imports OM.File
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports OM.Common.Call
Imports OM.Common.ImageProcessing

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Reply / Show Notice"
    ''' <summary>
    ''' Decides whether the scroll-to-bottom arrow is shown for this chat, setting
    ''' xarg.IsScrollBottomArrow to match the picture box. Nothing changes while the blinking arrow
    ''' is up, so the two arrows never compete.
    ''' </summary>
    Public Sub ShowScrollBottomArrow(ByVal xarg As ExtendsChatArgs)
        Try
            If xarg Is Nothing Then Return
            If picArrowBlink.Visible Then Return

            Dim scrollRect As Rectangle = ICHAT_TABS.GetBodyScrollRectangle(Me, xarg)
            Dim bodyRect As Rectangle = ICHAT_TABS.GetBodyClientRectangle(Me, xarg)
            Dim scrollTop = scrollRect.Top
            Dim scrollHeight = scrollRect.Height
            Dim clientHeight = bodyRect.Height

            ' A scroll bottom of 0 from the tab is treated as unknown, and the value last stored
            ' on xarg is used instead.
            Dim lastScrollBot = ICHAT_TABS.GetBodyScrollBottom(Me, xarg)
            If lastScrollBot = 0 Then
                lastScrollBot = xarg.LastScrollBottom
            End If

            ' The geometry is read before this check, but no arrow state changes unless the
            ' browser has a document.
            If webChat.Document Is Nothing Then
                Return
            End If

            ' The body is treated as away from the bottom when the Top of the scroll rectangle
            ' differs from height minus client height, when it equals height minus the browser
            ' control height, or when the content is shorter than the client area (a negative
            ' difference).
            If scrollTop <> scrollHeight - clientHeight OrElse
                (scrollTop = scrollHeight - webChat.Height) OrElse
                scrollHeight - clientHeight < 0 Then

                ' The arrow appears only after more than 100 units of new content. For example, a
                ' last bottom of 400 against ScrollBot 550 gives 500 < 550, so it shows; ScrollBot
                ' 480 leaves it as it is.
                If lastScrollBot + 100 < xarg.ScrollBot Then
                    xarg.IsScrollBottomArrow = True
                    picScrollBottomArrow.Visible = True
                    SetScrollPosition(xarg)
                End If
            Else
                ' At the exact bottom the arrow is hidden, and SetScrollPosition runs in both
                ' branches so the stored position follows the flag.
                xarg.IsScrollBottomArrow = False
                picScrollBottomArrow.Visible = False
                SetScrollPosition(xarg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same checks and updates as ShowScrollBottomArrow, statement for statement, so both
    ''' give the same arrow state for the same xarg.
    ''' </summary>
    Public Sub ShowScrollBottomChatIcon(ByVal xarg As ExtendsChatArgs)
        Try
            If xarg Is Nothing Then Return
            If picArrowBlink.Visible Then Return

            Dim scrollRect As Rectangle = ICHAT_TABS.GetBodyScrollRectangle(Me, xarg)
            Dim bodyRect As Rectangle = ICHAT_TABS.GetBodyClientRectangle(Me, xarg)
            Dim scrollTop = scrollRect.Top
            Dim scrollHeight = scrollRect.Height
            Dim clientHeight = bodyRect.Height

            Dim lastScrollBot = ICHAT_TABS.GetBodyScrollBottom(Me, xarg)
            If lastScrollBot = 0 Then
                lastScrollBot = xarg.LastScrollBottom
            End If

            If webChat.Document Is Nothing Then
                Return
            End If

            If scrollTop <> scrollHeight - clientHeight OrElse
                (scrollTop = scrollHeight - webChat.Height) OrElse
                scrollHeight - clientHeight < 0 Then

                If lastScrollBot + 100 < xarg.ScrollBot Then
                    xarg.IsScrollBottomArrow = True
                    picScrollBottomArrow.Visible = True
                    SetScrollPosition(xarg)
                End If
            Else
                xarg.IsScrollBottomArrow = False
                picScrollBottomArrow.Visible = False
                SetScrollPosition(xarg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the reply arrow for a message in the chat found by chatKey. Unlike the bottom-arrow
    ''' methods, it is not blocked by the blinking arrow.
    ''' </summary>
    Public Sub ShowReplyArrow(ByVal messageID As String, ByVal chatKey As String, ByVal messageDate As String)
        Try
            Dim xarg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            If xarg Is Nothing Then
                Return
            End If

            Dim scrollRect As Rectangle = ICHAT_TABS.GetBodyScrollRectangle(Me, xarg)
            Dim bodyRect As Rectangle = ICHAT_TABS.GetBodyClientRectangle(Me, xarg)
            Dim scrollTop = scrollRect.Top
            Dim scrollHeight = scrollRect.Height
            Dim clientHeight = bodyRect.Height

            If webChat.Document Is Nothing Then
                Return
            End If

            ' CheckEarlierMessageDisplay is tested first, so the arrow is offered even when the
            ' body sits exactly at the bottom but earlier messages are being displayed.
            If CheckEarlierMessageDisplay(xarg) OrElse
            scrollTop <> scrollHeight - clientHeight OrElse
                (scrollTop = scrollHeight - webChat.Height) OrElse
                scrollHeight - clientHeight < 0 Then
                ' Only one arrow is kept on screen: a showing bottom arrow is hidden and its flag
                ' cleared before the reply arrow appears.
                If xarg.IsScrollBottomArrow Then
                    picScrollBottomArrow.Visible = False
                    xarg.IsScrollBottomArrow = False
                End If

                xarg.IsReplyMsgArrow = True
                picReplyMsgArrow.Visible = True
                ' picReplyMsgArrow_Click splits this Tag on "|" and reads parts 0, 1 and 2. A "|"
                ' inside the id or key would shift those parts.
                picReplyMsgArrow.Tag = String.Format("{0}|{1}|{2}", messageID, chatKey, messageDate)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Focus To Message"
    ''' <summary>
    ''' Brings a message into view. When times is below 6, the history is reloaded and the page
    ''' script "scrolltoelement" does the scrolling. Otherwise the message is marked viewed and
    ''' acknowledged in the log database, and the logs are reloaded around the reply's parent date
    ''' when one is given.
    ''' </summary>
    Public Sub FocusToMessage(ByVal messageID As String, ByVal chatKey As String, ByVal times As Short, Optional ByVal replyID As String = "", Optional ByVal replyParentMessageDate As DateTime = #1/1/1900#)
        Try
            Dim xarg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)


            If xarg Is Nothing Then Return

            Dim scrollToViewDone As Boolean

            ' The attempt count travels to the script with each call. A count of 6 or more skips
            ' the reload-and-script path and goes to the database path below.
            If times < 6 Then
                Dim fulldate As String = String.Empty
                ' The default date of 1/1/1900 means "no date". Only a later year produces a date
                ' string, otherwise fulldate stays empty.
                If replyParentMessageDate.Year > 1900 Then
                    fulldate = ToStandardDateString(replyParentMessageDate)
                End If
                ' Chat rooms reload room history, and other chats reload only when their history
                ' type is not All. A normal chat already showing All history falls through to the
                ' acknowledgement path even when times is below 6.
                If xarg.IsChatRoom Then
                    LoadChatRoomHistoryLogs(xarg, False)

                    webChat.Document.InvokeScript("scrolltoelement", New String() {messageID, chatKey, times, replyID, fulldate})
                    scrollToViewDone = True
                    Return

                ElseIf xarg.ChatHistoryType <> ChatHistoryType.All Then

                    LoadSmoothChatLogs(xarg, xarg.HistoryFromDate, xarg.HistoryFirstMessageID, False, False, False)

                    webChat.Document.InvokeScript("scrolltoelement", New String() {messageID, chatKey, times, replyID, fulldate})
                    scrollToViewDone = True
                    Return
                End If
            End If
            If Not scrollToViewDone Then
                ' Replace removes every "c_" in the id, not just a leading one, so the database
                ' calls get the bare id.
                messageID = messageID.Replace("c_", "")
                If xarg.IsGroupChat Then
                    OMLOGDB.UpdateGroupChatViewedAcknowledgeMessage(chatKey, messageID)
                Else
                    OMLOGDB.UpdateViewedAcknowledgeMessage(UserID(chatKey), messageID)
                End If

                ' Acknowledgement is updated in each of the last two month tables. A Nothing
                ' result skips this step without error.
                Dim logTables = OMLOGDB.GetLastTwoMonthTables
                If logTables IsNot Nothing Then
                    For Each logTable As TableLog In logTables
                        MessageAcknowledgement.UpdateAcknowledgement(Me, xarg, messageID, logTable.MonthTableName, True)
                    Next
                End If

                ' Without a parent date, the database updates still happen but nothing is loaded
                ' or scrolled.
                If replyParentMessageDate.Year > 1900 Then
                    xarg.SearchMessageId = messageID
                    xarg.SearchMessageDate = ToFullDate(replyParentMessageDate)

                    ' The search id and date are stored on xarg before loading, so the smooth-load
                    ' call can find them for this message.
                    LoadSmoothChatLogs(xarg, replyParentMessageDate, messageID, True, False, False)

                    'Send focus to message
                    webChat.Document.InvokeScript("scrolltoelement", New String() {String.Format("c_{0}", messageID), chatKey, times})
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Message elements in the page use the id "c_" plus the message id. Any exception, such as a
    ''' missing document, yields False.
    ''' </summary>
    Public Function CheckMessageExistsInWebbrowser(messageID As String) As Boolean
        Try
            If webChat.Document.GetElementById(String.Format("c_{0}", messageID)) IsNot Nothing Then
                Return True
            End If
        Catch
        End Try
        Return False
    End Function
#End Region

#Region "Chat Tool - Right Click Menu"
    ''' <summary>
    ''' Right click on "File Received" link > Open > Open Folder
    ''' </summary>
    Private Sub mnuOpenFileFolder_Click(sender As System.Object, e As System.EventArgs) Handles mnuOpenFileFolder.Click
        ' Acts only on a valid selection that is a file. The file path held in Content is passed
        ' to OpenFile with True.
        Try
            Dim arg As SelectMessageArg = GetSelectMessageDetails(False)
            If arg Is Nothing OrElse Not arg.IsValid OrElse Not arg.IsFile Then
                Return
            End If

            HtmlHelper.OpenFile(arg.Content, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The same selection checks as Open Folder guard the move, so non-file messages are ignored.
    ''' </summary>
    Private Sub mnuMoveFile_Click(sender As System.Object, e As System.EventArgs) Handles mnuMoveFile.Click
        Try
            Dim arg As SelectMessageArg = GetSelectMessageDetails(False)
            If arg Is Nothing OrElse Not arg.IsValid OrElse Not arg.IsFile Then
                Return
            End If

            HtmlHelper.MoveFile(arg.Content)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DisplayIE9AlertMessage()
        Try
            If IE_VERSION >= 9 Then Return
            If WINDOW_VIEW = Modcommon.WindowView.TAB Then
                Dim message = New MessageNotification("For Tab View Internet Explorer 9+ is required. Switching to Pop-up View.", "", ALERTCOUNT, Nothing, Nothing, False, False, False, False, "", "", False, "", "", False, False)
                message.Notify(True)
                ToDoIntervalTask.Add("SwitchWindowView", AddressOf SwitchToPopupView, 1)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the display option as "Popup"; this is the task queued by DisplayIE9AlertMessage.
    ''' </summary>
    Public Sub SwitchToPopupView()
        Try
            frmUsers.SaveDisplayOptions("Popup", "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Chat Feature Events"
    ''' <summary>
    ''' The arrow and its flag are cleared first, then the Tag written by ShowReplyArrow is
    ''' unpacked. Part 0 gets the "c_" element prefix, the count 6 is passed with an empty reply id,
    ''' and part 2 is the date. A Tag with fewer than three parts throws and is only logged.
    ''' </summary>
    Private Sub picReplyMsgArrow_Click(sender As System.Object, e As System.EventArgs) Handles picReplyMsgArrow.Click
        Try
            picReplyMsgArrow.Visible = False
            GetXArg().IsReplyMsgArrow = False

            Dim tag As String() = Split(picReplyMsgArrow.Tag, "|")
            webChat.Document.InvokeScript("scrolltoelement", New String() {String.Format("c_{0}", tag(0)), tag(1), 6, "", tag(2)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the blinking arrow, scrolls the current chat to the end and returns focus to the send
    ''' box.
    ''' </summary>
    Private Sub picArrowBlink_Click(sender As System.Object, e As System.EventArgs) Handles picArrowBlink.Click
        Try
            picArrowBlink.Visible = False
            ScrollToBottom(GetExtendsArg(), False, False)
            SetSendFocus(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Theme"
    ''' <summary>
    ''' Re-applies the current theme. A disposed form only calls RemoveControlsHandler and stops, so
    ''' no disposed control is touched.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            If Me.IsDisposed Then
                RemoveControlsHandler(Nothing)
                Return
            End If

            ' SetThemeImage also rebuilds the body class, and it runs before colors and the
            ' stylesheet. The scroll plugins and reply control are themed only if they exist.
            SetThemeImage()
            SetBgColor()
            AppendStyleSheet()

            If Not _slimScrollPlugin Is Nothing Then
                _slimScrollPlugin.ApplyTheme()
            End If

            If Not _slimScrollSend Is Nothing Then
                _slimScrollSend.ApplyTheme()
            End If

            If Not _replyControl Is Nothing Then
                ' IIf evaluates both color calls and then picks the forward color for a forwarded
                ' message, otherwise the reply color.
                _replyControl.SetColor(IIf(_replyControl.IsForwardMessage, ICHAT_DESIGN.GetForwardMessageColor(True), ICHAT_DESIGN.GetReplyMessageColor(True)))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Exactly one branch runs. If either class is non-empty, the full body class is rebuilt. If
    ''' both are empty, only the font style is appended.
    ''' </summary>
    Private Sub OnChatBubbleChange(ByVal oldClass As String, ByVal newClass As String)
        Try
            If Not String.IsNullOrEmpty(oldClass) OrElse Not String.IsNullOrEmpty(newClass) Then
                SetBodyClassName()

            End If
            If String.IsNullOrEmpty(oldClass) AndAlso String.IsNullOrEmpty(newClass) Then
                ' background false (default one)
                AppendFontStyle()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The theme image is the absolute path of the template file under THEME_PATH, or an empty
    ''' string when no template is set. The script receives that either way.
    ''' </summary>
    Private Sub SetThemeImage()
        Try
            Dim templateName = String.Empty
            If Not String.IsNullOrEmpty(Template.TEMPLATE_FILE_NAME) Then
                templateName = ToAbsPath(Path.Combine(THEME_PATH, Template.TEMPLATE_FILE_NAME))
            End If

            SetBodyClassName()
            webChat.Document.InvokeScript("setthemeimage", New String() {templateName})

            ' The loading animation is chosen by theme and embedded as an image source, then
            ' applied to both the "load" and "top_load" elements.
            Dim Loadimage = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), _
                                                              GetTemplateValue("load_20.gif", "load_20_2.gif"))
            webChat.Document.InvokeScript("changeloadicon", New String() {"load", Loadimage})
            webChat.Document.InvokeScript("changeloadicon", New String() {"top_load", Loadimage})

            SingleViewDisplayNewMessageNotification()
            If DEFAULTVIEW Then
                ResizePluginContainer(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the whole body class string from the theme flags and bubble settings and hands it to
    ''' the page. For example, dark theme, a template, style "round", send color "blue-gfull" and
    ''' empty receive color and shadow give "dark-theme custom-theme round blue-gbottom blue-gfull";
    ''' Trim removes only outer spaces.
    ''' </summary>
    Private Sub SetBodyClassName()
        Try
            Dim classname As String = String.Empty

            If Template.IS_DARK_THEME Then
                classname = "dark-theme"
            End If

            If Not String.IsNullOrEmpty(Template.TEMPLATE_FILE_NAME) Then
                classname += " custom-theme"
            End If

            Dim leftside As String = CHAT_BUBBLE_RECEIVE_COLOR
            Dim rightside As String = CHAT_BUBBLE_SEND_COLOR

            ' Unset bubble colors become empty strings so IndexOf and Format below cannot fail on
            ' Nothing.
            If leftside Is Nothing Then leftside = String.Empty
            If rightside Is Nothing Then rightside = String.Empty

            ' A color class containing "-gfull" also gets a "-gbottom" version placed before it,
            ' for example "x-gfull" becomes "x-gbottom x-gfull".
            If leftside.IndexOf("-gfull") > -1 Then
                leftside = String.Format("{0} {1}", leftside.Replace("-gfull", "-gbottom"), leftside)
            End If

            If rightside.IndexOf("-gfull") > -1 Then
                rightside = String.Format("{0} {1}", rightside.Replace("-gfull", "-gbottom"), rightside)
            End If

            classname = String.Format("{0} {1} {2} {3} {4}", classname, CHAT_BUBBLE_STYLE, rightside, leftside, CHAT_BUBBLE_SHADOW).Trim()

            If IS_SINGLE_WINDOW_VIEW Then
                classname += " single-view"
            End If

            webChat.Document.InvokeScript("setbodyclassname", New String() {classname})

            ' Chat tabs are resized after restyling only outside single-window view.
            If Not IS_SINGLE_WINDOW_VIEW Then
                webChat.Document.InvokeScript("resizechattabs")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the old and new class to the page script, which swaps them on the body.
    ''' </summary>
    Private Sub AppendBodyClassName(ByVal oldClass As String, ByVal newClass As String)
        Try
            webChat.Document.InvokeScript("appendbodyclassname", New String() {oldClass, newClass})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds or removes the "chat-blur" class on the panel body keyed by xArg.Key. A Nothing xArg
    ''' throws and is logged.
    ''' </summary>
    Public Sub SetChatBlurToBodyClass(ByVal xArg As ExtendsChatArgs, ByVal isSet As Boolean)
        Try
            Dim classname = "chat-blur"
            Dim method As String
            If isSet Then
                method = "addclasspanelbody"
            Else
                method = "removeclasspanelbody"
            End If
            webChat.Document.InvokeScript(method, New String() {xArg.Key, classname})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Layout is suspended outside the Try and resumed after the Catch, so ResumeLayout runs even
    ''' when a coloring step throws.
    ''' </summary>
    Private Sub SetSendBoxColor()
        ' IE Need Suspend Layout
        Me.SuspendLayout()
        Try
            ' Under Send Box
            pnlSendContainer.BackColor = Template.CHAT_SENDBOX_COLOR

            pnlReceive.BackColor = Template.CHAT_BG_COLOR

            SplitterEX1.BackColor = Template.CHAT_TOOLBAR_LINE_COLOR
            SplitterEX1.MainColor = Template.BACKGROUND_COLOR
            SplitterEX1.MainColor = Template.CHAT_BG_COLOR

            'Above Send Box
            pnlChatTool.BackColor = Template.CHAT_TOOLBAR_COLOR
            pnlChatToolContainer.BackColor = Template.CHAT_TOOLBAR_COLOR
            picMore.BackColor = Template.CHAT_TOOLBAR_COLOR
            pnlMoreIcons.BackColor = Template.CHAT_TOOLBAR_COLOR
            lblChatStatus.BackColor = Template.CHAT_TOOLBAR_COLOR
            lblCallCancel.BackColor = Template.CHAT_TOOLBAR_COLOR
            lblspellcheck.BackColor = Template.CHAT_TOOLBAR_COLOR

            ' Send Box
            txtSend.BackColor = Template.BACKGROUND_COLOR
            ' Fix colorfull background in IE 9
            txtSend.BackColor = Template.CHAT_BG_COLOR
            txtSend.ForeColor = Template.FORE_COLOR

            reqPanel.BackColor = Template.BACKGROUND_COLOR

            pnlPluginContainer.BackColor = Template.CHAT_BG_COLOR
            ' Fix white background in- Chatview -> Popup 
            pnlViewLog.BackColor = Template.BACKGROUND_COLOR

            ' After recoloring, a group chat gets GroupChatDisableSend called for it.
            Dim xarg = GetExtendsArg()
            If Not xarg Is Nothing AndAlso xarg.IsGroupChat Then
                ICHAT_TABS.GroupChatDisableSend(Me, xarg)
            End If

            If Not _req Is Nothing Then
                _req.SetAcceptImage()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' The base form is colored from the theme's dark flag and background colors first, then the
    ''' send area.
    ''' </summary>
    Public Sub SetBgColor()
        Try
            MyBase.SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR2, Template.POPUP_INACTIVE_BG_COLOR, "")
            SetSendBoxColor()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Chat Tool Event - Left Click"
    ''' <summary>
    ''' Each client-size change re-docks the panel to fill and repaints the users grid.
    ''' </summary>
    Private Sub ChatPanel_ClientSizeChanged(sender As Object, e As System.EventArgs) Handles ChatPanel.ClientSizeChanged
        Try
            ChatPanel.Dock = DockStyle.Fill
            frmUsers.dgvUsers.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the clicked tool's picture box, by name, to a ChatToolsType and remembers it as the
    ''' recent tool, both in memory and in user settings. A sender matching none of the names, such
    ''' as picVoiceChat, keeps the VOICE_CHAT default.
    ''' </summary>
    Private Sub ChatToolOptionsClick(sender As Object, e As System.EventArgs) Handles picVideoChat.Click,
        picVoiceChat.Click, picAudioRec.Click, picVideoconference.Click, picViewDesktop.Click, picPresetMessage.Click,
        picBuzz.Click, picSeal.Click, picFileSend.Click, picAcknowledgment.Click, picScreenClipper.Click

        Try
            Dim toolType As ChatToolsType = ChatToolsType.VOICE_CHAT
            Dim name As String
            name = DirectCast(sender, PictureBox).Name
            If name = picScreenClipper.Name Then
                toolType = ChatToolsType.SCREEN_CLIPPER
            ElseIf name = picSeal.Name Then
                toolType = ChatToolsType.OTR
            ElseIf name = picVideoconference.Name Then
                toolType = ChatToolsType.VIDEO_CONFERENCE
            ElseIf name = picPresetMessage.Name Then
                toolType = ChatToolsType.PRESET_MESSAGE
            ElseIf name = picBuzz.Name Then
                toolType = ChatToolsType.BUZZ
            ElseIf name = picAcknowledgment.Name Then
                toolType = ChatToolsType.ACKNOWLEDGE_MESSAGE
            ElseIf name = picFileSend.Name Then
                toolType = ChatToolsType.FILE_SEND
            ElseIf name = picViewDesktop.Name Then
                toolType = ChatToolsType.SHARE_SCREEN
            ElseIf name = picVideoChat.Name Then
                toolType = ChatToolsType.VIDEO_CHAT
            ElseIf name = picAudioRec.Name Then
                toolType = ChatToolsType.AUDIO_RECORD
            End If


            ' DisplayChatToolRecentIcon reads this value back through Val and compares it to
            ' ChatToolsType values.
            Modcommon.CHAT_TOOL_RECENT = toolType


            Dim recentOption = New ChatToolOptions
            recentOption.ChatToolRecent = toolType
            UserSettings.SetChatToolRecentOption(recentOption)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Places the remembered tool's icon in the tool container, but only when the feature is
    ''' enabled and the chat's state allows it. Otherwise nothing is added.
    ''' </summary>
    Private Sub DisplayChatToolRecentIcon(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then
                Return
            End If
            ' The stored option is loaded from settings only the first time. Afterwards the
            ' in-memory value is used.
            If CHAT_TOOL_RECENT Is Nothing Then
                Dim recentOption = UserSettings.GetChatToolRecentOption()

                CHAT_TOOL_RECENT = recentOption.ChatToolRecent
            End If

            If String.IsNullOrEmpty(CHAT_TOOL_RECENT) Then
                Return
            End If

            Dim recentTool As PictureBox = Nothing
            ' Types without a case, such as VOICE_CHAT, leave recentTool as Nothing and the method
            ' returns without adding an icon. AUTO_DETECT returns directly.
            Select Case Val(CHAT_TOOL_RECENT)
                Case ChatToolsType.SCREEN_CLIPPER
                    recentTool = picScreenClipper

                Case ChatToolsType.OTR
                    ' The seal icon needs confidential messaging enabled, a manager client, a chat
                    ' not already sealed, and a one-to-one chat that is neither a group nor a
                    ' room.
                    If ENABLE_CONFIDENTICAL_MESSAGE AndAlso Not xArg.IsSeal AndAlso
                    ExClient.Client.IsManager AndAlso Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom Then
                        recentTool = picSeal
                    End If

                Case ChatToolsType.PRESET_MESSAGE
                    recentTool = picPresetMessage

                Case ChatToolsType.BUZZ
                    If ENABLE_BUZZ Then
                        recentTool = picBuzz
                    End If

                Case ChatToolsType.VIDEO_CONFERENCE
                    If ENABLE_VIDEO_CHAT AndAlso PluginServices.IsVideoConferencePluginEnabled() Then
                        recentTool = picVideoconference
                    End If

                Case ChatToolsType.ACKNOWLEDGE_MESSAGE
                    If ENABLED_ACKNOWLEDGEMENT_MESSAGE AndAlso Not xArg.IsActiveAcknowledgement Then
                        recentTool = picAcknowledgment
                    End If

                Case ChatToolsType.FILE_SEND
                    If Not FILE_BLOCK Then
                        recentTool = picFileSend
                    End If

                Case ChatToolsType.SHARE_SCREEN
                    If ENABLE_REMOTE_DESKTOP AndAlso String.IsNullOrEmpty(xArg.remotedesktopTag) Then
                        ' When RDPro settings are enabled, the test desktop icon is used instead
                        ' of the normal one.
                        recentTool = If(BELREDOR.RDPro.RdProSettings.Enabled, picViewDesktopTest, picViewDesktop)
                    End If

                Case ChatToolsType.VIDEO_CHAT
                    If ENABLE_VIDEO_CHAT AndAlso String.IsNullOrEmpty(xArg.VideoChatTag) Then
                        recentTool = picVideoChat
                    End If

                Case ChatToolsType.AUDIO_RECORD
                    If ENABLE_AUDIO_RECORD AndAlso String.IsNullOrEmpty(xArg.audiorec) Then
                        recentTool = picAudioRec
                    End If

                Case ChatToolsType.AUTO_DETECT
                    Return
            End Select

            If recentTool Is Nothing Then
                Return
            End If
            pnlChatToolContainer.SuspendLayout()
            ' Adding the picture box makes the container its parent. The BringToFront calls then
            ' leave reqPanel topmost, the smiley under it, and the recent tool below those.
            pnlChatToolContainer.Controls.Add(recentTool)
            If recentTool Is picViewDesktop OrElse recentTool Is picViewDesktopTest Then
                LogData("RD-ICON ADD (recent tool): " & recentTool.Name & " -> pnlChatToolContainer")
            End If

            recentTool.BringToFront()
            picSmiley.BringToFront()
            reqPanel.BringToFront()
            pnlChatToolContainer.ResumeLayout()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' picAudioRec also raises ChatToolOptionsClick, so a click both records the recent tool and
    ''' starts recording for the current chat.
    ''' </summary>
    Private Sub picAudioRec_Click(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles picAudioRec.Click
        Try
            AudioRec_click(GetExtendsArg())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the send box text with the third argument True, which this menu item labels as sending
    ''' as a table.
    ''' </summary>
    Private Sub mnuSendAsTable_Click(sender As System.Object, e As System.EventArgs) Handles mnuSendAsTable.Click
        Try
            Send(txtSend.Text, "", True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Flips ALLOW_ENTER and the menu check together, then saves the new value under the
    ''' "AllowEnter" setting.
    ''' </summary>
    Private Sub mnuAllowEnter_Click(sender As Object, e As System.EventArgs) Handles mnuAllowEnter.Click
        Try
            Dim setting = New List(Of OM.OMDB.DTO.Settings)

            If ALLOW_ENTER Then
                ALLOW_ENTER = False
                mnuAllowEnter.CheckState = CheckState.Unchecked
            Else
                ALLOW_ENTER = True
                mnuAllowEnter.CheckState = CheckState.Checked
            End If

            setting.Add(New OM.OMDB.DTO.Settings() With {.Type = "AllowEnter", .Value = ALLOW_ENTER})
            OMDB.SaveSettings(setting)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Caret Movement"
    ' To Move caret when nothing clicked
    Public Sub CreateAndShowCaret()
        ' The caret timer starts only while the send box has focus.
        Try
            If Not txtSend.Focused Then Return
            StartCaretTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing while a timer is running. Otherwise it creates a 50 ms WinForms timer whose
    ''' Tick calls CaretTimerElapsed.
    ''' </summary>
    Public Sub StartCaretTimer()
        Try
            If Not _caretTimer Is Nothing AndAlso _caretTimer.Enabled Then Return
            _caretTimer = New System.Windows.Forms.Timer()
            _caretTimer.Enabled = True
            _caretTimer.Interval = 50
            AddHandler _caretTimer.Tick, AddressOf CaretTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disables the timer and drops the reference, so the next StartCaretTimer builds a new one.
    ''' </summary>
    Public Sub StopCaretTimer()
        Try
            If _caretTimer Is Nothing Then Return
            _caretTimer.Enabled = False
            _caretTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>True when the chat body is scrolled to its end.</summary>
    Private Function IsScrolledToBottom(xArg As ExtendsChatArgs) As Boolean
        ' Uses >= rather than an exact match, so overscroll also counts as the bottom. For
        ' example, height 1200 and client 400 mean Top 800 or more; content shorter than the
        ' client gives a negative threshold and always counts.
        Dim scrollRect As Rectangle = ICHAT_TABS.GetBodyScrollRectangle(Me, xArg)
        Dim bodyRect As Rectangle = ICHAT_TABS.GetBodyClientRectangle(Me, xArg)
        Return scrollRect.Top >= scrollRect.Height - bodyRect.Height
    End Function

    ''' <summary>The reply arrow goes once the user has scrolled down to the end himself.</summary>
    Private Sub HideReplyArrowOnScroll(xArg As ExtendsChatArgs)
        ' Calls StopBlinkingArrow with True, False once the body reaches the end.
        Try
            If IsScrolledToBottom(xArg) Then StopBlinkingArrow(xArg, True, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the reply variant but calls StopBlinkingArrow with False, True.
    ''' </summary>
    Private Sub HideScrollBottomArrowOnScroll(xArg As ExtendsChatArgs)
        Try
            If IsScrolledToBottom(xArg) Then StopBlinkingArrow(xArg, False, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
