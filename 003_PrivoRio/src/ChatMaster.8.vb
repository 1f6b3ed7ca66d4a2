' Loads older pages of chat history into the embedded browser of a chat tab, and manages the "show
' previous", "show next" and "view latest" links and loading indicators around them.
' LoadEarlierMessageLogs reads the request's attributes and fetches a page either from the local
' log store or from the server helpers, depending on CHATLOG_SAVE. It then renders the page,
' places links and stores the oldest message as the cursor on the tab's ExtendsChatArgs for the
' next request. Media requests go through a parallel gallery path with their own Gallery* cursor
' and "gprevmsg_" element ids. Each link's element id is a prefix plus a message ID, so the
' helpers can find, re-show or hide it through page scripts.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Web
Imports ExitMsg = OM.DragDrop.Modfiletransfer.ExitReason
Imports FileReceive = OM.DragDrop.FileReceive
Imports OM.Common.Func
Imports OM.Common.Img
Imports OM.Common.Imo
Imports OM.Common.ImportExport
Imports OM.Common.Modcommon
Imports OM.Common.NameFunction
Imports OM.Common.Security
Imports OM.Common.StringHelper
Imports OM.DragDrop
Imports OM.DragDrop.Modfiletransfer
Imports OM.OMDB
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.server
Imports OM.Snip
Imports OM.Client
Imports mshtml
Imports OM.Packet.protocol
Imports System.Web.Script.Serialization
Imports Action = OM.Common.Modcommon.Action
Imports Newtonsoft.Json
Imports System.Data.Entity.SqlServer
Imports OM
Imports OM.OMDB.DTO

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Global Declaration"

