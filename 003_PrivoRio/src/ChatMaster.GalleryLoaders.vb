' Drives history loading in the chat web view. Loaders and gallery loading images are shown and
' hidden by calling named scripts in the embedded browser document, keyed by the conversation key
' held in xArg. Loading older history reads a page of UserLog rows from the local log database, or
' asks the server when local saving is off or the page is empty. It renders the rows as HTML,
' adjusts date headers and scroll position, and stores the oldest message's date and id on xArg so
' the next page can continue from there. Forward loading appends newer rows and records the newest
' one on xArg. Most methods catch and log their own exceptions, so a failure shows up as a log
' entry and a default return value rather than a thrown error.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Drawing
Imports PrivoRio.Common.Modcommon
Imports System.Linq
Imports OM.OMDB.DTO
Imports OM.Packet.protocol
Imports OM.Packet
Imports mshtml
Imports OM.Common
Imports OM.OMDB.ChatRooms
Imports OM.OMDB

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Targets the element id "gprevmsg_" plus lastMessageId; for example, "m42" hides
    ''' "gprevmsg_m42". IsDisposed is checked first so no script runs against a disposed control.
    ''' </summary>
    Private Sub HideGalleryPrevMessageLoader(xArg As ExtendsChatArgs, ByVal lastMessageId As String)
        Try
            If IsDisposed Then Exit Sub
            Dim id As String = String.Format("gprevmsg_{0}", lastMessageId)
            If Not IsWebBrowserDisposed(True) Then webChat.Document.InvokeScript("hidegalleryprevmsgloader", New String() {xArg.Key, id})
            ' DoEvents pumps pending window messages so the page can repaint before the caller
            ' continues; other queued UI events may also run at this point.
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The div id "galleryloading_" plus the key must match the id HideGalleryLoadingImage builds,
    ''' because that is the only link between showing and hiding this image.
    ''' </summary>
    Private Sub ShowGalleryLoadingImage(xArg As ExtendsChatArgs)
        Try
            If IsWebBrowserDisposed(True) Then Exit Sub

            Dim loadingImage = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("dots_loading", "dots_loading_g3"), GetTemplateValue("dots_loading.gif", "dots_loading_g3.gif"))
            Dim loadingHtml = String.Format("<div id='galleryloading_{0}' class='galleryprevious_message'><img class='load' src=""{1}"" style='display:inline' /></div>", xArg.Key, loadingImage)

            ' The image is appended to the gallery area of this conversation, not to the main chat
            ' body.
            AppendGalleryHtml(xArg.Key, loadingHtml, "")
            Application.DoEvents()
        Catch ex As Exception
            LogData("ShowGalleryLoadingImage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the "hideearliermsgloader" script rather than a gallery-specific one, passing only the
    ''' element id built the same way as in ShowGalleryLoadingImage.
    ''' </summary>
    Private Sub HideGalleryLoadingImage(xArg As ExtendsChatArgs)
        Try
            If IsWebBrowserDisposed(True) Then Exit Sub

            webChat.Document.InvokeScript("hideearliermsgloader", New String() {String.Format("galleryloading_{0}", xArg.Key)})
        Catch ex As Exception
            LogData("HideGalleryLoadingImage", ex)
        End Try
    End Sub

#If False Then ' repeats of members built from ChatMaster.SmoothLogLoading.vb
    ''' <summary>
    ''' The id comes from GetPreviousMessageID with the same arguments HidePrevMessageLoader uses,
    ''' so a show and a hide with equal lastMessageId and direction address the same element; the
    ''' direction flag is passed to the script through CBit.
    ''' </summary>
    Private Sub ShowPrevMessageLoader(xArg As ExtendsChatArgs, ByVal lastMessageId As String, Optional ByVal isForwardMessage As Boolean = False)
        Try
            If IsDisposed Then Exit Sub

            Dim id = GetPreviousMessageID(lastMessageId, isForwardMessage)
            If Not IsWebBrowserDisposed(True) Then webChat.Document.InvokeScript("showprevmsgloader", New String() {xArg.Key, id, CBit(isForwardMessage)})
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of ShowPrevMessageLoader; the id and direction arguments must match those used
    ''' when the loader was shown.
    ''' </summary>
    Private Sub HidePrevMessageLoader(xArg As ExtendsChatArgs, ByVal lastMessageId As String, Optional ByVal isForwardMessage As Boolean = False)
        Try
            If IsDisposed Then Exit Sub

            Dim id = GetPreviousMessageID(lastMessageId, isForwardMessage)
            If Not IsWebBrowserDisposed(True) Then webChat.Document.InvokeScript("hideprevmsgloader", New String() {xArg.Key, id, CBit(isForwardMessage)})
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scrolling is disabled in the page for the duration of the load and reset afterwards. If
    ''' either script call throws, the exception is logged, resetscroll may be skipped, and the
    ''' result stays False.
    ''' </summary>
    Public Function LoadSmoothChatLogs(xArg As ExtendsChatArgs, ByVal fromDate As DateTime, ByVal lastMessageID As String _
                                                   , Optional ByVal isInitialLoad As Boolean = False _
                                                   , Optional ByVal isFromSearch As Boolean = False _
                                                   , Optional ByVal noScrolling As Boolean = False) As Boolean
        Try
            webChat.Document.InvokeScript("disablechatscroll", New String() {xArg.Key})

            ' Assigning to the function name sets the return value while still letting the
            ' resetscroll call below run.
            LoadSmoothChatLogs = LoadSmoothChatLogsOnly(xArg, fromDate, lastMessageID, isInitialLoad, isFromSearch, noScrolling)
            Application.DoEvents()

            webChat.Document.InvokeScript("resetscroll", New String() {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads one page of messages older than lastMessageID, or the newest page when no id is given.
    ''' It renders the page at the top of the chat and fixes headers and scroll. It then stores the
    ''' oldest shown message on xArg as the anchor for the next page.
    ''' </summary>
    Public Function LoadSmoothChatLogsOnly(xArg As ExtendsChatArgs, ByVal fromDate As DateTime, ByVal lastMessageID As String _
                                                   , Optional ByVal isInitialLoad As Boolean = False _
                                                   , Optional ByVal isFromSearch As Boolean = False _
                                                   , Optional ByVal noScrolling As Boolean = False) As Boolean


        ' An empty lastMessageID is treated as the first page, meaning nothing is rendered above
        ' which to insert.
        Dim isFirstPageLoad As Boolean = String.IsNullOrEmpty(lastMessageID)
        ' Page size defaults to _noOfMessage; only an initial load in the maximized state
        ' overrides it below.
        Dim noOfMessage As Int16 = _noOfMessage
        Dim prevDate As DateTime

        Try
            Try
                ' The loader is shown before any branch. Paths that give up hide it directly; when
                ' a server request is issued instead, it is left visible here.
                ShowPrevMessageLoader(xArg, lastMessageID, False)

                If Not isInitialLoad AndAlso xArg.IsSearchMessage Then xArg.ClearSearchMessage()

                ' With local log saving off, history can only come from the server. The function
                ' returns False because no local rows were rendered.
                If Not CHATLOG_SAVE Then
                    If Not LoadChatRoomLogsFromServer(xArg, fromDate, lastMessageID, GalleryType.None) Then HidePrevMessageLoader(xArg, lastMessageID, False)
                    Return False
                End If

                SetPrevHighlightsLength()

                ' A year at or below 1900 is treated as "no date", so the query starts from the
                ' current time.
                If fromDate.Year <= 1900 Then fromDate = Now

                ' Writes the base page and style sheet when the browser has no document yet, so
                ' the inserts and script calls below have a target.
                If webChat.Document Is Nothing Then
                    BrowserControlDocumentWrite()
                    LoadStyleSheet()
                End If
                _htmlDocument = TryCast(webChat.Document.DomDocument, IHTMLDocument2)
                ' prevDate is captured before ClearPrevData runs. It is later compared with the
                ' date of the newest row in this page to decide on a date header.
                prevDate = xArg.PrevDate
                ClearPrevData(xArg)

                If isInitialLoad Then
                    xArg.ClearHistoryLatestMessageIDs()
                    ' In the maximized state, a window taller than it is wide gets 30 messages and
                    ' any other shape gets 20; for example, 900 wide by 1600 high gives 30.
                    If IsMaximizedState() Then
                        If Height > Width Then
                            noOfMessage = 30
                        Else
                            noOfMessage = 20
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Setup errors are logged and loading continues with whatever state was already
                ' set.
                LogData("LoadChatRoomLogs", ex)
            End Try

            Dim chatlogs As List(Of UserLog)
            ' Without a search id, GetEarlierChatLog returns up to noOfMessage rows before
            ' lastMessageID. Room keys containing "conference." are queried by the full key, and
            ' other chats by UserID(key). The search branch passes fromDate as both bounds and
            ' uses the table chosen by CTableName(fromDate).
            If xArg.SearchMessageId Is Nothing OrElse String.IsNullOrEmpty(xArg.SearchMessageId) Then
                chatlogs = OMLOGDB.GetEarlierChatLog(IIf(xArg.Key.Contains("conference."), xArg.Key, UserID(xArg.Key)) _
                          , fromDate, lastMessageID, noOfMessage, False, New DateTime(1900, 1, 1), "", False, New DateTime(1900, 1, 1))
            Else
                '' HIGHLIGHT TEXT SEARCH EFFECT
                If xArg.Key.Contains("conference.") Then
                    chatlogs = OMLOGDB.GetLogRoomSearchMsgforDate(OMLOGDB.CTableName(fromDate), fromDate, fromDate _
             , "", xArg.Key, False, False, False, "", False, False, False)
                Else
                    chatlogs = OMLOGDB.GetLogSearchMsgforDate(OMLOGDB.CTableName(fromDate), fromDate, fromDate _
             , "", UserID(xArg.Key), "", False, False, False, "", False, False, False, False, False, False, False)
                End If
            End If
            Dim isSubject As Boolean
            ' The group chat subject is inserted at index 0 as a row that is not a real message.
            ' It is then cleared on xArg so it is inserted only once, and isSubject records the
            ' extra row for the anchor choice below.
            If xArg.IsPluginGroupChat AndAlso Not String.IsNullOrEmpty(xArg.GroupChatSubject) Then
                chatlogs.Insert(0, New UserLog With {.IsGroupchatSubject = True, .Message = xArg.GroupChatSubject})
                xArg.GroupChatSubject = Nothing
                isSubject = True
            End If

            ' On an empty page, an initial group-chat load just hides the loader. Otherwise the
            ' server is asked, with the default message's id used as the anchor when no id was
            ' given.
            If chatlogs Is Nothing OrElse chatlogs.Count = 0 Then
                If isInitialLoad AndAlso xArg.IsPluginGroupChat Then
                    HidePrevMessageLoader(xArg, lastMessageID, False)
                    Exit Function
                End If

                If String.IsNullOrEmpty(lastMessageID) AndAlso xArg.DefaultMessage IsNot Nothing Then
                    lastMessageID = Actions.GetMessageID(xArg.DefaultMessage)
                End If

                If Not LoadChatRoomLogsFromServer(xArg, fromDate, lastMessageID, GalleryType.None) Then HidePrevMessageLoader(xArg, lastMessageID, False)

                Return False
            Else
                ' Local rows exist, so the loader is hidden before rendering.
                HidePrevMessageLoader(xArg, lastMessageID, False)
            End If

            Dim fetchMessageDate As DateTime
            Dim fetchMessageID As String
            Dim isMoreMessages As Boolean
            Dim isUnread As Boolean

            If chatlogs IsNot Nothing AndAlso chatlogs.Count > 0 Then

                ' A group chat first page is not rendered again when a latest history id is
                ' already recorded.
                If xArg.IsPluginGroupChat AndAlso isFirstPageLoad AndAlso Not String.IsNullOrEmpty(xArg.HistoryLatestMessageID) Then Exit Function
                ' The code treats the last row as the newest and index 0 as the oldest: the last
                ' row drives headers and the latest-id record, and index 0 or 1 becomes the fetch
                ' anchor.
                Dim nextMessage As UserLog = chatlogs(chatlogs.Count - 1) 'Getting last message for displaying data header

                ' loadDate stays at 1 January 1900 when the newest row has no CreatedTime, so it
                ' matches no real date in the comparisons below.
                Dim loadDate As DateTime = New DateTime(1900, 1, 1)
                If nextMessage.CreatedTime IsNot Nothing Then loadDate = ToDateTime(nextMessage.CreatedTime)

                If nextMessage.IsUnread.HasValue Then isUnread = nextMessage.IsUnread.Value

                ' When the previously shown block began on another day than this page's newest
                ' row, DisplayDateHeader is called for prevDate; for example, prevDate 5 March and
                ' loadDate 4 March trigger the 5 March header.
                If prevDate.Year > 1900 AndAlso prevDate.Date <> loadDate.Date Then 'Unread regarding 
                    DisplayDateHeader(xArg.Key, prevDate, True, False)
                End If

                ' On an initial load the body is cleared and the top loading image is inserted.
                ' The newest row is then recorded as the history latest message, which later
                ' forward loads and the group-chat check above rely on.
                If isInitialLoad Then '' INSERT FIRST LOADING TOP DIV//
                    ICHAT_TABS.ClearBody(Me, xArg)
                    InsertTopLoadingImage(xArg)
                    xArg.SetHistoryLatestMessageIDs(chatlogs(chatlogs.Count - 1).MessageID, ToDateTime(chatlogs(chatlogs.Count - 1).CreatedTime))
                End If

                ' For later pages, the top header is hidden when it repeats loadDate. A first page
                ' clears the body instead, because nothing exists above it yet.
                If Not isFirstPageLoad Then '' IF FIRST LOAD, DON'T TRY DELETE SAME HEADER//
                    RemoveSameHeader(xArg, loadDate, False)
                Else
                    '' THERE IS NO ANY OTHER, SO REMOVE ALL TOP IMAGE AND INSERT LOADING AGAIN//
                    ICHAT_TABS.ClearBody(Me, xArg)
                    InsertTopLoadingImage(xArg)
                End If

                ' AppendChatLogs builds the HTML for all rows, including a subject row, and
                ' InsertHtml places it in this conversation's view.
                InsertHtml(xArg.Key, AppendChatLogs(xArg, chatlogs, False, False))

                ' For one-to-one chats on an initial load outside search, a header for today is
                ' added when the newest row is neither from today nor unread.
                If Not xArg.IsChatRoom Then
                    If isInitialLoad AndAlso String.IsNullOrEmpty(xArg.SearchMessageId) Then
                        If loadDate.Date <> Now.Date AndAlso Not isUnread Then
                            DisplayDateHeader(xArg.Key, Now, False, False)
                        End If
                    End If
                End If

                ' The anchor is the oldest real message: index 1 when index 0 is the subject row.
                ' If the subject is the only row, the anchor keeps its default values.
                If isSubject Then
                    If chatlogs.Count > 1 Then
                        fetchMessageDate = ToDateTime(chatlogs(1).CreatedTime)
                        fetchMessageID = chatlogs(1).MessageID
                    End If
                Else
                    fetchMessageDate = ToDateTime(chatlogs(0).CreatedTime)
                    fetchMessageID = chatlogs(0).MessageID
                End If

                ' isMoreMessages is True only when fewer rows than noOfMessage came back. On an
                ' initial load, that triggers the server request further down.
                If chatlogs.Count >= noOfMessage Then
                    isMoreMessages = False
                Else
                    isMoreMessages = True
                End If
            Else
                If isFirstPageLoad Then
                    If xArg.DefaultMessage Is Nothing Then Return False

                    If xArg.DefaultMessage.HasAttribute("dt") Then

                        fetchMessageDate = StringHelper.UTCFormatDate(xArg.DefaultMessage.GetAttribute("dt")).ToLocalTime()
                        fetchMessageID = xArg.DefaultMessage.Id

                        DisplayShowPreviousMessageLink(xArg, 0, fetchMessageID, False)
                    End If

                    Return False
                End If

                fetchMessageDate = fromDate
                fetchMessageID = lastMessageID
                isMoreMessages = True
            End If

            ' The "show previous" link is anchored at fetchMessageID, the oldest message now
            ' shown.
            DisplayShowPreviousMessageLink(xArg, 0, fetchMessageID, False)

            '' SO THE HEADER IS ABOUT CATEGORY NAME AND ROOM SUBJECT//
            If xArg.IsPluginGroupChat Then webChat.Document.InvokeScript("movesubjecttotop", New String() {xArg.Key})

            ' A first page scrolls to the bottom unless noScrolling is set, and hides the top
            ' header when the oldest row is from today. Later pages scroll back to the element
            ' "c_" plus the previous anchor id and then apply the smooth-load offset.
            If isFirstPageLoad Then  '' FIRST LOAD//
                If Not noScrolling Then ScrollToBottom(xArg, False, False)
                Dim firstmessage As DateTime = ToDateTime(chatlogs(0).CreatedTime)

                If DateDiff(DateInterval.Day, firstmessage.Date, Now.Date) = 0 Then
                    RemoveSameHeader(xArg, firstmessage, False)
                End If
            Else
                If Not isFromSearch Then
                    ScrollMessage(xArg, lastMessageID)
                    ScrollForSmoothLoad(xArg, 0)
                End If
            End If

            ' An initial load whose oldest shown message is from an earlier day calls
            ' manualscrollwindow in the page.
            If isInitialLoad AndAlso fetchMessageDate.Year > 1900 Then
                If DateDiff(DateInterval.Day, fetchMessageDate.Date, Now.Date) > 0 Then
                    webChat.Document.InvokeScript("manualscrollwindow", New String() {xArg.Key})
                End If
            End If

            ' LoadChatRoomHistoryLogs passes these two values back in to fetch the next older
            ' page.
            xArg.HistoryFromDate = fetchMessageDate
            xArg.HistoryFirstMessageID = fetchMessageID

            If isMoreMessages Then '' Go find from server

                '' FLOW IS WEIRD > MOREMESSAGE > ISINITIALOAD > IF TRUE GO NEXT WHENEVER DISPININTIAL LOGS METHOD IS CALLED//
                If isInitialLoad AndAlso Not xArg.IsSearchMessage Then
                    ' If the server request is not issued, the loader shown for this anchor is
                    ' hidden.
                    If Not LoadChatRoomLogsFromServer(xArg, fromDate, fetchMessageID, GalleryType.None) Then
                        HidePrevMessageLoader(xArg, fetchMessageID, False)
                    End If
                End If
            End If

            ' In search mode, the newest row becomes the anchor for forward loading, the
            ' earlier-message link is shown, and the view scrolls to the matched element.
            If Not String.IsNullOrEmpty(xArg.SearchMessageId) Then
                xArg.HistoryNextMessageDate = ToDateTime(chatlogs(chatlogs.Count - 1).CreatedTime)
                xArg.HistoryNextMessageID = chatlogs(chatlogs.Count - 1).MessageID
                DisplayShowEarlierMessageLink(xArg, False)
                ScrollToSearchElement(xArg)
            End If

            Return True
        Catch ex As Exception
            LogData("LoadSmoothChatLogs", ex)
        End Try

    End Function

    ''' <summary>
    ''' Loads messages newer than lastMessageID, bounded by the recorded latest history message, and
    ''' appends them below the current content. It records the newest appended row on xArg as the
    ''' next forward anchor.
    ''' </summary>
    Public Function LoadSmoothForwardChatLogs(xArg As ExtendsChatArgs, ByVal fromDate As DateTime, ByVal lastMessageID As String) As Boolean

        Dim isFirstPageLoad As Boolean = String.IsNullOrEmpty(lastMessageID)
        Dim noOfMessage As Int16 = _noOfMessage
        Dim reachedEnd As Boolean

        Dim chatlogs As List(Of UserLog)
        Try
            Try
                '' SEARCH RESULT AND CHAT IS INSIDE SAME BROWSER
                xArg.ClearSearchMessage()

                SetPrevHighlightsLength()

                If fromDate.Year <= 1900 Then fromDate = Now

                _htmlDocument = TryCast(webChat.Document.DomDocument, IHTMLDocument2)

                Dim dateFrom = xArg.PrevDate

                If IsMaximizedState() Then
                    If Height > Width Then
                        noOfMessage = 30
                    Else
                        noOfMessage = 20
                    End If
                End If
            Catch ex As Exception
                LogData("LoadSmoothForwardChatLogs2", ex)
            End Try

            ShowPrevMessageLoader(xArg, lastMessageID, True)
            ' The True argument and the HistoryLatestMessage date and id select the forward
            ' direction and its upper bound.
            chatlogs = OMLOGDB.GetEarlierChatLog(IIf(xArg.Key.Contains("conference."), xArg.Key, UserID(xArg.Key)) _
                          , fromDate, lastMessageID, noOfMessage, True, xArg.HistoryLatestMessageDate, xArg.HistoryLatestMessageID, reachedEnd, New DateTime(1900, 1, 1))

            ' With no newer rows, both loaders are hidden and the reply and scroll-to-bottom
            ' arrows are re-evaluated.
            If chatlogs Is Nothing OrElse chatlogs.Count = 0 Then
                '' LAST ONE IS EMPTY MESSAGE ON THE LAST DAY CONVERSATION AND THE OPEN PREVIOUS CONVERSATION IS EMPTY//
                HidePrevMessageLoader(xArg, lastMessageID, True)
                HideEarlierMessageLoader(xArg)
                CheckReplyMessageArrow(xArg)
                CheckScrollBottomMessageArrow(xArg)
                Return False
            Else
                HidePrevMessageLoader(xArg, lastMessageID, True)
                HideEarlierMessageLoader(xArg)
                AppendNextHtml(xArg.Key, AppendChatLogs(xArg, chatlogs, False, False))
                ' The newest appended row becomes the anchor for the next forward page.
                xArg.HistoryNextMessageDate = ToDateTime(chatlogs(chatlogs.Count - 1).CreatedTime)
                xArg.HistoryNextMessageID = chatlogs(chatlogs.Count - 1).MessageID

                ' When forward loading reaches today and a latest history id exists, the page
                ' hides its last "today" header.
                If Not String.IsNullOrEmpty(xArg.HistoryLatestMessageID) Then
                    If DateDiff(DateInterval.Day, xArg.HistoryNextMessageDate.Date, Now.Date) = 0 Then
                        webChat.Document.InvokeScript("hidelasttodayheader", New String() {xArg.Key})
                    End If
                End If

                ' The earlier-message link is shown again unless reachedEnd is True after the
                ' query.
                If Not reachedEnd Then
                    DisplayShowEarlierMessageLink(xArg, True)
                End If
                ' Forward loads pass an offset of 88 to ScrollForSmoothLoad, while backward loads
                ' pass 0.
                ScrollForSmoothLoad(xArg, 88)

                Return True
            End If
        Catch ex As Exception
            LogData("LoadSmoothForwardChatLogs", ex)
        End Try
    End Function

    ''' <summary>
    ''' The target scroll top is xArg.ScrollTop minus 65 minus the subject height plus xHeight; for
    ''' example, 500 minus 65 minus 40 plus 88 gives 483.
    ''' </summary>
    Private Sub ScrollForSmoothLoad(xArg As ExtendsChatArgs, Optional xHeight As Short = 0)
        Try

            ' Runs before xArg.ScrollTop is read below.
            SetScrollTopToXrg(xArg)
            Dim subjectHeight As Short = 0
            ' A script result that does not parse as a Short leaves subjectHeight at 0.
            If xArg.IsPluginGroupChat Then Short.TryParse(webChat.Document.InvokeScript("getsubjectheight", New String() {xArg.Key}), subjectHeight)

            BrowserHelper.SetTabScrollTop(Me, xArg.Key, xArg.ScrollTop - 65L - subjectHeight + xHeight)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Continues from the anchor stored on xArg by the previous page load.
    ''' </summary>
    Public Function LoadChatRoomHistoryLogs(xArg As ExtendsChatArgs, Optional ByVal isInitialLoad As Boolean = False) As Boolean
        Return LoadChatRoomLogs(xArg, xArg.HistoryFromDate, xArg.HistoryFirstMessageID, isInitialLoad)
    End Function

    Public Function LoadChatRoomLogs(xArg As ExtendsChatArgs, ByVal fromDate As DateTime, ByVal lastMessageID As String, Optional ByVal isInitialLoad As Boolean = False) As Boolean
        Return LoadSmoothChatLogs(xArg, fromDate, lastMessageID, isInitialLoad)
    End Function

    ''' <summary>
    ''' Message elements are found by the id "c_" plus the message id. When no such element exists,
    ''' the view scrolls to the top.
    ''' </summary>
    Public Sub ScrollMessage(xArg As ExtendsChatArgs, ByVal lastID As String)
        Try

            If _isTextSearch Then Exit Sub 'we will scroll and get message based on the result.
            Dim msgId As String = lastID

            If Not IsWebBrowserDisposed(True) Then
                Dim element As HtmlElement = webChat.Document.GetElementById(String.Format("c_{0}", msgId))
                If element IsNot Nothing Then
                    ScrollToElement(xArg, element, 0)
                Else
                    ScrollToTop(xArg)
                End If
            End If

        Catch ex As Exception
            LogData("ScrollMessage", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Only checks whether the element "c_" plus the id exists; the gallery script itself receives
    ''' just the key, or "galleryinfo_" plus the key for the scroll to the top.
    ''' </summary>
    Public Sub GalleryScrollMessage(xArg As ExtendsChatArgs, ByVal lastID As String)
        Try
            Dim msgId As String = lastID

            If Not IsWebBrowserDisposed(True) Then
                Dim element As HtmlElement = webChat.Document.GetElementById(String.Format("c_{0}", msgId))
                If element IsNot Nothing Then
                    webChat.Document.InvokeScript("galleryscrolltoelement", New String() {xArg.Key})
                Else
                    webChat.Document.InvokeScript("galleryscrolltotop", New String() {"galleryinfo_" & xArg.Key})
                End If
            End If

        Catch ex As Exception
            LogData("ScrollMessage", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the first "dashedline" element, or the last one when isForward is set, and splits its
    ''' text at carriage returns. The first part is "today", "yesterday" or a day number, and the
    ''' second part is the month text. The header is hidden when both match dt; for example, a
    ''' header "12" then "Mar" matches dt 12 March only if ToDateHeaderFormat(dt) yields "Mar".
    ''' </summary>
    Private Sub RemoveSameHeader(xArg As ExtendsChatArgs, dt As DateTime, Optional isForward As Boolean = False)
        Try
            Dim body As HtmlElement = ICHAT_TABS.GetDocumentBody(Me, xArg)
            If body Is Nothing Then Exit Sub

            Dim ele As HtmlElement = ElementByClass(body, "dashedline", isForward)
            If ele IsNot Nothing Then

                Dim arr As String() = ele.InnerText.Trim.Split(Chr(13))
                Dim dateFromHeader As String = arr(0).Trim.ToLower
                Dim day As Int16
                Dim monthName As String

                Select Case dateFromHeader

                    Case "today"
                        day = CType(Now.ToString("dd"), Int16)
                        monthName = Now.ToString("MMM")

                    Case "yesterday"
                        day = CType(DateAdd(DateInterval.Day, -1, Now.Date).ToString("dd"), Int16)
                        monthName = DateAdd(DateInterval.Day, -1, Now.Date).ToString("MMM")

                    Case Else
                        ' A failed parse leaves day at 0, which matches no day of dt. With a
                        ' single part, monthName stays Nothing.
                        Int16.TryParse(arr(0), day)
                        If arr.Length > 1 Then monthName = arr(1).Trim

                End Select

                Dim dtDateTime As DateTime = CType(dt, DateTime)
                Dim dateDay As Int16 = CType(dtDateTime.ToString("dd"), Int16)

                Dim dateHeader As String = ToDateHeaderFormat(dtDateTime)
                If day = dateDay AndAlso monthName = dateHeader Then ele.Style = "display:none;"
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inverse of RemoveSameHeader with the same date matching. It shows the header again only when
    ''' its inline style contains display:none, written with or without a space, and exits when
    ''' there is no inline style.
    ''' </summary>
    Public Sub ShowSameHeader(xArg As ExtendsChatArgs, dt As DateTime, Optional isForward As Boolean = False)
        Try
            Dim body As HtmlElement = ICHAT_TABS.GetDocumentBody(Me, xArg)
            If body Is Nothing Then Exit Sub
            Dim ele As HtmlElement = ElementByClass(body, "dashedline", isForward)
            If ele Is Nothing OrElse ele.Style Is Nothing Then Exit Sub

            Dim arr As String() = ele.InnerText.Trim.Split(Chr(13))

            Dim dateFromHeader As String = arr(0).Trim.ToLower
            Dim day As Int16
            Dim monthName As String

            Select Case dateFromHeader

                Case "today"
                    day = Date.Now.Day
                    monthName = Now.ToString("MMM")

                Case "yesterday"
                    day = DateAdd(DateInterval.Day, -1, Date.Now.Date).Day
                    monthName = DateAdd(DateInterval.Day, -1, Now.Date).ToString("MMM")

                Case Else
                    Int16.TryParse(arr(0), day)
                    If arr.Length > 1 Then monthName = arr(1).Trim

            End Select

            Dim dtDateTime As DateTime = CType(dt, DateTime)
            Dim dateDay As Int16 = CType(dtDateTime.Day, Int16)
            Dim dateHeader As String = ToDateHeaderFormat(dtDateTime)

            Dim val = ele.Style
            If day = dateDay AndAlso monthName = dateHeader Then
                If val.Contains("display:none") OrElse val.Contains("display: none") Then
                    ele.Style = "display:block;"
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a request was issued, not when data has arrived. One-to-one chats go
    ''' through LoadUserLogsFromServer. Rooms send "key|id", for example key k and id m7 give
    ''' "k|m7", while plugin group chats send the id alone. Page size is always _noOfMessage, even
    ''' where the caller used a maximized override.
    ''' </summary>
    Public Function LoadChatRoomLogsFromServer(xArg As ExtendsChatArgs, ByVal fromDate As DateTime, ByVal lastMessageID As String, Optional ByVal galleryFilter As GalleryType = GalleryType.None) As Boolean
        '' NOTE: CAN NOT SEND ROOM ID AND MESSAGE ID TO CHATROOM REQUEST,BECAUSE IT IS FOR LOADING-GALLERY MESSAGES TOO
        Try

            If Not SAVE_LOG_ON_SERVER Then Return False
            If Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat Then
                LoadUserLogsFromServer(fromDate, lastMessageID, galleryFilter)
                Return True
            End If

            ' Only a year of exactly 1900 falls back to the current time here.
            If fromDate.Year = 1900 Then fromDate = Now
            Dim roomIdMessageId As String

            If xArg.IsChatRoom Then
                roomIdMessageId = String.Format("{0}|{1}", xArg.Key, lastMessageID)
            Else
                roomIdMessageId = lastMessageID
            End If

            ChatRoom.RequestChatroomMessage(xArg, roomIdMessageId, fromDate, _noOfMessage, galleryFilter)

            Return True
        Catch ex As Exception
            LogData("LoadChatRoomLogsFromServer", ex)
        End Try
    End Function

    ''' <summary>
    ''' Compares the whole "className" attribute to the given name, so an element carrying several
    ''' classes does not match. Returns the first match in All order, or the last when isForward is
    ''' set, and Nothing when there is no match or an error occurs.
    ''' </summary>
    Private Shared Function ElementByClass(ele As HtmlElement, className As String, Optional ByVal isForward As Boolean = False) As HtmlElement
        Try
            If isForward Then
                Return ele.All.Cast(Of HtmlElement).Where(Function(e) e.GetAttribute("className") = className).LastOrDefault()
            Else
                Return ele.All.Cast(Of HtmlElement).Where(Function(e) e.GetAttribute("className") = className).FirstOrDefault
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' When the document background equals _chatBackColor and DEFAULTVIEW is set, a click activates
    ''' this tab and turns the background white. Otherwise, a click within 600 ms of the recorded
    ''' double-click, at the same client position, selects the element text. The double-click flag
    ''' is cleared on every such click.
    ''' </summary>
    Private Function WebChat_mouseclick(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Try

            If Not IsWebBrowserDisposed(True) AndAlso
                webChat.Document.BackColor = _chatBackColor AndAlso DEFAULTVIEW Then

                ICHAT_TABS.ChangeActiveTab(_sendKey.BareJid.ToString, False, False)
                ChangeBackgroundforChat(Color.White)
            Else
                If _isDoubleClicked Then
                    Dim triggerTime As TimeSpan = Now - _doubleClickTime
                    If triggerTime.TotalMilliseconds < 600 AndAlso _mousePosition.Equals(New Point(pEvtObj.clientX, pEvtObj.clientY)) Then
                        SelectElemntText(pEvtObj)
                    End If
                End If
                _isDoubleClicked = False
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End If
End Class
