' Loads chat history into an embedded web browser for a chat tab and keeps the tab's fonts,
' colours and menu texts in step with user settings. A date range is split into calendar months,
' and each month's log table is read through OMLOGDB. AppendChatLogs turns the rows into HTML,
' which is appended or inserted into the browser DOM before the scroll scripts run. The methods
' share _htmlDocument, which is refreshed whenever the document is rewritten, and the
' ExtendsChatArgs history fields (first message ID and date, history start date). The one-shot
' scroll and load-more flags are read and then reset at the start of each load, so each load sees
' them only once. The document must be written and its stylesheet loaded before any log HTML is
' added.
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports mshtml
Imports OM
Imports OM.Common
Imports OM.Common.Func
Imports OM.Common.Template
Imports OM.OMDB.DTO
Imports System.Linq
Imports System.IO
Imports OM.Common.Modcommon
Imports OM.Packet.protocol.client

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Events"

    ''' <summary>
    ''' Runs on the plugin's Initiate event. The old browser handler is removed and a fresh document
    ''' and stylesheet are written before the tab is registered, so the tab never points at a stale
    ''' DOM.
    ''' </summary>
    Private Sub ChatMaster_Initiate() Handles Me.Initiate
        Try
            RemoveWebbrowserControlHandler()
            BrowserControlDocumentWrite()
            ' Taken after the document is written so it refers to the new DOM (none where the browser has no engine).
            _htmlDocument = TryCast(webChat.Document?.DomDocument, IHTMLDocument2)
            LoadStyleSheet(webChat)

            ' The scripting object is set only when none exists, so a repeated Initiate keeps the
            ' object the page scripts already call into.
            If (webChat.ObjectForScripting Is Nothing) Then webChat.ObjectForScripting = ChatScript

            ' The extension arguments are looked up by this plugin's Key and handed to the tab
            ' registry together with the True flag.
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me.Key)
            ICHAT_TABS.AddWebChatTab(Me, xArg, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the chat font settings to the send box, but only in compact view. fstyle starts as
    ''' Regular (0) and each style is added at most once, so the sum equals a bitwise OR; for
    ''' example, bold plus underline gives 1 + 4 = 5, which is Bold|Underline.
    ''' </summary>
    Public Sub GetRTFHtmlHeaderStyle()
        Try
            If COMPACT_CHAT_VIEW = False Then Exit Sub
            Dim fstyle As FontStyle

            ' String.Equals here is case-sensitive, so any value other than exactly "Normal" (for
            ' example "normal" or "bold") turns the style on.
            If CHAT_FONT_BOLD.Equals("Normal") = False Then
                fstyle = FontStyle.Bold
            End If
            If CHAT_FONT_ITALIC.Equals("Normal") = False Then
                fstyle = CType(fstyle + FontStyle.Italic, FontStyle)
            End If

            If (CHAT_FONT_UNDERLINE.Equals("none") = False) Then
                fstyle = CType(fstyle + FontStyle.Underline, FontStyle)
            End If

            ' The size is read in pixels, not points. A non-numeric CHAT_FONT_SIZE makes
            ' Convert.ToSingle throw, the exception is logged, the font stays unchanged and the
            ' fore colour is not updated.
            txtSend.Font = New Font(CHAT_FONT_NAME, Convert.ToSingle(CHAT_FONT_SIZE), fstyle, GraphicsUnit.Pixel)
            SetSendBoxForeColor()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a compact-view font stylesheet to the live document. Passing styleSheets.length as
    ''' the index places the new sheet last, so its rules follow the existing ones in the cascade.
    ''' </summary>
    Public Sub AppendFontStyleCompactView()
        Try
            ' A default black or grey font colour is swapped for the theme's FORE_COLOR. The
            ' assignment changes the shared CHAT_FONT_COLOR, so later callers see the replaced
            ' value. The hex comparisons are case-sensitive, so "#d4d4d4" is not replaced; only
            ' "black" is compared after lower-casing.
            If (CHAT_FONT_COLOR = "#000000" OrElse CHAT_FONT_COLOR = "#D4D4D4" OrElse CHAT_FONT_COLOR.ToLower() = "black") Then
                CHAT_FONT_COLOR = ColorTranslator.ToHtml(FORE_COLOR)
            End If
            Dim doc As IHTMLDocument2 = CType(webChat.Document.DomDocument, IHTMLDocument2)
            Dim sheet As Object = CType(doc.createStyleSheet("", doc.styleSheets.length), IHTMLStyleSheet2)
            ' cssText is assigned through late binding on an Object, so a member lookup failure
            ' shows up only at run time and is caught below.
            sheet.cssText = HtmlHelper.GetFontCSSCompactView()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the send box text colour. In compact view the colour comes from the CHAT_FONT_COLOR
    ''' string, with the same default-colour substitution as the stylesheet path. Otherwise the
    ''' theme colour is used directly.
    ''' </summary>
    Private Sub SetSendBoxForeColor()
        Try
            If COMPACT_CHAT_VIEW Then
                If (CHAT_FONT_COLOR = "#000000" OrElse CHAT_FONT_COLOR = "#D4D4D4" OrElse CHAT_FONT_COLOR.ToLower() = "black") Then
                    CHAT_FONT_COLOR = FromColor(FORE_COLOR)
                End If
                ' ColorTranslator.FromHtml throws on an unparseable string; that is logged, and
                ' the previous fore colour stays.
                txtSend.ForeColor = ColorTranslator.FromHtml(CHAT_FONT_COLOR)
            Else
                txtSend.ForeColor = FORE_COLOR
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Translates menu items, tooltips and labels through ChangeLanguageForText. It returns at once
    ''' when OM_LANGUAGE is exactly "English", leaving the existing texts. If a translation throws
    ''' partway through, the controls before it keep their new text and the rest keep their old
    ''' text.
    ''' </summary>
    Public Sub ChangeChatLanguage()
        Try
            If OM_LANGUAGE.Equals("English") Then Exit Sub

            mnuCloseOtherTab.Text = Modcommon.ChangeLanguageForText("Close Other Tabs")
            mnuCloseTab.Text = Modcommon.ChangeLanguageForText("Close Tab")
            mnuAllowEnter.Text = Modcommon.ChangeLanguageForText("Allow Enter")
            mnuAIBot.Text = Modcommon.ChangeLanguageForText("Improve Reply")
            mnuNewReminder.Text = Modcommon.ChangeLanguageForText("New Meeting")
            mnuNewTask.Text = Modcommon.ChangeLanguageForText("New Task")
            mnuNewLeave.Text = Modcommon.ChangeLanguageForText("New Leave Request")
            lblSearchStatus.Text = Modcommon.ChangeLanguageForText("No Matches Found!")
            mnuEarlierMessage.Text = Modcommon.ChangeLanguageForText("Load Earlier Messages")

            ToolTip1.SetToolTip(picChatTab, Modcommon.ChangeLanguageForText("Chat Tab"))
            ToolTip1.SetToolTip(lblViewLog, Modcommon.ChangeLanguageForText("View Log"))
            ToolTip1.SetToolTip(picVideoconference, Modcommon.ChangeLanguageForText("Video Conference"))
            ToolTip1.SetToolTip(picSmiley, Modcommon.ChangeLanguageForText("Smiley"))
            ToolTip1.SetToolTip(picAcknowledgment, Modcommon.ChangeLanguageForText("Acknowledgment Message"))
            ToolTip1.SetToolTip(picVoiceChat, Modcommon.ChangeLanguageForText("Voice Call"))
            ToolTip1.SetToolTip(picSeal, Modcommon.ChangeLanguageForText("Off-the-Record"))
            ToolTip1.SetToolTip(picPresetMessage, Modcommon.ChangeLanguageForText("Preset Messages"))
            ToolTip1.SetToolTip(picBuzz, Modcommon.ChangeLanguageForText("Buzz"))
            ' The shortcut hint is added outside the translation, so only the label text is looked
            ' up.
            ToolTip1.SetToolTip(picScreenClipper, String.Format("{0} (Ctrl+S)", Modcommon.ChangeLanguageForText("Screen Clipper")))
            ToolTip1.SetToolTip(picText, Modcommon.ChangeLanguageForText("Font"))
            ToolTip1.SetToolTip(picFileSend, Modcommon.ChangeLanguageForText("Send File"))
            ToolTip1.SetToolTip(picViewDesktop, Modcommon.ChangeLanguageForText("Share Desktop/Screen"))
            ToolTip1.SetToolTip(picVideoChat, Modcommon.ChangeLanguageForText("Video Call"))
            ToolTip1.SetToolTip(picMicMute, Modcommon.ChangeLanguageForText("Mic Mute"))
            ToolTip1.SetToolTip((picAudioRec), Modcommon.ChangeLanguageForText("Voice Record"))

            txtSearchLog.Text = Modcommon.ChangeLanguageForText("Search")

            mnuCopyReceive.Text = Modcommon.ChangeLanguageForText("Copy")
            mnuShowToolbar.Text = Modcommon.ChangeLanguageForText("Show Toolbar")
            mnuCopyLastMessage.Text = Modcommon.ChangeLanguageForText("Copy Last Message")
            mnuPrint.Text = Modcommon.ChangeLanguageForText("Print")
            mnuEditMessage.Text = Modcommon.ChangeLanguageForText("Edit Message")
            mnuDeleteMessage.Text = Modcommon.ChangeLanguageForText("Delete Message")
            mnuSendAcknowledgedMessage.Text = Modcommon.ChangeLanguageForText("Send Acknowledgment")
            mnuAcknowledgeMessage.Text = Modcommon.ChangeLanguageForText("Acknowledge Message")
            mnuQuoteSelection.Text = Modcommon.ChangeLanguageForText("Reply with Quote")
            mnuReplyMessage.Text = Modcommon.ChangeLanguageForText("Reply Message")
            mnuReplyPrivately.Text = Modcommon.ChangeLanguageForText("Reply Privately")
            mnuReactMessage.Text = Modcommon.ChangeLanguageForText("React Message")
            mnuReminderMessage.Text = Modcommon.ChangeLanguageForText("Reminder Message")
            mnuPinMessage.Text = Modcommon.ChangeLanguageForText("Pin Message")
            mnuUnpinMessage.Text = Modcommon.ChangeLanguageForText("Unpin Message")
            mnuGoToMessage.Text = Modcommon.ChangeLanguageForText("Go To Message")
            ' The ellipsis is added after the lookup, so the translation key stays the bare
            ' phrase.
            mnuForwardMessage.Text = Modcommon.ChangeLanguageForText("Forward Message") & "..."
            mnuSelectMessages.Text = Modcommon.ChangeLanguageForText("Select Messages")
            mnuOpenFileFolder.Text = Modcommon.ChangeLanguageForText("Open Folder")
            mnuMoveFile.Text = Modcommon.ChangeLanguageForText("Move File")
            mnuSelectAllChat.Text = Modcommon.ChangeLanguageForText("Select All")
            mnuViewLog.Text = Modcommon.ChangeLanguageForText("View Log")
            mnuSendClipboardImage.Text = Modcommon.ChangeLanguageForText("Send Clipboard Image")

            mnuToday.Text = Modcommon.ChangeLanguageForText("Today")
            mnuCustom.Text = Modcommon.ChangeLanguageForText("Custom...")
            mnuYesterday.Text = Modcommon.ChangeLanguageForText("From Yesterday")
            mnuLast3Days.Text = Modcommon.ChangeLanguageForText("Last 3 Days")
            mnuLast7Days.Text = Modcommon.ChangeLanguageForText("Last 7 Days")
            mnuLast1Month.Text = Modcommon.ChangeLanguageForText("Last 1 Month")
            mnuLast3Months.Text = Modcommon.ChangeLanguageForText("Last 3 Months")
            ' The second set of date-range menu items (suffix 1) gets the same translations as the
            ' first set.
            mnuToday1.Text = Modcommon.ChangeLanguageForText("Today")
            mnuYesterday1.Text = Modcommon.ChangeLanguageForText("From Yesterday")
            mnuLast3Days1.Text = Modcommon.ChangeLanguageForText("Last 3 Days")
            mnuLast7Days1.Text = Modcommon.ChangeLanguageForText("Last 7 Days")
            mnuLast1Month1.Text = Modcommon.ChangeLanguageForText("Last 1 Month")
            mnuLast3Months1.Text = Modcommon.ChangeLanguageForText("Last 3 Months")
            mnuAllHistory.Text = Modcommon.ChangeLanguageForText("All")
            mnuAllLog.Text = Modcommon.ChangeLanguageForText("All")

            mnuCutSend.Text = Modcommon.ChangeLanguageForText("Cut")
            mnuCopySend.Text = Modcommon.ChangeLanguageForText("Copy")
            mnuPasteSend.Text = Modcommon.ChangeLanguageForText("Paste")
            mnuDeleteSend.Text = Modcommon.ChangeLanguageForText("Delete")
            mnuSelectAllSend.Text = Modcommon.ChangeLanguageForText("SelectAll")
            mnuPresetMessages.Text = Modcommon.ChangeLanguageForText("Preset Messages")

            mnustarredmsg.Text = Modcommon.ChangeLanguageForText("Star this Message")
            mnuCreateAsTask.Text = Modcommon.ChangeLanguageForText("Create As Task") & "..."
            mnuUsers.Text = Modcommon.ChangeLanguageForText("Users") & "..."
            mnuChatGroups.Text = Modcommon.ChangeLanguageForText("Groups")
            mnuGroups.Text = Modcommon.ChangeLanguageForText("Departments")
            mnuOutputDrive.Text = Modcommon.ChangeLanguageForText("Output Drive")
            mnuMyComputerFiles.Text = Modcommon.ChangeLanguageForText("My Computer Files")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the ChatLogArg overload with browser-side scroll control. Scrolling is disabled while
    ''' the HTML is built and inserted, DoEvents lets pending window messages run, and only then is
    ''' the scroll reset. If disablechatscroll throws, the load is skipped and the error is logged.
    ''' </summary>
    Private Sub GetChatLogforDate(xArg As ExtendsChatArgs, chatKey As String, startdate As Date, enddate As Date, Optional months As Integer = 1)
        Try
            webChat.Document.InvokeScript("disablechatscroll", {xArg.Key})
            GetChatLogforDate(xArg, New ChatLogArg With {.ChatKey = chatKey, .StartDate = startdate, .EndDate = enddate, .Months = months})
            Application.DoEvents()
            webChat.Document.InvokeScript("resetscroll", {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Packs the date range into a ChatLogArg for the gallery loader. Months defaults to 0 here,
    ''' against 1 for chat logs, and no scroll scripts are called.
    ''' </summary>
    Private Sub GetGalleryLogforDate(xArg As ExtendsChatArgs, chatKey As String, startdate As Date, enddate As Date, Optional months As Integer = 0)
        Try
            GetGalleryLogforDate(xArg, New ChatLogArg With {.ChatKey = chatKey, .StartDate = startdate, .EndDate = enddate, .Months = months})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a group chat's recent messages into the tab, or the messages around a searched message
    ''' when SearchMessageId is set. It returns early, leaving the body as it is, when the query
    ''' yields no rows.
    ''' </summary>
    Public Sub GetGroupChatLogforRecentTab(xArg As ExtendsChatArgs)
        Try
            Dim userlogs As List(Of UserLog) = Nothing
            Dim prevUserLog As UserLog = Nothing

            If Not String.IsNullOrEmpty(xArg.SearchMessageId) Then
                OMLOGDB.GetGroupChatSearchLogAndSubject(xArg.Key, userlogs, prevUserLog, xArg.SearchMessageDate)
            Else
                OMLOGDB.GetGroupChatRecentLogAndSubject(xArg.Key, userlogs, prevUserLog)
            End If

            If userlogs Is Nothing OrElse userlogs.Count = 0 Then Exit Sub

            Dim firstmsgDate = xArg.HistoryFirstMessageDate
            Dim firstmsgId = xArg.HistoryFirstMessageID

            Dim totalmsgcount As Integer = 0
            Dim firstMessage = String.Empty
            Dim newstartdate = New Date(1900, 1, 1)
            Dim isScroll = xArg.ActivatedShowPreviousMessages

            Dim builder As New StringBuilder

            ' The scroll flag is captured in isScroll above and then cleared, so the next load is
            ' not treated as a scroll-triggered one.
            xArg.ActivatedShowPreviousMessages = False

            ' The document is rebuilt with its stylesheet if it is missing, and _htmlDocument is
            ' then re-read so it refers to the current DOM.
            If webChat.Document Is Nothing Then
                BrowserControlDocumentWrite()
                LoadStyleSheet()
            End If

            _htmlDocument = TryCast(webChat.Document.DomDocument, IHTMLDocument2)

            '' Insert previous conversation with the latest conversation
            If ((prevUserLog IsNot Nothing)) Then userlogs.Insert(0, prevUserLog)

            If (userlogs IsNot Nothing AndAlso userlogs.Count > 0) Then
                ' firstMessage is still empty at this point, so it always takes the first row's
                ' ID. newstartdate is then overwritten with the last row's CreatedTime, which is
                ' the date tested below.
                If (firstMessage Is Nothing OrElse firstMessage = String.Empty) Then
                    firstMessage = userlogs(0).MessageID
                    newstartdate = ToDateTime(userlogs(0).CreatedTime)
                End If

                With userlogs
                    newstartdate = ToDateTime(.Item(.Count() - 1).CreatedTime)
                    Dim isUnread As Integer = .Item(.Count() - 1).IsUnread
                End With

                builder.Append(AppendChatLogs(xArg, userlogs, False, False))
                totalmsgcount = userlogs.Count
            End If

            If userlogs IsNot Nothing AndAlso userlogs.Count > 0 Then userlogs.Clear() : userlogs = Nothing
            ' Past the early exit there is at least one row, so the count is non-zero here and
            ' clearing the body depends only on whether the load was scroll-triggered.
            If (Not totalmsgcount = 0) Then
                If Not isScroll Then : ICHAT_TABS.ClearBody(Me, xArg) : InsertTopLoadingImage(xArg) : End If
            End If

            AppendHtml(xArg.Key, builder.ToString)

            ' A search load scrolls to the matched element; otherwise the view scrolls to the
            ' bottom.
            If Not String.IsNullOrEmpty(xArg.SearchMessageId) Then
                ScrollToSearchElement(xArg)
            Else
                ScrollToBottom(xArg, False)
            End If

            ' The year check skips the 1900 default. The comparison uses calendar days: a last
            ' message at 23:50 yesterday, read at 00:10 today, gives days = 1, so
            ' manualscrollwindow is invoked.
            If (newstartdate.Year > 1900) Then
                Dim days = DateDiff(DateInterval.Day, newstartdate.Date(), Now.Date())
                If (days > 0) Then webChat.Document.InvokeScript("manualscrollwindow", {xArg.Key})
            End If

            builder.Clear()
        Catch ex As Exception
            LogData("GetChatLogforDate", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Core history loader for a date range. When logs are not saved locally it defers entirely to
    ''' the server load, keyed by the tab's first message date and ID.
    ''' </summary>
    Private Sub GetChatLogforDate(xArg As ExtendsChatArgs, logArg As ChatLogArg)
        Try
            If xArg.IsSearchMessage Then xArg.ClearSearchMessage()

            ''Get chat log from server, if chat log not saved
            If CHATLOG_SAVE = False Then
                LoadUserLogsFromServer(xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID)
                Exit Sub
            End If


            Dim startdate = logArg.StartDate
            Dim enddate = logArg.EndDate
            Dim months As Integer = logArg.Months

            Dim chatKey As String
            Dim monthDate As Date
            Dim firstmsgDate = xArg.HistoryFirstMessageDate
            Dim firstmsgId = xArg.HistoryFirstMessageID
            Dim isFirstTime As Boolean = False

            Dim firstMessage = String.Empty
            Dim newstartdate = New Date(1900, 1, 1)
            Dim isScroll = xArg.ActivatedShowPreviousMessages
            Dim isLoadMore As Boolean = xArg.IsLoadMoreMessagesIfNotExists

            ' Stops before touching the DOM if the browser has been disposed.
            If (IsWebBrowserDisposed(True)) Then Exit Sub

            SetPrevHighlightsLength()

            ' Both one-shot flags are cleared after being copied into isScroll and isLoadMore.
            xArg.ActivatedShowPreviousMessages = False
            xArg.IsLoadMoreMessagesIfNotExists = False
            ' The defaults below are reset inside this try. If writing the document or reading the
            ' DOM throws first, firstmsgDate and firstmsgId keep the tab's previous values and
            ' isFirstTime stays False, which selects the insert-and-scroll branch further down.
            Try
                If (webChat.Document Is Nothing) Then
                    BrowserControlDocumentWrite()
                    LoadStyleSheet()
                End If

                _htmlDocument = TryCast(webChat.Document.DomDocument, IHTMLDocument2)

                firstmsgDate = New Date(1900, 1, 1)
                firstmsgId = String.Empty
                isFirstTime = True
                ClearPrevData(xArg)
            Catch ex As Exception
                LogData("GetChatLogforDate1", ex)
            End Try

            Dim builder As New StringBuilder

            monthDate = startdate

            ' The loader is keyed by firstmsgId, and the same key is passed to
            ' HidePrevMessageLoader later.
            ShowPrevMessageLoader(xArg, firstmsgId)
            Dim userlogs As List(Of UserLog) = Nothing

            Dim toDateStr As String = String.Empty
            ' Makes months + 1 passes, one per month table. Example: start 15 Jan, end 10 Mar,
            ' months 2. Passes 1 and 2 read January and February. On pass 3, 15 Mar is after the
            ' end date, but its month equals March, so the final partial month is still read. The
            ' month test ignores the year.
            For i = 1 To months + 1
                If Not monthDate > enddate OrElse monthDate.Month.Equals(enddate.Month) Then
                    chatKey = OMLOGDB.CTableName(monthDate)

                    ''Get GroupChat Log
                    If xArg.IsChatRoom Then
                        userlogs = OMLOGDB.GetGroupChatLogbetweenDates(chatKey, startdate, enddate, xArg.Key)
                    ElseIf xArg.IsGroupChat Then
                        userlogs = OMLOGDB.GetGroupChatLog(chatKey, xArg.Key)
                    Else
                        userlogs = OMLOGDB.GetLogofUserBetweenDates(chatKey, startdate, enddate, UserID(xArg.Key))
                    End If


                    If (userlogs IsNot Nothing AndAlso userlogs.Count > 0) Then
                        ' Only the first non-empty month sets firstMessage and newstartdate. For
                        ' chat rooms the start date narrows to that message's day, and later
                        ' months' queries use the narrowed date.
                        If (firstMessage Is Nothing OrElse firstMessage = String.Empty) Then
                            firstMessage = userlogs(0).MessageID
                            newstartdate = ToDateTime(userlogs(0).CreatedTime)

                            If xArg.IsChatRoom Then
                                startdate = newstartdate.Date()
                            End If
                        End If

                        builder.Append(AppendChatLogs(xArg, userlogs, False, False))
                    End If
                End If
                monthDate = monthDate.AddMonths(1)
            Next

            If userlogs IsNot Nothing AndAlso userlogs.Count > 0 Then userlogs.Clear() : userlogs = Nothing

            ' The body is cleared when the load is not scroll-triggered, or when the history type
            ' is Today even during a scroll.
            If (isFirstTime) Then
                If (isScroll = False OrElse xArg.ChatHistoryType = ChatHistoryType.Today) Then
                    ICHAT_TABS.ClearBody(Me, xArg)
                    InsertTopLoadingImage(xArg)
                End If
            End If

            ' When rows were found, the history markers move to the first row loaded.
            If builder.Length > 0 Then
                xArg.HistoryFromDate = newstartdate
                xArg.HistoryFirstMessageID = firstMessage
                xArg.HistoryFirstMessageDate = newstartdate
            Else
                ' With no rows, Today resets the history start to the 1900 default and clears the
                ' IDs. For other types, a scroll or load-more falls back to ChatLog (third
                ' argument False for load-more), and otherwise only the previous-messages link is
                ' shown. In every one of these cases the method returns here.
                If xArg.ChatHistoryType = ChatHistoryType.Today Then
                    xArg.HistoryFromDate = New Date(1900, 1, 1)
                    xArg.ClearHistoryMessageIDs()
                Else
                    If (isScroll OrElse isLoadMore) Then
                        ChatLog(logArg.ChatKey, xArg.ChatHistoryType, IIf(isLoadMore, False, True))
                    Else
                        DisplayShowPreviousMessageLink(xArg, months - 1, firstmsgId, False)
                    End If
                End If

                Exit Sub
            End If

            HidePrevMessageLoader(xArg, firstmsgId)

            ' A non-empty firstmsgId means older messages go above the existing anchor, preceded
            ' by its date header, and the view keeps that anchor in place. Otherwise the HTML is
            ' appended and the view scrolls to the bottom.
            If (firstmsgId <> String.Empty) Then
                If firstmsgDate.Year > 1900 Then DisplayDateHeader(xArg.Key, firstmsgDate)

                InsertHtml(xArg.Key, builder.ToString)
                ScrollMessage(xArg, firstmsgId)
            Else
                AppendHtml(xArg.Key, builder.ToString)
                ScrollToBottom(xArg, False)
            End If

            builder.Clear()

            ' The previous-messages link is anchored on the first message of this load, with one
            ' fewer month.
            If xArg.ChatHistoryType <> ChatHistoryType.Today Then
                DisplayShowPreviousMessageLink(xArg, months - 1, firstMessage, False)
            End If

            ' For a one-on-one chat with unread messages and a peer who is online or active in a
            ' browser, an unread-message update is scheduled under a per-user key with the value
            ' 3. Otherwise, pending all-unread IDs are moved into UnreadMessages.
            If xArg.MessageType = MessageType.Chat AndAlso xArg.ToUser IsNot Nothing Then
                If xArg.UnreadMessages IsNot Nothing AndAlso xArg.UnreadMessages.Count > 0 Then
                    Select Case xArg.ToUser.UserStatus
                        Case OM.User.UserStatus.ActiveOnClientBrowser, OM.User.UserStatus.ActiveOnMobileBrowser, OM.User.UserStatus.Online
                            ToDoIntervalTask.Add("UNREAD_" & xArg.ToUser.UserId, AddressOf BeginInvokeUpdateUnreadMessage, 3)
                        Case Else
                    End Select
                ElseIf xArg.AllUnreadMessages IsNot Nothing AndAlso xArg.AllUnreadMessages.Count > 0 Then
                    MoveAllUnReadMessageID(xArg) '' Move  AllUnread Messages to UnreadMessage for reply
                End If
            End If

            DownloadForwardAutoFiles()

            ' New-message checks run only when this user has unread entries, this tab is the
            ' active chat tab and the window is active.
            If (UnreadMessageCollection.CheckUserExists(xArg.Key) AndAlso IsActiveChatTab(xArg.Key)) Then

                If WinMod.IsActiveWindow(Me.Handle) Then
                    CheckNewMessageExists()
                End If

            End If

            ' Called last so the scroll position applies to the fully inserted content.
            SetScrollPosition(xArg)

        Catch ex As Exception
            LogData("GetChatLogforDate", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the gallery's "not found" notice. If the browser reports it already exists, it is
    ''' hidden; otherwise a notice div keyed by the tab Key and holding the translated text is built
    ''' and passed to the page to show.
    ''' </summary>
    Private Sub InsertGalleryNotFoundMessage(xArg As ExtendsChatArgs)
        Try
            If CBool(webChat.Document.InvokeScript("checkgallerynotfoundmessage", {xArg.Key})) Then
                webChat.Document.InvokeScript("hidegallerynotfoundmessage", {xArg.Key})
            Else
                Dim galleryname As String = GetGalleryName(xArg.GalleryView)
                Dim html = String.Format("<div id='gallerynot-{0}' class='msg_alertstatus_main' style='padding-top:20px' >" & _
                                         "<div class='radius_box'><span class='msg_alertstatus'>{1}</span></div></div><br />",
                                         xArg.Key, galleryname)
                webChat.Document.InvokeScript("showgallerynotfoundmessage", {xArg.Key, html})
            End If

        Catch ex As Exception
            LogData("GetChatLogforDate", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a gallery type to its translated "no messages" text, with "Images" for any type not
    ''' listed. If translation throws, the exception is logged and the function returns Nothing.
    ''' </summary>
    Private Function GetGalleryName(galleryview As GalleryType) As String
        Try
            Dim galleryname As String = ChangeLanguageForText("Images")
            Select Case galleryview
                Case GalleryType.AllFiles
                    galleryname = ChangeLanguageForText("No file messages available")
                Case GalleryType.Images
                    galleryname = ChangeLanguageForText("No image messages available")
                Case GalleryType.WordEXCELPDF
                    galleryname = ChangeLanguageForText("No Word messages available")
                Case GalleryType.Poll
                    galleryname = ChangeLanguageForText("No poll messages available")
                Case GalleryType.Links
                    galleryname = ChangeLanguageForText("No link messages available")
                Case GalleryType.AudioVideos
                    galleryname = ChangeLanguageForText("No AV messages available")
                Case GalleryType.Others
                    galleryname = ChangeLanguageForText("No Other messages available")
                Case GalleryType.Starred
                    galleryname = ChangeLanguageForText("No star messages available")
            End Select

            Return galleryname
        Catch ex As Exception
            LogData("GetGalleryName", ex)
        End Try
    End Function
#End Region

End Class
