' Loads older chat history into a chat tab's embedded web view, and manages the previous, next and
' view-latest links and their loaders around it. LoadEarlierMessageLogs reads the request
' attributes and fetches logs, from the server helpers or from the local log database depending on
' CHATLOG_SAVE. It renders them with date headers and stores the oldest loaded message as the
' paging cursor on the tab's ExtendsChatArgs. Requests with a filter_type attribute go to
' LoadEarlierGalleryLogs instead, and both paths call RemoveServerLastMessage so a message already
' on screen is not shown twice. The link helpers build element IDs from prevmsg_, nextmsg_ or
' gprevmsg_ plus a message ID, then either insert new markup or reveal the existing element
' through page script, so every helper must keep the same ID scheme.
Imports System.Data.Entity.Infrastructure
Imports System.Runtime.InteropServices
Imports System.Text
Imports mshtml
Imports OM
Imports OM.Chatroom
Imports OM.Common
Imports OM.File
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Plugin
Imports OM.Snip

Imports OM.RD

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details


    ''' <summary>
    ''' Remove last server message list if exists the message already
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RemoveServerLastMessage(ByVal xArg As ExtendsChatArgs, ByVal userLogLst As List(Of UserLog))
        ' Acts only on a first load, when no cursor is stored yet. It checks up to the last ten
        ' logs for a page element whose ID is c_ plus the message ID. With 25 logs, indices 15 to
        ' 24 are checked; with 4 logs rowNo starts at -6 and is clamped to 0.
        Try
            If String.IsNullOrEmpty(xArg.HistoryFirstMessageID) AndAlso userLogLst IsNot Nothing AndAlso userLogLst.Count > 0 Then
                Dim historymessageid As String = userLogLst(userLogLst.Count - 1).MessageID
                Dim availableMessageList As List(Of String) = New List(Of String)

                Dim rowNo As Int16 = userLogLst.Count - 10
                If rowNo < 0 Then rowNo = 0
                Dim urow As UserLog
                For i As Int16 = rowNo To userLogLst.Count - 1
                    urow = userLogLst(i)
                    Dim elmWrapper As HtmlElement = webChat.Document.GetElementById(String.Format("c_{0}", urow.MessageID))
                    If elmWrapper IsNot Nothing Then
                        availableMessageList.Add(urow.MessageID)
                    End If
                Next
                If availableMessageList.Count > 0 Then
                    ' Removes at most one entry: the first log in list order whose ID was found on
                    ' the page, even when several matched.
                    userLogLst.Remove(userLogLst.Where(Function(x) availableMessageList.Contains(x.MessageID)).FirstOrDefault)
                End If
            End If
        Catch ex As Exception
            ' Errors are only logged, so the caller carries on with the list as it stands.
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles both the first load of a tab and later pages. An empty mid attribute marks the first
    ''' load, which changes trimming, header handling and scrolling below.
    ''' </summary>
    Public Sub LoadEarlierMessageLogs(ByVal cKey As String, ByVal msg As Message)
        Try
            ' Gallery requests are handled entirely by the gallery loader and touch none of the
            ' state set below.
            If msg.HasAttribute("filter_type") Then
                'Gallery
                LoadEarlierGalleryLogs(cKey, msg)
                Exit Sub
            End If

            Dim xArg As ExtendsChatArgs
            Dim datalst As List(Of UserLog)
            Dim userLogLst As List(Of UserLog)

            xArg = ICHAT_TABS.GetExtendsArg(Me, cKey)

            Dim dt As DateTime = StringHelper.UTCFormatDate(msg.GetAttribute("dt"))
            Dim lastMessageID As String = String.Empty
            Dim earlyDate As DateTime = New Date(1900, 1, 1)
            Dim lastDate As DateTime = New Date(1900, 1, 1)

            Dim lastMessageDate As DateTime
            Dim firstMessageID As String
            Dim msgCount As Int16 = 0

            lastMessageID = msg.GetAttribute("mid")
            ' Chat room message IDs may arrive as two pipe-separated parts, and only the second
            ' part is used. For example, "x|m42" becomes "m42".
            If xArg.IsChatRoom AndAlso Not String.IsNullOrEmpty(lastMessageID) AndAlso lastMessageID.Split("|").Length > 1 Then
                lastMessageID = lastMessageID.Split("|")(1)
            End If

            ' Old page markup and its loader are cleared before fetching, so they are gone even if
            ' the fetch fails.
            ClearPrevData(xArg)
            HidePrevMessageLoader(xArg, lastMessageID)

            ' With CHATLOG_SAVE off, history comes from the server helpers, which are also handed
            ' datalst, firstMessageID, lastMessageDate and msgCount. With it on, the local
            ' database is asked for up to _noOfMessage entries earlier than dt and lastMessageID.
            If CHATLOG_SAVE = False Then
                If xArg.IsChatRoom OrElse xArg.IsPluginGroupChat Then
                    userLogLst = ChatLogHelper.GetServerRoomLogs(xArg.Key, datalst, firstMessageID, lastMessageDate, msgCount)
                    RemoveServerLastMessage(xArg, userLogLst)
                Else
                    userLogLst = ChatLogHelper.GetServerUserLogs(UserID(xArg.Key), datalst, firstMessageID, lastMessageDate, msgCount)
                    RemoveServerLastMessage(xArg, userLogLst)
                End If
            Else
                If xArg.IsChatRoom OrElse xArg.IsPluginGroupChat Then
                    userLogLst = OMLOGDB.GetEarlierChatLog(xArg.Key, dt, lastMessageID, _noOfMessage, False, New Date(1900, 1, 1), "", False, New Date(1900, 1, 1))
                Else
                    userLogLst = OMLOGDB.GetEarlierChatLog(CStr(UserID(xArg.Key)), dt, lastMessageID, _noOfMessage, False, New Date(1900, 1, 1), "", False, New Date(1900, 1, 1))
                End If
            End If

            ' Trimming applies only to plugin group chats, and only on a first load.
            If userLogLst IsNot Nothing AndAlso userLogLst.Count > 0 AndAlso xArg.IsPluginGroupChat AndAlso String.IsNullOrEmpty(lastMessageID) Then
                TrimLogMessages(userLogLst)
            End If

            If userLogLst IsNot Nothing AndAlso userLogLst.Count > 0 Then
                If xArg.IsChatRoom Then
                    ' For chat rooms, lastDate is the day of the oldest log and earlyDate is the
                    ' day of the newest log plus three days. Logs from day 5 to day 9 give
                    ' lastDate day 5 and earlyDate day 12. Both bound the acknowledgement request
                    ' further down.
                    lastDate = ToDateTime(userLogLst.OrderBy(Function(log) log.CreatedTime).Select(Function(log) log.CreatedTime).FirstOrDefault).Date
                    earlyDate = ToDateTime(userLogLst.OrderByDescending(Function(log) log.CreatedTime).Select(Function(log) log.CreatedTime).FirstOrDefault).Date
                    earlyDate = DateAdd(DateInterval.Day, 3, earlyDate)
                End If

                ' The last list entry is taken as the newest. Its day decides which duplicate
                ' header is removed and whether the request date needs a header of its own.
                Dim logEndDate As DateTime = ToDateTime(userLogLst(userLogLst.Count - 1).CreatedTime)
                RemoveSameHeader(xArg, logEndDate)

                If dt.Year > 1900 AndAlso dt.Date <> logEndDate.Date Then
                    DisplayDateHeader(xArg.Key, dt, True)
                End If

                InsertHtml(xArg.Key, AppendChatLogs(xArg, userLogLst))
                If CHATLOG_SAVE = False Then
                    ' Reactions are appended only for server-loaded history, using the datalst
                    ' passed to the server helper.
                    AppendReactMessages(datalst, xArg.IsChatRoom OrElse xArg.IsGroupChat)
                End If

                '// Show last online date header if earlier message list count is equal or less than number of message limit or account contains less messages
                If xArg.IsChatRoom = False AndAlso String.IsNullOrEmpty(xArg.HistoryFirstMessageID) Then
                    If logEndDate.Date <> Now.Date AndAlso xArg.NewMessageExists = False Then
                        DisplayDateHeader(xArg.Key, Now) 'This method will display last online date header if lastchatdate is less than current date
                    End If
                End If

                ' When tcnt is sent, it replaces the returned-log count in deciding whether more
                ' pages exist. An unparsable tcnt leaves msgCount at 0, so no previous link is
                ' shown.
                If msg.HasAttribute("tcnt") Then
                    Dim [cstr] As String = msg.GetAttribute("tcnt")
                    Integer.TryParse([cstr], msgCount)
                Else
                    msgCount = userLogLst.Count
                End If

                ' The first entry is the oldest loaded message and becomes the cursor for the next
                ' page request.
                lastMessageDate = ToDateTime(userLogLst(0).CreatedTime)
                firstMessageID = userLogLst(0).MessageID

                ' The previous link appears only for a full page. With a page size of 20, a count
                ' of 20 or more shows it and 19 does not.
                If msgCount >= _noOfMessage Then
                    DisplayShowPreviousMessageLink(xArg, 0, firstMessageID)
                End If

                If xArg.IsPluginGroupChat Then
                    webChat.Document.InvokeScript("movesubjecttotop", {xArg.Key})
                End If

            ElseIf String.IsNullOrEmpty(firstMessageID) Then
                ' When nothing came back and no cursor was produced, the cursor stays at the
                ' request's own date and message ID, so the next request resumes from the same
                ' point.
                lastMessageDate = dt
                firstMessageID = lastMessageID
            End If

            ' The cursor is stored on the tab args. Later page requests read it, and
            ' RemoveServerLastMessage skips its work once HistoryFirstMessageID is set.
            xArg.HistoryFromDate = lastMessageDate
            xArg.HistoryFirstMessageID = firstMessageID

            If CHATLOG_SAVE = False Then
                xArg.HistoryFirstMessageDate = lastMessageDate
            End If

            ' A first load jumps to the bottom. A later page keeps the view on the message that
            ' was at the top before the insert; the IIf always picks lastMessageID here, because
            ' this branch requires it to be non-empty.
            If String.IsNullOrEmpty(lastMessageID) Then
                ScrollToBottom(xArg)
            ElseIf userLogLst IsNot Nothing AndAlso userLogLst.Count > 0 Then
                ScrollMessage(xArg, CStr(IIf(Not String.IsNullOrEmpty(lastMessageID), lastMessageID, firstMessageID)))
                ScrollForSmoothLoad(xArg)
            End If

            ' The acknowledgement request needs both dates, and those are set only when a chat
            ' room page returned logs.
            If xArg.IsChatRoom AndAlso earlyDate.Year > 1900 AndAlso lastDate.Year > 1900 Then
                ChatRoom.RequestAcknowledgedChatroomMessage(String.Format("A||0|{0}|", xArg.Key), earlyDate, lastDate)
            End If

            'for room logs continue from server
            If CHATLOG_SAVE = False AndAlso userLogLst IsNot Nothing AndAlso userLogLst.Count = 0 AndAlso msgCount >= _noOfMessage Then
                ' With server history, an empty result that still reports a full count continues
                ' loading directly from the server, starting from the cursor values just stored.
                LoadChatRoomLogsFromServer(xArg, lastMessageDate, firstMessageID)
            End If
        Catch ex As Exception
            LogData("LoadChatRoomLogs2", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gallery history always comes from the server helpers, whatever CHATLOG_SAVE is set to. It
    ''' pages backwards using GalleryHistoryFirstMessageID, a cursor kept separate from the chat
    ''' cursor.
    ''' </summary>
    Public Sub LoadEarlierGalleryLogs(ByVal cKey As String, ByVal msg As Message)
        Try
            Dim xArg As ExtendsChatArgs
            Dim roomLogLst As List(Of UserLog)
            Dim userLogLst As List(Of UserLog)

            xArg = ICHAT_TABS.GetExtendsArg(Me, cKey)

            Dim lastGalleryMessageID As String
            Dim firstGalleryMessageID As String
            Dim lastMessageDate As DateTime
            Dim msgCount As Int16 = 0

            roomLogLst = Nothing
            ' An empty gallery cursor means this is the first gallery load.
            lastGalleryMessageID = xArg.GalleryHistoryFirstMessageID
            firstGalleryMessageID = String.Empty

            If IsWebBrowserDisposed(True) Then Exit Sub

            ' Caching the DOM document and clearing old gallery content have their own error
            ' handler, so a failure here is logged without stopping the fetch.
            Try
                _htmlDocument = TryCast(webChat.Document.DomDocument, IHTMLDocument2)

                If String.IsNullOrEmpty(lastGalleryMessageID) Then
                    ClearGalleryPrevData(xArg)
                End If
            Catch ex As Exception
                LogData("LoadEarlierGalleryLogs", ex)
            End Try

            If xArg.IsChatRoom OrElse xArg.IsPluginGroupChat Then
                userLogLst = ChatLogHelper.GetServerRoomLogs(xArg.Key, roomLogLst, firstGalleryMessageID, lastMessageDate, msgCount)
            Else
                userLogLst = ChatLogHelper.GetServerUserLogs(UserID(xArg.Key), roomLogLst, firstGalleryMessageID, lastMessageDate, msgCount)
            End If
            ' RemoveServerLastMessage checks the chat cursor HistoryFirstMessageID, not the
            ' gallery cursor, so whether it acts here depends on the chat history state.
            RemoveServerLastMessage(xArg, userLogLst)

            HideGalleryPrevMessageLoader(xArg, lastGalleryMessageID)
            HideGalleryLoadingImage(xArg)
            Dim sb As New StringBuilder
            If userLogLst IsNot Nothing AndAlso userLogLst.Count > 0 Then
                ' The list is reversed before rendering. Afterwards the last entry is the one that
                ' was first as returned, and it becomes the next gallery cursor below.
                userLogLst.Reverse()
                sb.Append(AppendChatLogs(xArg, userLogLst, False, True))
                If msg.HasAttribute("tcnt") Then
                    Dim [cstr] As String = msg.GetAttribute("tcnt")
                    Integer.TryParse([cstr], msgCount)
                Else
                    msgCount = userLogLst.Count
                End If
                lastMessageDate = ToDateTime(userLogLst(userLogLst.Count - 1).CreatedTime)
                firstGalleryMessageID = userLogLst(userLogLst.Count - 1).MessageID
            End If

            ' The not-found notice is hidden before new content goes in. It is added back at the
            ' end only if the gallery is still empty.
            webChat.Document.InvokeScript("hidegallerynotfoundmessage", {xArg.Key})

            ' A follow-up page is inserted and scrolled to the item that was the previous cursor.
            ' A first load is appended and the gallery is scrolled to the top.
            If Not String.IsNullOrEmpty(lastGalleryMessageID) Then
                InsertGalleryHtml(xArg.Key, sb.ToString)
                GalleryScrollMessage(xArg, lastGalleryMessageID)
            Else
                AppendGalleryHtml(xArg.Key, sb.ToString)
                webChat.Document.InvokeScript("galleryscrolltotop", {"galleryinfo_" & xArg.Key})
            End If

            ' The cursor advances only when a page returned logs, so an empty page leaves the
            ' previous cursor in place.
            If Not String.IsNullOrEmpty(firstGalleryMessageID) Then
                xArg.GalleryHistoryFirstMessageID = firstGalleryMessageID
                xArg.GalleryHistoryFirstMessageDate = lastMessageDate
            End If

            ' When no further full page is expected, the page script reports whether the gallery
            ' has any content. The not-found notice is added only when that result converts to
            ' False.
            If userLogLst IsNot Nothing AndAlso userLogLst.Count > 0 AndAlso msgCount >= _noOfMessage Then
                DisplayGalleryShowPreviousMessageLink(xArg, 0, firstGalleryMessageID)
            Else
                If Not CBitToBoolean(CStr(webChat.Document.InvokeScript("havegallerycontent", {xArg.Key}))) Then
                    InsertGalleryNotFoundMessage(xArg)
                End If
            End If
        Catch ex As Exception
            LogData("LoadEarlierGalleryLogs", ex)
        End Try
    End Sub

    '/// Load next logs
    Private Sub DisplayShowPreviousMessageLink(ByVal monthCnt As Int16, ByVal lastMessageID As String)
        ' Convenience overload that uses the current tab's args from GetExtendsArg.
        DisplayShowPreviousMessageLink(GetExtendsArg(), monthCnt, lastMessageID)
    End Sub

    ''' <summary>
    ''' Returns True only when the View Latest Messages bar was added; every early exit and any
    ''' exception return False. A non-forward call needs a search date other than today, plus local
    ''' messages after that date.
    ''' </summary>
    Private Function DisplayShowEarlierMessageLink(ByVal xArg As ExtendsChatArgs, Optional ByVal isForward As Boolean = False) As Boolean
        Try
            If IsWebBrowserDisposed(True) Then Exit Try

            ' A DateDiff of 0 days means the search date is today, so there is nothing newer to
            ' offer.
            If isForward = False AndAlso (String.IsNullOrEmpty(xArg.SearchMessageDate) OrElse (Not String.IsNullOrEmpty(xArg.SearchMessageDate) AndAlso DateDiff(DateInterval.Day, ConvertDateString(xArg.SearchMessageDate).Date, Now.Date) = 0)) Then
                Exit Try
            End If

            '/// Dont request for prev message for normal group chat locally
            If xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat Then Exit Try

            ' Rooms and group chats are looked up by room key, and one-to-one chats by numeric
            ' user ID. The other value stays 0 or empty.
            Dim uid As Int64
            Dim roomid As String = String.Empty

            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                roomid = xArg.Key
            Else
                uid = UserID(xArg.Key)
            End If

            If Not isForward AndAlso Not OMLOGDB.CheckMessageExistsAfterMessageDate(CDate(xArg.SearchMessageDate), uid, roomid) Then
                Exit Try
            End If

            ' The next-messages link is added before the bar, and both go through AppendNextHtml.
            DisplayShowNextMessageLink(xArg)

            Dim command As String
            Dim strHtml As String

            ' The onclick calls back into the host through window.external, with the tab key in
            ' single quotes. The label's ID, e_ plus the key, is the element
            ' HideEarlierMessageLoader later targets.
            command = String.Format("window.external.ShowEarlierlog('{0}');updateselectedmessagecount('{0}')", xArg.Key)
            strHtml = String.Format("<div class='load-latest-message view-latest-message'><div id='e_{0}' class='log-label'><span class='info' onclick=""{1}"">{2}</span></div><div class='sep'></div></div>", xArg.Key, command, ChangeLanguageForText("View Latest Messages"))

            HideEarlierMessageLoader(xArg)
            AppendNextHtml(xArg.Key, strHtml)

            ' The latest-msg class stays on the panel while the bar is shown, and
            ' HideEarlierMessageLoader removes it.
            webChat.Document.InvokeScript("addclasspanelbody", {xArg.Key, "latest-msg"})

            Return True

        Catch ex As Exception
            LogData("DisplayShowPreviousMessageLink", ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Undoes the page state set by DisplayShowEarlierMessageLink. It does nothing once the form or
    ''' the browser is disposed.
    ''' </summary>
    Public Sub HideEarlierMessageLoader(ByVal xArg As ExtendsChatArgs)
        Try
            If Me.IsDisposed Then Exit Sub

            If IsWebBrowserDisposed(True) Then Exit Sub

            webChat.Document.InvokeScript("hideearliermsgloader", {"e_" & xArg.Key})
            webChat.Document.InvokeScript("removeclasspanelbody", {xArg.Key, "latest-msg"})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function CheckEarlierMessageDisplay(ByVal xArg As ExtendsChatArgs) As Boolean
        Try
            ' The script result is compared with "1". Any other result, or an exception, returns
            ' False.
            Return (webChat.Document.InvokeScript("checkearlymessageexists", {xArg.Key}) = "1")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The link ID is nextmsg_ plus HistoryNextMessageID. This is the same form
    ''' GetPreviousMessageID produces with isForwardMessage True, which lets ShowPrevMessageLink
    ''' reveal it again.
    ''' </summary>
    Private Sub DisplayShowNextMessageLink(ByVal xArg As ExtendsChatArgs)
        Try
            If IsWebBrowserDisposed(True) Then Exit Sub

            '/// Dont request for prev message for normal group chat locally
            If xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat Then Exit Sub

            Dim elementID As String
            Dim command As String
            Dim html As String

            elementID = String.Format("nextmsg_{0}", xArg.HistoryNextMessageID)
            ' The link markup is built only once per ID. When the element already exists, it is
            ' only made visible again.
            If Not CBool(ICHAT_TABS.HasElement(Me, xArg, elementID)) Then
                Dim plusUrl As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("more2_18", "more2_18_g"), GetTemplateValue("more2_18.png", "more2_18_g.png"))
                Dim loadingUrl As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("dots_loading", "dots_loading_g3"), GetTemplateValue("dots_loading.gif", "dots_loading_g3.gif"))

                command = "window.external.ShowNextLogs('" & xArg.Key & "', '" & xArg.HistoryNextMessageID & "')"
                Dim text As String = ChangeLanguageForText("Show Next Messages")

                ' The markup holds a loading image and a plus image whose click calls
                ' ShowNextLogs, followed by an empty next_message_container.
                html = String.Format("<div id='{0}' class='previous_message next_message'><img class='load' src=""{2}"" /><img class='info' onclick=""{3}"" title='{4}' src=""{1}"" style='display:inline' /></div><div class='sep'></div><div class='next_message_container'></div>", elementID, plusUrl, loadingUrl, command, text)
                AppendNextHtml(xArg.Key, html)
            Else
                ShowPrevMessageLink(xArg, xArg.HistoryNextMessageID, True)
            End If
        Catch ex As Exception
            LogData("DisplayShowPreviousMessageLink", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the previous-messages link for lastMessageID, or only reveals it when an element with
    ''' that ID already exists. Plain group chats never get one.
    ''' </summary>
    Private Sub DisplayShowPreviousMessageLink(ByVal xArg As ExtendsChatArgs, ByVal monthCnt As Int16, ByVal lastMessageID As String, Optional ByVal isForwardMessage As Boolean = False)
        Try
            If IsWebBrowserDisposed(True) Then Exit Sub

            '/// Dont request for prev message for normal group chat locally
            If xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat Then Exit Sub

            Dim elementID As String
            Dim html As String
            elementID = GetPreviousMessageID(lastMessageID, isForwardMessage)

            If Not CBool(ICHAT_TABS.HasElement(Me, xArg, elementID)) Then
                html = GetShowPreviousMessageLink(xArg, monthCnt, lastMessageID, isForwardMessage)
                InsertHtml(xArg.Key, html)
            Else
                ShowPrevMessageLink(xArg, lastMessageID)
            End If
        Catch ex As Exception
            LogData("DisplayShowPreviousMessageLink", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gallery counterpart of DisplayShowPreviousMessageLink. It uses gprevmsg_ IDs, the gallery
    ''' element check and the gallery history type.
    ''' </summary>
    Private Sub DisplayGalleryShowPreviousMessageLink(ByVal xArg As ExtendsChatArgs, ByVal monthCnt As Int16, ByVal lastMessageID As String)
        Try
            If IsWebBrowserDisposed(True) Then Exit Sub

            '/// Dont request for prev message for normal group chat locally
            If xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat Then Exit Sub

            Dim elementID As String
            Dim command As String
            Dim html As String

            elementID = String.Format("gprevmsg_{0}", lastMessageID)
            If Not CBool(ICHAT_TABS.HasGalleryElement(Me, xArg, elementID)) Then
                Dim loadingUrl As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("dots_loading", "dots_loading_g3"), GetTemplateValue("dots_loading.gif", "dots_loading_g3.gif"))
                Dim plusUrl As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("more2_18", "more2_18_g"), GetTemplateValue("more2_18.png", "more2_18_g.png"))

                ' The last argument is 'true' here, whereas GetShowPreviousMessageLink passes
                ' 'false', so ShowMorelog can tell gallery requests from chat requests.
                command = "window.external.ShowMorelog('" & xArg.Key & "', " & CStr(monthCnt) & ",'" & lastMessageID & "','" & CStr(xArg.GalleryChatHistoryType) & "','true')"
                Dim text As String = ChangeLanguageForText("Show Previous Messages")

                html = String.Format("<div id='{0}' class='galleryprevious_message'><img class='load' src=""{1}"" /><img class='info' src=""{2}"" onclick=""{3}"" title='{4}' style='display:inline' /></div><div class='sep'></div>", elementID, loadingUrl, plusUrl, command, text)
                ' Added with AppendGalleryHtmlEnd, whereas the chat link goes through InsertHtml.
                AppendGalleryHtmlEnd(xArg.Key, html)
            Else
                ShowGalleryPrevMessageLink(xArg, lastMessageID)
            End If
        Catch ex As Exception
            LogData("DisplayGalleryShowPreviousMessageLink", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the dots loading image through the tab helper. The image path is built before the
    ''' browser check; only the insert is skipped when the browser is disposed.
    ''' </summary>
    Public Sub InsertTopLoadingImage(ByVal xArg As ExtendsChatArgs)
        Try
            If Me.IsDisposed Then Exit Sub
            Dim loadingUrl As String
            loadingUrl = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("dots_loading", "dots_loading_g3"), GetTemplateValue("dots_loading.gif", "dots_loading_g3.gif"))

            If Not IsWebBrowserDisposed(True) Then
                ICHAT_TABS.InsertTopLoadingImage(Me, xArg.Key, loadingUrl)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the link markup but does not insert it. On an exception it logs and returns Nothing.
    ''' </summary>
    Private Function GetShowPreviousMessageLink(ByVal xArg As ExtendsChatArgs, ByVal monthCnt As Int16, ByVal lastMessageID As String, Optional ByVal isForwardMessage As Boolean = False) As String
        Try
            Dim elementID As String
            Dim command As String
            Dim html As String

            elementID = GetPreviousMessageID(lastMessageID, isForwardMessage)
            Dim plusUrl As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("more2_18", "more2_18_g"), GetTemplateValue("more2_18.png", "more2_18_g.png"))
            Dim loadingUrl As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("dots_loading", "dots_loading_g3"), GetTemplateValue("dots_loading.gif", "dots_loading_g3.gif"))

            ' monthCnt, lastMessageID and ChatHistoryType are written into the onclick call to
            ' ShowMorelog, so the click later sends the same cursor back to the host.
            command = "window.external.ShowMorelog('" & xArg.Key & "', " & CStr(monthCnt) & ",'" & lastMessageID & "','" & CStr(xArg.ChatHistoryType) & "','false')"

            html = String.Format("<div id='{0}' class='previous_message'><img class='load' src=""{2}"" /><img class='info' onclick=""{3}"" title='{4}' src=""{1}"" style='display:inline' /></div><div class='sep'></div>", elementID, plusUrl, loadingUrl, command, ChangeLanguageForText("Show Previous Messages"))

            Return html
        Catch ex As Exception
            LogData("DisplayShowPreviousMessageLink", ex)
        End Try
    End Function

    Private Function GetPreviousMessageID(ByVal lastMessageId As String, Optional ByVal isForwardMessage As Boolean = False) As String
        ' For example, ID m42 gives prevmsg_m42, or nextmsg_m42 when isForwardMessage is True. The
        ' chat link methods build their element IDs through this helper.
        Return String.Format("{0}_{1}", IIf(isForwardMessage, "nextmsg", "prevmsg"), lastMessageId)
    End Function

    ''' <summary>
    ''' Starts loading the next page. If the link element exists and no text search is active, page
    ''' script clicks it, so the same path as a user click runs; otherwise ChatLog reloads history
    ''' for _sendKey.Bare.
    ''' </summary>
    Private Sub ClickPrevMessageLink(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String, Optional ByVal isForwardMessage As Boolean = False)
        Try
            If Me.IsDisposed Then Exit Sub

            SetPrevHighlightsLength()

            Dim elementID As String
            elementID = GetPreviousMessageID(lastMessageId, isForwardMessage)

            If CBool(ICHAT_TABS.HasElement(Me, xArg, elementID)) AndAlso Not _isTextSearch Then
                webChat.Document.InvokeScript("clickprevmsg", {xArg.Key, elementID})

            Else
                ChatLog(_sendKey.Bare, xArg.ChatHistoryType, True)

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reveals an existing link through page script and never creates one.
    ''' </summary>
    Private Sub ShowPrevMessageLink(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String, Optional ByVal isForwardMessage As Boolean = False)
        Try
            If Me.IsDisposed OrElse IsWebBrowserDisposed(True) Then Exit Sub
            Dim elementID As String
            elementID = GetPreviousMessageID(lastMessageId, isForwardMessage)

            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.InvokeScript("showprevmsg", {xArg.Key, elementID})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gallery counterpart of ShowPrevMessageLink, using the gprevmsg_ ID form built in
    ''' DisplayGalleryShowPreviousMessageLink.
    ''' </summary>
    Private Sub ShowGalleryPrevMessageLink(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String)
        Try
            If Me.IsDisposed OrElse IsWebBrowserDisposed(True) Then Exit Sub

            Dim elementID As String
            elementID = String.Format("gprevmsg_{0}", lastMessageId)
            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.InvokeScript("showgalleryprevmsg", {xArg.Key, elementID})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the gallery link's loader. Application.DoEvents then processes pending window
    ''' messages, so the loader can be painted before the caller continues.
    ''' </summary>
    Private Sub ShowGalleryPrevMessageLoader(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String)
        Try
            If Me.IsDisposed Then Exit Sub

            Dim elementID As String
            elementID = String.Format("gprevmsg_{0}", lastMessageId)

            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.InvokeScript("showgalleryprevmsgloader", {xArg.Key, elementID})
            End If

            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