#End Region

    ''' <summary>
    ''' Fetches and renders the next older page of text history for the tab named by cKey. The
    ''' request's "dt" and "mid" attributes are the date and ID of the message the page must end
    ''' before; an empty "mid" marks the tab's first history load.
    ''' </summary>
    Public Sub LoadEarlierMessageLogs(ByVal cKey As String, ByVal msg As client.Message)
        Try
            ' A "filter_type" attribute marks a media/gallery request, which has its own cursor
            ' and container, so the text path is skipped entirely.
            If msg.HasAttribute("filter_type") Then
                LoadEarlierGalleryLogs(cKey, msg)
                Exit Sub
            End If

            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, cKey)
            Dim chatLogMessages As List(Of OMDB.DTO.UserLog)
            Dim logs As List(Of OMDB.DTO.UserLog)
            Dim lastmessageDate As DateTime = UTCFormatDate(msg.GetAttribute("dt"))
            Dim lastMessageKey As String = String.Empty
            Dim acknowledgedLastDate As DateTime = New DateTime(1900, 1, 1)
            Dim acknowledgedFirstDate As DateTime = New DateTime(1900, 1, 1)
            Dim tsize As Short
            Dim fmid As String
            Dim firstMessageDate As DateTime

            ''get current message key
            lastMessageKey = msg.GetAttribute("mid")
            ' Chat room keys may arrive as "prefix|id"; only the part after the first bar is kept,
            ' so "X|123" becomes "123" and matches the ID used for scrolling and the local query.
            If (xArg.IsChatRoom AndAlso Not String.IsNullOrEmpty(lastMessageKey) AndAlso Split(lastMessageKey, "|").Length > 1) Then
                lastMessageKey = Split(lastMessageKey, "|")(1)
            End If

            ' Any previous-page link and loader already shown for this position are removed before
            ' new content is inserted, so that they are not left above the new page.
            ClearPrevData(xArg)
            HidePrevMessageLoader(xArg, lastMessageKey, False)

            ' With local saving off, history comes from the server helpers, which are handed
            ' chatLogMessages, fmid, firstMessageDate and tsize. Otherwise the local store is
            ' queried for up to _noOfMessage entries before lastmessageDate/lastMessageKey.
            If Not CHATLOG_SAVE Then
                If (xArg.IsChatRoom OrElse xArg.IsPluginGroupChat) Then
                    logs = ChatLogHelper.GetServerRoomLogs(xArg.Key, chatLogMessages, fmid, firstMessageDate, tsize)
                Else
                    logs = ChatLogHelper.GetServerUserLogs(UserID(xArg.Key), chatLogMessages, fmid, firstMessageDate, tsize)
                End If

                ' Applied to the server page before rendering; the local-store branch does not
                ' call it.
                RemoveServerLastMessage(xArg, logs)
            Else
                If (xArg.IsChatRoom OrElse xArg.IsPluginGroupChat) Then
                    logs = OMLOGDB.GetEarlierChatLog(xArg.Key, lastmessageDate, lastMessageKey, _noOfMessage, False, New DateTime(1900, 1, 1), "", False, New DateTime(1900, 1, 1))
                Else
                    logs = OMLOGDB.GetEarlierChatLog(UserID(xArg.Key), lastmessageDate, lastMessageKey, _noOfMessage, False, New DateTime(1900, 1, 1), "", False, New DateTime(1900, 1, 1))
                End If
            End If
            ' On a plugin group chat's first load (no message key), the fetched list is trimmed
            ' before rendering.
            If logs IsNot Nothing AndAlso logs.Count > 0 AndAlso xArg.IsPluginGroupChat AndAlso String.IsNullOrEmpty(lastMessageKey) Then
                TrimLogMessages(logs)
            End If
            If logs IsNot Nothing AndAlso logs.Count > 0 Then
                If xArg.IsChatRoom Then
                    ' For chat rooms the page's date span is recorded: the earliest CreatedTime's
                    ' date, and the latest date pushed forward three days. If the newest entry
                    ' falls on day D, the acknowledgement window below runs up to D+3.
                    acknowledgedFirstDate = ToDateTime(logs.OrderBy(Function(log) log.CreatedTime).Select(Function(log) log.CreatedTime).FirstOrDefault).Date
                    acknowledgedLastDate = ToDateTime(logs.OrderByDescending(Function(log) log.CreatedTime).Select(Function(log) log.CreatedTime).FirstOrDefault).Date
                    acknowledgedLastDate = DateAdd(DateInterval.Day, 3, acknowledgedLastDate)
                End If

                ' seq is the CreatedTime of the last list entry; headers for that date are
                ' cleared, and a header is drawn for the request date only when it is real (year
                ' after 1900) and falls on a different day.
                Dim seq As DateTime = ToDateTime(logs.Item(logs.Count - 1).CreatedTime)
                RemoveSameHeader(xArg, seq, False)
                If lastmessageDate.Year > 1900 Then
                    If lastmessageDate.Date <> seq.Date Then
                        DisplayDateHeader(xArg.Key, lastmessageDate, True, False)
                    End If
                End If
                InsertHtml(xArg.Key, AppendChatLogs(xArg, logs, False, False))
                If Not CHATLOG_SAVE Then
                    ' Reactions are only applied for server-sourced pages, because chatLogMessages
                    ' is only passed to the server helpers.
                    AppendReactMessages(chatLogMessages, xArg.IsChatRoom OrElse xArg.IsGroupChat)
                End If
                ' An empty HistoryFirstMessageID means nothing has been loaded into this
                ' one-to-one tab yet. If that page did not end today and no new message is
                ' pending, a header for today is added.
                If Not xArg.IsChatRoom AndAlso String.IsNullOrEmpty(xArg.HistoryFirstMessageID) Then
                    If seq.Date <> Now.Date AndAlso Not xArg.NewMessageExists Then
                        DisplayDateHeader(xArg.Key, Now, False, False)
                    End If
                End If
                ' The total reported in "tcnt" takes priority over the page length. A non-numeric
                ' value makes TryParse yield 0, which suppresses the previous-messages link.
                If msg.HasAttribute("tcnt") Then
                    Dim strCount As String = msg.GetAttribute("tcnt")
                    Integer.TryParse(strCount, tsize)
                Else
                    tsize = logs.Count
                End If

                ' logs(0) becomes the new cursor: its date and ID are what the next "Show Previous
                ' Messages" click requests.
                firstMessageDate = ToDateTime(logs(0).CreatedTime)
                fmid = logs(0).MessageID

                ' The link appears only when a full page came back. For example, with a page size
                ' of 20, a count of 20 shows it and a count of 12 means the start of history was
                ' reached.
                If tsize >= _noOfMessage Then
                    DisplayShowPreviousMessageLink(xArg, 0, fmid, False)
                End If

                If xArg.IsPluginGroupChat Then
                    webChat.Document.InvokeScript("movesubjecttotop", New [String]() {xArg.Key})
                End If
            Else
                ' When nothing was returned and no cursor came back, the cursor stays at the
                ' message the request started from, so the next request repeats the same position
                ' rather than reading an empty ID.
                If String.IsNullOrEmpty(fmid) Then
                    firstMessageDate = lastmessageDate
                    fmid = lastMessageKey
                End If
            End If

            xArg.HistoryFromDate = firstMessageDate
            xArg.HistoryFirstMessageID = fmid
            ' HistoryFirstMessageDate is only refreshed in server mode; local mode relies on
            ' HistoryFromDate.
            If Not CHATLOG_SAVE Then
                xArg.HistoryFirstMessageDate = firstMessageDate
            End If

            ' A first load scrolls to the newest message. A paging load instead keeps the message
            ' the user was reading in view while older content is inserted above it. The IIf
            ' always picks lastMessageKey here, because this branch requires it to be non-empty.
            If String.IsNullOrEmpty(lastMessageKey) Then
                ScrollToBottom(xArg, False, False)
            Else
                If logs IsNot Nothing AndAlso logs.Count > 0 Then
                    ScrollMessage(xArg, CStr(IIf(Not String.IsNullOrEmpty(lastMessageKey), lastMessageKey, fmid)))
                    ScrollForSmoothLoad(xArg, 0)
                End If
            End If

            ' Both dates stay at the 1900 default unless a chat room page was rendered, so this
            ' request is only sent for a non-empty room page.
            If xArg.IsChatRoom AndAlso acknowledgedLastDate.Year > 1900 AndAlso acknowledgedFirstDate.Year > 1900 Then
                ChatRoom.RequestAcknowledgedChatroomMessage(String.Format("A||0|{0}|", xArg.Key), acknowledgedLastDate, acknowledgedFirstDate, 0)
            End If

            If Not CHATLOG_SAVE Then
                ' An empty server page that still reports at least a full page count triggers a
                ' further server fetch from the current cursor.
                If logs IsNot Nothing AndAlso logs.Count = 0 AndAlso tsize >= _noOfMessage Then
                    LoadChatRoomLogsFromServer(xArg, firstMessageDate, fmid, GalleryType.None)
                End If
            End If
        Catch ex As Exception
            LogData("LoadChatRoomLogs2", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the next page of media entries for the tab's gallery. It always uses the server
    ''' helpers and pages on GalleryHistoryFirstMessageID; an empty ID means the gallery is being
    ''' opened fresh and is cleared first.
    ''' </summary>
    Public Sub LoadEarlierGalleryLogs(ByVal cKey As String, ByVal msg As client.Message)
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, cKey)
            Dim chatLogMessages As List(Of OMDB.DTO.UserLog) = Nothing
            Dim logs As List(Of OMDB.DTO.UserLog)
            Dim lastMessageKey As String = xArg.GalleryHistoryFirstMessageID
            Dim fmid As String = String.Empty
            Dim fromDate As DateTime
            Dim tsize As Short

            If IsWebBrowserDisposed(True) Then
                Exit Sub
            End If

            ' The DOM reference and clearing are wrapped separately, so a failure there is logged
            ' without stopping the fetch and render below.
            Try
                _htmlDocument = TryCast(webChat.Document.DomDocument, IHTMLDocument2)

                If String.IsNullOrEmpty(lastMessageKey) Then
                    ClearGalleryPrevData(xArg)
                End If
            Catch ex As Exception
                LogData("LoadEarlierGalleryLogs", ex)
            End Try

            If xArg.IsChatRoom OrElse xArg.IsPluginGroupChat Then
                logs = ChatLogHelper.GetServerRoomLogs(xArg.Key, chatLogMessages, fmid, fromDate, tsize)
            Else
                logs = ChatLogHelper.GetServerUserLogs(UserID(xArg.Key), chatLogMessages, fmid, fromDate, tsize)
            End If

            RemoveServerLastMessage(xArg, logs)

            HideGalleryPrevMessageLoader(xArg, lastMessageKey)
            HideGalleryLoadingImage(xArg)

            Dim html As New StringBuilder()

            If logs IsNot Nothing AndAlso logs.Count > 0 Then
                ' The page is reversed before rendering. Afterwards the last element is the one
                ' the text path reads as logs(0), and it becomes the gallery cursor below.
                logs.Reverse()

                html.Append(AppendChatLogs(xArg, logs, False, True))

                If msg.HasAttribute("tcnt") Then
                    Dim strCount As String = msg.GetAttribute("tcnt")
                    Integer.TryParse(strCount, tsize)
                Else
                    tsize = logs.Count
                End If

                fromDate = ToDateTime(logs(logs.Count - 1).CreatedTime)
                fmid = logs(logs.Count - 1).MessageID
            End If

            ' Any earlier "not found" notice is hidden first; it is re-added at the end only if
            ' the gallery is still empty.
            webChat.Document.InvokeScript("hidegallerynotfoundmessage", New String() {xArg.Key})

            ' Paging loads insert the HTML and scroll to the entry that was the old cursor. A
            ' fresh load appends it and scrolls the "galleryinfo_" container to the top.
            If Not String.IsNullOrEmpty(lastMessageKey) Then
                InsertGalleryHtml(xArg.Key, html.ToString)
                GalleryScrollMessage(xArg, lastMessageKey)
            Else
                AppendGalleryHtml(xArg.Key, html.ToString(), "")
                webChat.Document.InvokeScript("galleryscrolltotop", New String() {String.Concat("galleryinfo_", xArg.Key)})
            End If

            ' The cursor only advances when a page was rendered, so an empty reply leaves the
            ' previous position in place for a retry.
            If Not String.IsNullOrEmpty(fmid) Then
                xArg.GalleryHistoryFirstMessageID = fmid
                xArg.GalleryHistoryFirstMessageDate = fromDate
            End If

            ' Same full-page rule as the text path. Otherwise, if the page script reports no
            ' gallery content at all, a not-found message is inserted.
            If logs IsNot Nothing AndAlso logs.Count > 0 AndAlso tsize >= _noOfMessage Then
                DisplayGalleryShowPreviousMessageLink(xArg, 0, fmid)
            Else
                If Not CBitToBoolean(webChat.Document.InvokeScript("havegallerycontent", New String() {xArg.Key})) Then
                    InsertGalleryNotFoundMessage(xArg)
                End If
            End If
        Catch ex As Exception
            LogData("LoadEarlierGalleryLogs", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Convenience overload that targets the current tab's arguments and always builds a backward
    ''' ("prevmsg_") link.
    ''' </summary>
    Private Sub DisplayShowPreviousMessageLink(ByVal monthCnt As Short, ByVal lastMessageID As String)
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        DisplayShowPreviousMessageLink(xArg, monthCnt, lastMessageID, False)
    End Sub

    ''' <summary>
    ''' Shows a "View Latest Messages" bar, along with a next-messages link, when the view was
    ''' opened at an older search position. Returns True when the bar was added. The "Return
    ''' Nothing" exits and an exception all yield False, the Boolean default.
    ''' </summary>
    Private Function DisplayShowEarlierMessageLink(ByVal xArg As ExtendsChatArgs, Optional ByVal isForward As Boolean = False) As Boolean
        Try
            If IsWebBrowserDisposed(True) Then
                Return Nothing
            End If
            ' Without isForward, the bar is pointless if there is no search date or the search
            ' date is today, since the view already reaches the newest messages.
            If Not isForward Then
                If String.IsNullOrEmpty(xArg.SearchMessageDate) OrElse Not String.IsNullOrEmpty(xArg.SearchMessageDate) AndAlso DateDiff(DateInterval.Day, ConvertDateString(xArg.SearchMessageDate).Date, Now.Date) = 0 Then
                    Return Nothing
                End If
            End If
            ' Plain group chats (neither chat rooms nor plugin group chats) never get these links;
            ' the same guard appears in every link builder below.
            If xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat Then
                Return Nothing
            End If

            Dim userJid As Long
            Dim roomKey As String

            ' Exactly one of roomKey or userJid is set; the other stays Nothing/0 when passed to
            ' the existence check.
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                roomKey = xArg.Key
            Else
                userJid = UserID(xArg.Key)
            End If

            If Not isForward Then
                ' Only when the local store has messages dated after the search position is the
                ' bar worth showing.
                If Not OMLOGDB.CheckMessageExistsAfterMessageDate(xArg.SearchMessageDate, userJid, roomKey) Then
                    Return Nothing
                End If
            End If

            DisplayShowNextMessageLink(xArg)

            Dim earlierMessageLink As String
            ' The clicked script reloads the latest log for this key and refreshes the
            ' selected-message count. The wrapper div's id "e_" plus key is what
            ' HideEarlierMessageLoader later hides.
            Dim loadEarlierLog As String = String.Format("window.external.ShowEarlierlog('{0}');updateselectedmessagecount('{0}')", xArg.Key)
            earlierMessageLink = String.Format("<div class='load-latest-message view-latest-message'><div id='e_{0}' class='log-label'><span class='info' onclick=""{1}"">{2}</span></div><div class='sep'></div></div>", xArg.Key, loadEarlierLog, ChangeLanguageForText("View Latest Messages"))

            HideEarlierMessageLoader(xArg)
            AppendNextHtml(xArg.Key, earlierMessageLink)

            ' The "latest-msg" class added to the panel body here is removed again by
            ' HideEarlierMessageLoader.
            webChat.Document.InvokeScript("addclasspanelbody", New String() {xArg.Key, "latest-msg"})

            Return True
        Catch ex As Exception
            LogData("DisplayShowPreviousMessageLink", ex)
        End Try
    End Function

    ''' <summary>
    ''' Undoes the visual state set by DisplayShowEarlierMessageLink: hides the "e_" element and
    ''' drops the "latest-msg" panel class.
    ''' </summary>
    Public Sub HideEarlierMessageLoader(ByVal xArg As ExtendsChatArgs)
        Try
            If IsDisposed Then Exit Sub

            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.InvokeScript("hideearliermsgloader", New String() {String.Concat("e_", xArg.Key)})
                webChat.Document.InvokeScript("removeclasspanelbody", New String() {xArg.Key, "latest-msg"})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True only when the page script returns exactly "1"; any other value, or an exception, gives
    ''' False.
    ''' </summary>
    Private Function CheckEarlierMessageDisplay(ByVal xArg As ExtendsChatArgs) As Boolean
        Try
            Return webChat.Document.InvokeScript("checkearlymessageexists", New String() {xArg.Key}) = "1"
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Appends a "Show Next Messages" link keyed by HistoryNextMessageID, or re-shows it if
    ''' present. The id "nextmsg_X" equals GetPreviousMessageID(X, True), which is why the else
    ''' branch passes True.
    ''' </summary>
    Private Sub DisplayShowNextMessageLink(ByVal xArg As ExtendsChatArgs)
        Try
            If IsWebBrowserDisposed(True) Then
                Exit Sub
            End If
            If xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat Then
                Return
            End If

            Dim Link As String
            Dim getPreviousMessage As String
            Dim nextMessageID As String
            nextMessageID = String.Format("nextmsg_{0}", xArg.HistoryNextMessageID)

            If Not CBool(ICHAT_TABS.HasElement(Me, xArg, nextMessageID)) Then
                Dim prevMessageImg As String = HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage("more2_18", "more2_18_g"), Modcommon.GetTemplateValue("more2_18.png", "more2_18_g.png"))
                Dim previousLoadingImg As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("dots_loading", "dots_loading_g3"), GetTemplateValue("dots_loading.gif", "dots_loading_g3.gif"))
                ' Key and message ID are JavaScript-escaped inside the handler, and the whole
                ' handler is then attribute-encoded. This keeps quotes in an ID from breaking
                ' either the script string or the onclick attribute.
                getPreviousMessage = "window.external.ShowNextLogs('" & HttpUtility.JavaScriptStringEncode(xArg.Key) & "', '" & HttpUtility.JavaScriptStringEncode(xArg.HistoryNextMessageID) & "')"
                ' The empty next_message_container div placed after the link is part of the
                ' appended markup alongside the link.
                Link = String.Format("<div id='{0}' class='previous_message next_message'><img class='load' src=""{2}"" /><img class='info' onclick=""{3}"" title='{4}' src=""{1}"" style='display:inline' /></div><div class='sep'></div><div class='next_message_container'></div>", HttpUtility.HtmlEncode(nextMessageID), prevMessageImg, previousLoadingImg, HttpUtility.HtmlAttributeEncode(getPreviousMessage), ChangeLanguageForText("Show Next Messages"))

                AppendNextHtml(xArg.Key, Link)
            Else
                ShowPrevMessageLink(xArg, xArg.HistoryNextMessageID, True)
            End If
        Catch ex As Exception
            LogData("DisplayShowPreviousMessageLink", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a "Show Previous Messages" link for lastMessageID, or re-shows the existing one, so
    ''' repeated calls for the same cursor do not stack duplicate links.
    ''' </summary>
    Private Sub DisplayShowPreviousMessageLink(ByVal xArg As ExtendsChatArgs, ByVal monthCnt As Short, ByVal lastMessageID As String, Optional ByVal isForwardMessage As Boolean = False)
        Try
            If IsWebBrowserDisposed(True) Then
                Exit Sub
            End If

            If xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat Then
                Return
            End If

            Dim chatHTML As String
            ' The element id depends on isForwardMessage: "prevmsg_" or "nextmsg_" followed by
            ' lastMessageID.
            Dim messageID As String = GetPreviousMessageID(lastMessageID, isForwardMessage)

            If Not CBool(ICHAT_TABS.HasElement(Me, xArg, messageID)) Then
                chatHTML = GetShowPreviousMessageLink(xArg, monthCnt, lastMessageID, isForwardMessage)
                InsertHtml(xArg.Key, chatHTML)
            Else
                ShowPrevMessageLink(xArg, lastMessageID, False)
            End If
        Catch ex As Exception
            LogData("DisplayShowPreviousMessageLink", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Displays link for the next media logs to be shown
    ''' </summary>
    Private Sub DisplayGalleryShowPreviousMessageLink(ByVal xArg As ExtendsChatArgs, ByVal monthCnt As Short, ByVal lastMessageID As String)
        Try
            If IsWebBrowserDisposed(True) Then
                Exit Sub
            End If

            If xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat Then
                Return
            End If

            Dim Link As String
            Dim getPreviousMessage As String
            Dim messageID As String = String.Format("gprevmsg_{0}", lastMessageID)

            If Not CBool(ICHAT_TABS.HasGalleryElement(Me, xArg, messageID)) Then
                Dim previousLoadingImg As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("dots_loading", "dots_loading_g3"), GetTemplateValue("dots_loading.gif", "dots_loading_g3.gif"))
                Dim prevMessageImg As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("more2_18", "more2_18_g"), GetTemplateValue("more2_18.png", "more2_18_g.png"))
                ' Same ShowMorelog entry point as the text link, but it passes the gallery history
                ' type and 'true' as the last argument where the text link passes 'false'.
                ' monthCnt is written unquoted as a number.
                getPreviousMessage = "window.external.ShowMorelog('" & HttpUtility.JavaScriptStringEncode(xArg.Key) & "', " & monthCnt & ",'" & HttpUtility.JavaScriptStringEncode(lastMessageID) & "','" & xArg.GalleryChatHistoryType & "','true')"
                Link = String.Format("<div id='{0}' class='galleryprevious_message'><img class='load' src=""{1}"" /><img class='info' src=""{2}"" onclick=""{3}"" title='{4}' style='display:inline' /></div><div class='sep'></div>", HttpUtility.HtmlEncode(messageID), previousLoadingImg, prevMessageImg, HttpUtility.HtmlAttributeEncode(getPreviousMessage), ChangeLanguageForText("Show Previous Messages"))

                ' Added with AppendGalleryHtmlEnd rather than inserted at the top as the text link
                ' is.
                AppendGalleryHtmlEnd(xArg.Key, Link, "")
            Else
                ShowGalleryPrevMessageLink(xArg, lastMessageID)
            End If
        Catch ex As Exception
            LogData("DisplayGalleryShowPreviousMessageLink", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the loading image and passes it to ICHAT_TABS to place at the top of the tab; skipped
    ''' when the form or browser is disposed.
    ''' </summary>
    Public Sub InsertTopLoadingImage(ByVal xArg As ExtendsChatArgs)
        Try
            If IsDisposed Then
                Exit Sub
            End If

            Dim previousLoadingImg As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("dots_loading", "dots_loading_g3"), GetTemplateValue("dots_loading.gif", "dots_loading_g3.gif"))

            If Not IsWebBrowserDisposed(True) Then
                ICHAT_TABS.InsertTopLoadingImage(Me, xArg.Key, previousLoadingImg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the markup of a previous/next link without inserting it; returns Nothing if building
    ''' fails. For key "k", monthCnt 0 and ID "42", the handler reads ShowMorelog('k',
    ''' 0,'42','&lt;history type&gt;','false') inside div id "prevmsg_42".
    ''' </summary>
    Private Function GetShowPreviousMessageLink(ByVal xArg As ExtendsChatArgs, ByVal monthCnt As Short, ByVal lastMessageID As String, Optional ByVal isForwardMessage As Boolean = False) As String
        Try
            Dim Link As String
            Dim getPreviousMessage As String
            Dim messageID As String = GetPreviousMessageID(lastMessageID, isForwardMessage)

            Dim prevMessageImg As String = HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage("more2_18", "more2_18_g"), Modcommon.GetTemplateValue("more2_18.png", "more2_18_g.png"))
            Dim previousLoadingImg As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("dots_loading", "dots_loading_g3"), GetTemplateValue("dots_loading.gif", "dots_loading_g3.gif"))
            getPreviousMessage = "window.external.ShowMorelog('" & HttpUtility.JavaScriptStringEncode(xArg.Key) & "', " & monthCnt & ",'" & HttpUtility.JavaScriptStringEncode(lastMessageID) & "','" & xArg.ChatHistoryType & "','false')"
            Link = String.Format("<div id='{0}' class='previous_message'><img class='load' src=""{2}"" /><img class='info' onclick=""{3}"" title='{4}' src=""{1}"" style='display:inline' /></div><div class='sep'></div>", HttpUtility.HtmlEncode(messageID), prevMessageImg, previousLoadingImg, HttpUtility.HtmlAttributeEncode(getPreviousMessage), ChangeLanguageForText("Show Previous Messages"))

            Return Link
        Catch ex As Exception
            LogData("DisplayShowPreviousMessageLink", ex)
        End Try
    End Function

    ''' <summary>
    ''' Shared id scheme for text links. For ID "42" it gives "prevmsg_42", or "nextmsg_42" when
    ''' isForwardMessage is True.
    ''' </summary>
    Private Function GetPreviousMessageID(ByVal lastMessageId As String, Optional ByVal isForwardMessage As Boolean = False) As String
        Return String.Format("{0}_{1}", IIf(isForwardMessage, "nextmsg", "prevmsg"), lastMessageId)
    End Function

    ''' <summary>
    ''' Handles a click on a previous/next link. If the link exists and no text search is active,
    ''' the page script follows it. Otherwise the whole log for _sendKey.Bare is reloaded through
    ''' ChatLog. Highlight length is recorded first, before the content changes.
    ''' </summary>
    Private Sub ClickPrevMessageLink(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String, Optional ByVal isForwardMessage As Boolean = False)
        Try
            If IsDisposed Then Exit Sub

            SetPrevHighlightsLength()
            Dim messageID As String = GetPreviousMessageID(lastMessageId, isForwardMessage)

            If CBool(ICHAT_TABS.HasElement(Me, xArg, messageID)) Then
                If _isTextSearch Then
                    ChatLog(_sendKey.Bare, xArg.ChatHistoryType, True)
                Else
                    webChat.Document.InvokeScript("clickprevmsg", New String() {xArg.Key, messageID})
                End If
            Else
                ChatLog(_sendKey.Bare, xArg.ChatHistoryType, True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unhides an existing previous/next link through the page script, using the same id scheme as
    ''' GetPreviousMessageID.
    ''' </summary>
    Private Sub ShowPrevMessageLink(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String, Optional ByVal isForwardMessage As Boolean = False)
        Try
            If IsDisposed OrElse IsWebBrowserDisposed(True) Then Exit Sub

            Dim messageID As String = GetPreviousMessageID(lastMessageId, isForwardMessage)

            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.InvokeScript("showprevmsg", New String() {xArg.Key, messageID})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gallery counterpart of ShowPrevMessageLink, using the "gprevmsg_" id.
    ''' </summary>
    Private Sub ShowGalleryPrevMessageLink(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String)
        Try
            If IsDisposed OrElse IsWebBrowserDisposed(True) Then Exit Sub

            Dim messageID As String = String.Format("gprevmsg_{0}", lastMessageId)

            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.InvokeScript("showgalleryprevmsg", New String() {xArg.Key, messageID})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the spinner inside the gallery link. DoEvents pumps the message loop so the browser
    ''' can repaint before the caller continues, which also lets other queued UI events run at that
    ''' point.
    ''' </summary>
    Private Sub ShowGalleryPrevMessageLoader(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String)
        Try
            If IsDisposed Then Exit Sub

            Dim messageID As String = String.Format("gprevmsg_{0}", lastMessageId)

            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.InvokeScript("showgalleryprevmsgloader", New String() {xArg.Key, messageID})
            End If

            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of the loader above; LoadEarlierGalleryLogs calls it with the old cursor ID once a
    ''' page has been fetched.
    ''' </summary>
    Private Sub HideGalleryPrevMessageLoader(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String)
        Try
            If IsDisposed Then Exit Sub

            Dim messageID As String = String.Format("gprevmsg_{0}", lastMessageId)

            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.InvokeScript("hidegalleryprevmsgloader", New String() {xArg.Key, messageID})
            End If

            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a standalone spinner with id "galleryloading_" plus key for a fresh gallery load.
    ''' HideGalleryLoadingImage targets that id, and DoEvents lets it paint before the fetch.
    ''' </summary>
    Private Sub ShowGalleryLoadingImage(ByVal xArg As ExtendsChatArgs)
        Try
            If IsWebBrowserDisposed(True) Then Exit Sub

            Dim loadingImg As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("dots_loading", "dots_loading_g3"), GetTemplateValue("dots_loading.gif", "dots_loading_g3.gif"))
            Dim html As String = String.Format("<div id='galleryloading_{0}' class='galleryprevious_message'><img class='load' src=""{1}"" style='display:inline' /></div>", xArg.Key, loadingImg)
            AppendGalleryHtml(xArg.Key, html, "")
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            LogData("ShowGalleryLoadingImage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reuses the generic hide script by passing the "galleryloading_" element id built in
    ''' ShowGalleryLoadingImage.
    ''' </summary>
    Private Sub HideGalleryLoadingImage(ByVal xArg As ExtendsChatArgs)
        Try
            If IsWebBrowserDisposed(True) Then Exit Sub
            webChat.Document.InvokeScript("hideearliermsgloader", New String() {String.Format("galleryloading_{0}", xArg.Key)})
        Catch ex As Exception
            LogData("HideGalleryLoadingImage", ex)
        End Try
    End Sub

End Class
