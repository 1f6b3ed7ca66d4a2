' Loads a chat tab's message history into the embedded web browser one page at a time, either
' backward by prepending older messages or forward by appending newer ones. Messages come from the
' local log database, or from the server when local logs are disabled or return nothing. Page size
' starts at _noOfMessage and grows to 30 or 20 when the window is maximized. Paging cursors live
' on the ExtendsChatArgs object: HistoryFromDate and HistoryFirstMessageID hold the oldest loaded
' message, and HistoryNextMessageDate and HistoryNextMessageID hold the newest. Each load shows a
' page-script spinner before the query and hides it afterwards, and matching date headers are
' hidden or shown again to avoid duplicates. The file also handles click-based text selection and
' the star menu item.
Imports System.Windows.Forms
Imports OM
Imports OM.Packet
Imports OM.Client
Imports OM.Packet.protocol
Imports OM.User
Imports OM.Common
Imports OM.File
Imports OM.OMDB
Imports System.Drawing
Imports System.Web
Imports OM.DragDrop

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Variables"

#End Region
#Region "Chatlog Loading Smoothly"

#Region "ShowLoaderMessage"
    ''' <summary>
    ''' Asks the page script to show a spinner at the message that GetPreviousMessageID resolves,
    ''' passing the tab key, that id and the forward flag as a bit. DoEvents lets the browser paint
    ''' the spinner before the caller starts its blocking database query.
    ''' </summary>
    Private Sub ShowPrevMessageLoader(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String, Optional ByVal isForwardMessage As Boolean = False)
        Try
            If Me.IsDisposed Then Return

            Dim messageId As String = GetPreviousMessageID(lastMessageId, isForwardMessage)

            If IsWebBrowserDisposed(True) = False Then
                webChat.Document.InvokeScript("showprevmsgloader", New String() {xArg.Key, messageId, CBit(isForwardMessage)})
            End If
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "HideLoaderMessage"
    ''' <summary>
    ''' Mirrors ShowPrevMessageLoader. Call it with the same lastMessageId and forward flag as the
    ''' matching show, so the script gets the same resolved id and hides the same spinner.
    ''' </summary>
    Private Sub HidePrevMessageLoader(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String, Optional ByVal isForwardMessage As Boolean = False)
        Try
            If Me.IsDisposed Then Return

            Dim messageId As String = GetPreviousMessageID(lastMessageId, isForwardMessage)

            If IsWebBrowserDisposed(True) = False Then
                webChat.Document.InvokeScript("hideprevmsgloader", New String() {xArg.Key, messageId, CBit(isForwardMessage)})
            End If
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "LoadSmoothChatLogs"
    ''' <summary>
    ''' Runs LoadSmoothChatLogsOnly between "disablechatscroll" and "resetscroll", so the page does
    ''' not jump while HTML goes in above the viewport. DoEvents lets layout settle before scrolling
    ''' is restored. If an exception escapes, the function returns its default of False.
    ''' </summary>
    Public Function LoadSmoothChatLogs(ByVal xArg As ExtendsChatArgs, ByVal fromDate As Date, lastMessageID As String,
                                 Optional ByVal isInitialLoad As Boolean = False, Optional ByVal isFromSearch As Boolean = False,
                                 Optional ByVal noScrolling As Boolean = False) As Boolean
        Try
            webChat.Document.InvokeScript("disablechatscroll", New String() {xArg.Key})
            LoadSmoothChatLogs = LoadSmoothChatLogsOnly(xArg, fromDate, lastMessageID, isInitialLoad, isFromSearch, noScrolling)
            Application.DoEvents()
            webChat.Document.InvokeScript("resetscroll", New String() {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

#Region "LoadSmoothChatLogsOnly"
    ''' <summary>
    ''' Loads one page of messages older than lastMessageID and fromDate and inserts it at the top
    ''' of the tab, or fills an empty tab when lastMessageID is empty. It returns True only when it
    ''' runs to the end. Every early exit returns False, because Return Nothing in a Boolean
    ''' function also yields False.
    ''' </summary>
    Public Function LoadSmoothChatLogsOnly(ByVal xArg As ExtendsChatArgs, ByVal fromDate As Date,
                                           ByVal lastMessageID As String, Optional ByVal isInitialLoad As Boolean = False,
                                           Optional ByVal isFromSearch As Boolean = False, Optional ByVal noScrolling As Boolean = False) As Boolean
        ' fromDateCopy and lastMsgIDCopy become the new oldest-message cursor, saved to xArg at
        ' the end. hasLoadingBeforeMessage records that row 0 is the synthetic group subject
        ' rather than a real message.
        Dim fromDateCopy As Date
        Dim lastMsgIDCopy As String
        Dim prvDate As Date
        Dim hasLoadingBeforeMessage As Boolean
        Try

            ' An empty lastMessageID means a bottom load: the body is cleared and the view goes to
            ' the bottom. Otherwise the page is prepended and the view stays on the old top
            ' message.
            Dim isLastMessageEmpty As Boolean = String.IsNullOrEmpty(lastMessageID)
            Dim isHistory As Boolean
            Dim noOfMessageCopy As Short = _noOfMessage
            Dim logs As List(Of DTO.UserLog)

            ' Setup failures in this inner block are only logged, and the method still goes on to
            ' the query.
            Try
                ShowPrevMessageLoader(xArg, lastMessageID)
                ' A paging request made after the first load ends search mode, so normal paging
                ' resumes.
                If Not isInitialLoad AndAlso xArg.IsSearchMessage Then
                    xArg.ClearSearchMessage()
                End If
                ' With local logs off, the method only asks the server. The spinner is hidden here
                ' only when no request was sent; otherwise it is left showing.
                If CHATLOG_SAVE = False Then
                    If LoadChatRoomLogsFromServer(xArg, fromDate, lastMessageID) = False Then
                        HidePrevMessageLoader(xArg, lastMessageID)
                    End If
                    Return False
                End If

                SetPrevHighlightsLength()
                ' A year of 1900 or earlier counts as "no date", so the query starts from the
                ' present.
                If fromDate.Year <= 1900 Then fromDate = Now

                ' The base document and stylesheet are written first when the browser has no
                ' document yet, because the DOM cast below needs one.
                If webChat.Document Is Nothing Then
                    BrowserControlDocumentWrite()
                    LoadStyleSheet()
                End If

                _htmlDocument = TryCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2)

                ' PrevDate is read before ClearPrevData runs, so the date-header check further
                ' down uses the value from before this load.
                prvDate = xArg.PrevDate

                ClearPrevData(xArg)
                ' The first load clears the latest-message markers and may enlarge the page. A
                ' maximized window taller than it is wide (for example 1080x1920) loads 30 rows;
                ' any other maximized shape loads 20.
                If isInitialLoad Then
                    xArg.ClearHistoryLatestMessageIDs()
                    If IsMaximizedState() Then
                        If Me.Height > Me.Width Then
                            noOfMessageCopy = 30
                        Else
                            noOfMessageCopy = 20
                        End If
                    End If
                End If
            Catch ex As Exception
                LogData("LoadChatRoomLogs", ex)
            End Try

            ' Without a search id, the method fetches a page of earlier messages. Keys containing
            ' "conference." are passed whole, and other keys go through UserID.
            If xArg.SearchMessageId Is Nothing OrElse String.IsNullOrEmpty(xArg.SearchMessageId) Then
                logs = OMLOGDB.GetEarlierChatLog(IIf(xArg.Key.Contains("conference."), xArg.Key, UserID(xArg.Key)), fromDate, lastMessageID, noOfMessageCopy)
            Else
                If xArg.Key.Contains("conference.") Then
                    logs = OMLOGDB.GetLogRoomSearchMsgforDate(OMLOGDB.CTableName(fromDate), fromDate, fromDate, "", xArg.Key)
                Else
                    logs = OMLOGDB.GetLogSearchMsgforDate(OMLOGDB.CTableName(fromDate), fromDate, fromDate, "", UserID(xArg.Key))
                End If
            End If

            ' The group subject is inserted as the first row once and then cleared, so later pages
            ' do not repeat it. The flag moves the cursor lookup to row 1.
            If xArg.IsPluginGroupChat AndAlso Not String.IsNullOrEmpty(xArg.GroupChatSubject) Then
                logs.Insert(0, New DTO.UserLog With {.IsGroupchatSubject = True, .Message = xArg.GroupChatSubject})
                xArg.GroupChatSubject = Nothing
                hasLoadingBeforeMessage = True
            End If


            ' With nothing found locally, a first group-chat load just hides the spinner and
            ' stops. Any other load falls back to the server. If no lastMessageID was given, the
            ' id of xArg.DefaultMessage is used instead.
            If logs Is Nothing OrElse logs.Count = 0 Then
                If isInitialLoad AndAlso xArg.IsPluginGroupChat Then
                    HidePrevMessageLoader(xArg, lastMessageID)
                    Return Nothing
                End If
                If String.IsNullOrEmpty(lastMessageID) AndAlso xArg.DefaultMessage IsNot Nothing Then
                    lastMessageID = Actions.GetMessageID(xArg.DefaultMessage)
                End If
                If (LoadChatRoomLogsFromServer(xArg, fromDate, lastMessageID) = False) Then
                    HidePrevMessageLoader(xArg, lastMessageID)
                End If
                Return False
            End If
            ' Local rows were found, so the spinner can go before rendering starts.
            HidePrevMessageLoader(xArg, lastMessageID)
            If logs IsNot Nothing AndAlso logs.Count > 0 Then
                If xArg.IsPluginGroupChat Then
                    ' A group-chat bottom load that already has a latest history id returns
                    ' without redrawing anything.
                    If isLastMessageEmpty AndAlso Not String.IsNullOrEmpty(xArg.HistoryLatestMessageID) Then
                        Return Nothing
                    End If
                End If
                ' The newest row, the last in the list, supplies the day used for headers. If
                ' CreatedTime is missing, 1900-01-01 stands in, and that date never matches a real
                ' header.
                Dim log As DTO.UserLog = logs.Item(logs.Count() - 1)
                Dim dateVal As Date = New Date(1900, 1, 1)
                Dim isUnread As Boolean
                If log.CreatedTime IsNot Nothing Then
                    dateVal = ToDateTime(log.CreatedTime)
                End If
                If log.IsUnread.HasValue Then isUnread = log.IsUnread.Value
                ' When the earlier render had a real date on a different day from the newest
                ' loaded row, a header for that earlier date is emitted first.
                If prvDate.Year > 1900 AndAlso prvDate.Date <> dateVal.Date Then
                    DisplayDateHeader(xArg.Key, prvDate, True, False)
                End If

                ' A first load starts from an empty body with the top loading image. It records
                ' the newest row as the latest-history marker, which forward paging later passes
                ' to the query as its bound.
                If isInitialLoad Then
                    ICHAT_TABS.ClearBody(Me, xArg)
                    InsertTopLoadingImage(xArg)
                    xArg.SetHistoryLatestMessageIDs(logs.Item(logs.Count() - 1).MessageID, ToDateTime(logs.Item(logs.Count() - 1).CreatedTime))
                End If
                ' When prepending, the existing top date header is hidden if it shows the newest
                ' loaded row's day, so that day is not labelled twice. A bottom load clears the
                ' body instead.
                If isLastMessageEmpty = False Then
                    RemoveSameHeader(xArg, dateVal)
                Else
                    ICHAT_TABS.ClearBody(Me, xArg)
                    InsertTopLoadingImage(xArg)
                End If
                InsertHtml(xArg.Key, AppendChatLogs(xArg, logs, False, False)) 'Show earlier messages
                ' On a first non-search load outside chat rooms, a "today" header is added when
                ' the newest message is from another day and is not unread.
                If Not xArg.IsChatRoom Then
                    If isInitialLoad AndAlso String.IsNullOrEmpty(xArg.SearchMessageId) Then
                        If dateVal.Date <> Now.Date AndAlso isUnread = False Then
                            DisplayDateHeader(xArg.Key, Now, False, False)
                        End If
                    End If
                End If

                ' The cursor is the oldest real message: row 0 normally, or row 1 when the subject
                ' occupies row 0. If the subject is the only row, the cursor keeps its default
                ' values.
                If hasLoadingBeforeMessage Then
                    If logs.Count > 1 Then
                        fromDateCopy = ToDateTime(logs.Item(1).CreatedTime)
                        lastMsgIDCopy = logs.Item(1).MessageID
                    End If
                Else
                    fromDateCopy = ToDateTime(logs.Item(0).CreatedTime)
                    lastMsgIDCopy = logs.Item(0).MessageID
                End If

                ' A short page means the local log has run out. For example, a 20-row page that
                ' returns 12 rows sets isHistory, which triggers the server request below on a
                ' first load.
                If logs.Count >= noOfMessageCopy Then isHistory = False Else isHistory = True
            Else
                If isLastMessageEmpty Then
                    If xArg.DefaultMessage Is Nothing Then
                        Return False
                    Else
                        If xArg.DefaultMessage.HasAttribute("dt") Then
                            fromDateCopy = StringHelper.UTCFormatDate(xArg.DefaultMessage.GetAttribute("dt")).ToLocalTime()
                            lastMsgIDCopy = xArg.DefaultMessage.Id
                            DisplayShowPreviousMessageLink(xArg, 0, lastMsgIDCopy, False)
                        End If
                        Return Nothing
                    End If
                Else
                    fromDateCopy = fromDate
                    lastMsgIDCopy = lastMessageID
                    isHistory = True
                End If
            End If
            ' The "show previous" link is anchored at the new oldest message.
            DisplayShowPreviousMessageLink(xArg, 0, lastMsgIDCopy, False)

            If xArg.IsPluginGroupChat Then
                webChat.Document.InvokeScript("movesubjecttotop", New String() {xArg.Key})
            End If
            ' A bottom load scrolls to the bottom unless noScrolling is set. It then hides a
            ' duplicate header when the oldest loaded message is from today.
            If isLastMessageEmpty Then
                If Not noScrolling Then
                    ScrollToBottom(xArg, False, False)
                End If
                Dim dt As Date = ToDateTime(logs.Item(0).CreatedTime)
                If DateDiff(DateInterval.Day, dt.Date, Now.Date) = 0 Then
                    RemoveSameHeader(xArg, dt)
                End If
            ElseIf Not isFromSearch Then
                ScrollMessage(xArg, lastMessageID)
                ScrollForSmoothLoad(xArg)
            End If


            ' A first load whose oldest message is from before today asks the page script for
            ' manual scroll handling.
            If isInitialLoad AndAlso fromDateCopy.Year > 1900 Then
                If DateDiff(DateInterval.Day, fromDateCopy.Date, Now.Date) > 0 Then
                    webChat.Document.InvokeScript("manualscrollwindow", New String() {xArg.Key})
                End If
            End If


            ' This cursor is what LoadChatRoomHistoryLogs passes back in to fetch the next older
            ' page.
            xArg.HistoryFromDate = fromDateCopy
            xArg.HistoryFirstMessageID = lastMsgIDCopy

            ' When local history ran short on a first non-search load, older messages are
            ' requested from the server, starting before the cursor. The request uses the original
            ' fromDate. The spinner at the cursor is hidden if no request was sent.
            If isHistory Then
                If isInitialLoad AndAlso Not xArg.IsSearchMessage AndAlso
                    LoadChatRoomLogsFromServer(xArg, fromDate, lastMsgIDCopy) = False Then
                    HidePrevMessageLoader(xArg, lastMsgIDCopy)
                End If
            End If

            ' In search mode, the newest loaded row becomes the forward cursor that
            ' LoadSmoothForwardChatLogs continues from. The view then moves to the matched
            ' message.
            If Not String.IsNullOrEmpty(xArg.SearchMessageId) Then
                xArg.HistoryNextMessageDate = ToDateTime(logs.Item(logs.Count - 1).CreatedTime)
                xArg.HistoryNextMessageID = logs.Item(logs.Count - 1).MessageID
                DisplayShowEarlierMessageLink(xArg, False)
                ScrollToSearchElement(xArg)
            End If
            LoadSmoothChatLogsOnly = True
        Catch ex As Exception
            LogData("LoadSmoothChatLogs", ex)
        End Try
    End Function
#End Region

#Region "LoadSmoothChatLogs --Forward"
    ''' <summary>
    ''' Loads the page of messages after lastMessageID and appends it at the bottom. The query gets
    ''' the forward flag and the recorded latest-history date and id. Returns True when rows were
    ''' appended, and False when there were none or an exception occurred.
    ''' </summary>
    Public Function LoadSmoothForwardChatLogs(ByVal xArg As ExtendsChatArgs, ByVal fromDate As Date, lastMessageID As String) As Boolean
        Try
            Dim prvDate As Date
            Dim isLastMessageEmpty As Boolean = String.IsNullOrEmpty(lastMessageID)
            Dim noOfMessageCopy As Short = _noOfMessage
            Dim logs As List(Of DTO.UserLog)
            Dim earlierHistoryAvailable As Boolean
            Try
                ' Forward paging always leaves search mode. Unlike the backward load, it applies
                ' the maximized page size on every call, not only on the first.
                xArg.ClearSearchMessage()
                SetPrevHighlightsLength()
                If fromDate.Year <= 1900 Then fromDate = Now

                _htmlDocument = TryCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2)
                prvDate = xArg.PrevDate
                If IsMaximizedState() Then
                    If Me.Height > Me.Width Then
                        noOfMessageCopy = 30
                    Else
                        noOfMessageCopy = 20
                    End If
                End If
            Catch ex As Exception
                LogData("LoadSmoothForwardChatLogs2", ex)
            End Try

            ShowPrevMessageLoader(xArg, lastMessageID, True)

            logs = OMLOGDB.GetEarlierChatLog(IIf(xArg.Key.Contains("conference."), xArg.Key, UserID(xArg.Key)), fromDate, lastMessageID, noOfMessageCopy, True,
                                             xArg.HistoryLatestMessageDate, xArg.HistoryLatestMessageID, earlierHistoryAvailable)
            ' With no newer rows, both spinners are hidden and the reply and scroll-to-bottom
            ' arrows are refreshed.
            If logs Is Nothing OrElse logs.Count = 0 Then
                HidePrevMessageLoader(xArg, lastMessageID, True)

                HideEarlierMessageLoader(xArg)
                CheckReplyMessageArrow(xArg)
                CheckScrollBottomMessageArrow(xArg)

                Return False
            Else
                HidePrevMessageLoader(xArg, lastMessageID, True)
                HideEarlierMessageLoader(xArg)
                ' Rows go to the bottom, and the forward cursor moves to the newest appended row.
                AppendNextHtml(xArg.Key, AppendChatLogs(xArg, logs, False, False))
                xArg.HistoryNextMessageDate = ToDateTime(logs.Item(logs.Count - 1).CreatedTime)
                xArg.HistoryNextMessageID = logs.Item(logs.Count - 1).MessageID

                ' Once a latest-history marker exists, reaching today's messages hides the last
                ' "today" header.
                If Not String.IsNullOrEmpty(xArg.HistoryLatestMessageID) Then
                    If DateDiff(DateInterval.Day, xArg.HistoryNextMessageDate.Date, Now.Date) = 0 Then
                        webChat.Document.InvokeScript("hidelasttodayheader", New String() {xArg.Key})
                    End If
                End If

                ' The link is shown with True only when the query reports no earlier history
                ' available.
                If Not earlierHistoryAvailable Then
                    DisplayShowEarlierMessageLink(xArg, True)
                End If
                ' The extra 88 pixels offset the scroll position for appended content.
                ScrollForSmoothLoad(xArg, 88)
                Return True
            End If

        Catch ex As Exception
            LogData("LoadSmoothForwardChatLogs", ex)
        End Try
    End Function
#End Region

#Region "Scroll"
    ''' <summary>
    ''' SetScrollTopToXrg refreshes xArg.ScrollTop. The tab is then scrolled to ScrollTop - 65 -
    ''' subject height + xHeight. For example, ScrollTop 400 with a 30 px subject gives 305, or 393
    ''' with xHeight 88. If the subject height does not parse, it counts as 0.
    ''' </summary>
    Private Sub ScrollForSmoothLoad(ByVal xArg As ExtendsChatArgs, Optional ByVal xHeight As Short = 0)
        Try
            SetScrollTopToXrg(xArg)

            Dim xSubjecgHeigt As Short = 0
            If xArg.IsPluginGroupChat Then Short.TryParse(webChat.Document.InvokeScript("getsubjectheight", New String() {xArg.Key}), xSubjecgHeigt)

            BrowserHelper.SetTabScrollTop(Me, xArg.Key, xArg.ScrollTop - 65 - xSubjecgHeigt + xHeight)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "LoadChatLogs"
    ''' <summary>
    ''' Continues backward paging from the cursor that the previous load stored on xArg.
    ''' </summary>
    Public Function LoadChatRoomHistoryLogs(ByVal xArg As ExtendsChatArgs, Optional ByVal isInitialLoad As Boolean = False) As Boolean
        Return LoadChatRoomLogs(xArg, xArg.HistoryFromDate, xArg.HistoryFirstMessageID, isInitialLoad)
    End Function

    ''' <summary>
    ''' Always goes through LoadSmoothChatLogs, with search and scrolling flags left at their
    ''' defaults.
    ''' </summary>
    Public Function LoadChatRoomLogs(ByVal xArg As ExtendsChatArgs, ByVal fromDate As Date, ByVal lastMessageID As String, Optional ByVal isInitialLoad As Boolean = False) As Boolean
        Return LoadSmoothChatLogs(xArg, fromDate, lastMessageID, isInitialLoad)
    End Function
#End Region

#Region "ScrollMessage"
    ''' <summary>
    ''' Does nothing during a text search. Message elements have ids of the form "c_" plus the
    ''' message id. If that element is not present, the view scrolls to the top instead.
    ''' </summary>
    Public Sub ScrollMessage(ByVal xArg As ExtendsChatArgs, ByVal lastID As String)
        Try
            If _isTextSearch Then Return
            Dim lastMessageID As String = lastID
            Dim ele As HtmlElement
            If IsWebBrowserDisposed(True) Then Return
            ele = webChat.Document.GetElementById($"c_{lastMessageID}")
            If ele IsNot Nothing Then
                ScrollToElement(xArg, ele, 0)
            Else
                ScrollToTop(xArg)
                Return
            End If
        Catch ex As Exception
            LogData("ScrollMessage", ex)
        End Try
    End Sub
#End Region

#Region "Gallery ScrollMessage"
    ''' <summary>
    ''' The element lookup only decides which script runs. Neither script is given the element
    ''' itself, and the scroll-to-top call targets the container id "galleryinfo_" plus the tab key.
    ''' </summary>
    Public Sub GalleryScrollMessage(ByVal xArg As ExtendsChatArgs, ByVal lastID As String)
        Try
            Dim lastMessageID As String = lastID

            If IsWebBrowserDisposed(True) Then Return
            Dim ele As HtmlElement = webChat.Document.GetElementById($"c_{lastMessageID}")
            If ele IsNot Nothing Then
                webChat.Document.InvokeScript("galleryscrolltoelement", New String() {xArg.Key})
            Else
                webChat.Document.InvokeScript("galleryscrolltotop", New String() {"galleryinfo_" & xArg.Key})
            End If
            Return
        Catch ex As Exception
            LogData("ScrollMessage", ex)
        End Try
    End Sub
#End Region

#Region "removesameHeader"
    ''' <summary>
    ''' Finds the first, or with isForward the last, "dashedline" element in the tab body and splits
    ''' its text on CR. "today" and "yesterday" map to that day's number and "MMM" month; otherwise
    ''' the first line is parsed as the day and the second used as the month. The header is hidden
    ''' only when both match dt, which needs ToDateHeaderFormat's text to equal the header's month.
    ''' A first line that does not parse leaves day 0, which never matches.
    ''' </summary>
    Private Sub RemoveSameHeader(ByVal xArg As ExtendsChatArgs, ByVal dt As Date, Optional ByVal isForward As Boolean = False)
        Try
            Dim dateHeaderNodes As HtmlElement
            Dim bodyItemNode As HtmlElement = ICHAT_TABS.GetDocumentBody(Me, xArg)
            If bodyItemNode Is Nothing Then Return
            dateHeaderNodes = ElementByClass(bodyItemNode, "dashedline", isForward)
            If dateHeaderNodes IsNot Nothing Then
                Dim header() As String = dateHeaderNodes.InnerText.Trim.Split(Microsoft.VisualBasic.vbCr)
                Dim dateNo As Short
                Dim monthStr As String
                Select Case header(0).Trim.ToLower
                    Case "today"
                        dateNo = CShort(Now.ToString("dd"))
                        monthStr = Now.ToString("MMM")
                    Case "yesterday"
                        dateNo = CShort(DateAdd(DateInterval.Day, -1, Now.Date).ToString("dd"))
                        monthStr = DateAdd(DateInterval.Day, -1, Now.Date).ToString("MMM")
                    Case Else
                        Short.TryParse(header(0), dateNo)
                        If header.Length > 1 Then monthStr = header(1).Trim
                End Select

                Dim fnd As Date = dt
                Dim findDateNo As Short = CShort(fnd.ToString("dd"))
                Dim findMonths As String = fnd.ToDateHeaderFormat
                If dateNo = findDateNo AndAlso monthStr = findMonths Then
                    dateHeaderNodes.Style = "display:none;"
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Reverses RemoveSameHeader for the same header lookup. It acts only when the header has a
    ''' style containing "display:none" with or without a space, and makes it visible again when its
    ''' day and month match dt.
    ''' </summary>
    Public Sub ShowSameHeader(ByVal xArg As ExtendsChatArgs, ByVal dt As Date, Optional ByVal isForward As Boolean = False)
        Try

            Dim bodyItemNode As HtmlElement = ICHAT_TABS.GetDocumentBody(Me, xArg)
            If bodyItemNode Is Nothing Then Return
            Dim dateHeaderNodes As HtmlElement = ElementByClass(bodyItemNode, "dashedline", isForward)
            If dateHeaderNodes Is Nothing OrElse dateHeaderNodes.Style Is Nothing Then Return
            Dim header() As String = dateHeaderNodes.InnerText.Trim.Split(Microsoft.VisualBasic.vbCr)
            Dim dateNo As Short
            Dim monthStr As String
            Select Case header(0).Trim.ToLower
                Case "today"
                    dateNo = Now.Day
                    monthStr = Now.ToString("MMM")
                Case "yesterday"
                    dateNo = DateAdd(DateInterval.Day, -1, Now.Date).Day
                    monthStr = DateAdd(DateInterval.Day, -1, Now.Date).ToString("MMM")
                Case Else
                    Short.TryParse(header(0), dateNo)
                    If header.Length > 1 Then monthStr = header(1).Trim
            End Select

            Dim fnd As Date = dt
            Dim findNo As Short = fnd.Day
            Dim fndStr As String = dt.ToDateHeaderFormat
            Dim cssStyle As String = dateHeaderNodes.Style
            If dateNo = findNo AndAlso monthStr = fndStr Then
                If cssStyle.Contains("display:none") OrElse cssStyle.Contains("display: none") Then
                    dateHeaderNodes.Style = "display:block;"
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "LoadChatRoomLogsFromServer"
    ''' <summary>
    ''' Returns False when server-side log saving is off, which tells callers to hide their spinner.
    ''' One-to-one chats go through LoadUserLogsFromServer. Chat rooms prefix the id with the key,
    ''' so key "room" and id "m1" become "room|m1"; group chats send the id unchanged. Only a year
    ''' of exactly 1900 is replaced here. The request uses _noOfMessage, not the enlarged maximized
    ''' size.
    ''' </summary>
    Public Function LoadChatRoomLogsFromServer(ByVal xArg As ExtendsChatArgs, ByVal fromDate As Date, ByVal lastMessageID As String, Optional ByVal galleryFilter As Modcommon.GalleryType = Modcommon.GalleryType.None) As Boolean
        Try
            If SAVE_LOG_ON_SERVER = False Then Return False
            If xArg.IsChatRoom = False AndAlso xArg.IsPluginGroupChat = False Then
                LoadUserLogsFromServer(fromDate, lastMessageID, galleryFilter)
                Return True
            End If
            If fromDate.Year = 1900 Then fromDate = Now

            Dim xMessageID As String
            If xArg.IsChatRoom Then
                xMessageID = $"{xArg.Key}|{lastMessageID}"
            Else
                xMessageID = lastMessageID
            End If

            Chatroom.RequestChatroomMessage(xArg, xMessageID, fromDate, _noOfMessage, galleryFilter)
            Return True
        Catch ex As Exception
            LogData("LoadChatRoomLogsFromServer", ex)
        End Try
    End Function

#End Region

#Region "elementByClass"
    ''' <summary>
    ''' Scans every descendant and requires the className attribute to equal the name exactly, so
    ''' elements with several classes do not match. Returns the first or last match in document
    ''' order, or Nothing when there is no match or the scan fails.
    ''' </summary>
    Private Shared Function ElementByClass(ByVal ele As HtmlElement, ByVal className As String, Optional ByVal isForward As Boolean = False) As HtmlElement
        Try
            If isForward Then
                Return (From eleItem As HtmlElement In ele.All Where eleItem.GetAttribute("className") = className).LastOrDefault
            End If
            Return (From eleItem As HtmlElement In ele.All Where eleItem.GetAttribute("className") = className).FirstOrDefault
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

#Region "MouseClick"
    ''' <summary>
    ''' When the browser shows _chatBackColor in default view, a click activates this tab and turns
    ''' the background white. Otherwise it checks for a pending double-click, and clears that flag
    ''' after every click on this branch.
    ''' </summary>
    Private Function WebChat_mouseclick(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            If IsWebBrowserDisposed(True) = False AndAlso webChat.Document.BackColor = _chatBackColor AndAlso DEFAULTVIEW Then
                ICHAT_TABS.ChangeActiveTab(_sendKey.BareJid.ToString, False, False)
                ChangeBackgroundforChat(Color.White)
            Else
                If _isDoubleClicked Then
                    Dim xTimeSpan = Now - _doubleClickTime
                    ' A click within 600 ms of the double-click, on its exact client point,
                    ' selects the whole element's text, like a triple-click.
                    If xTimeSpan.TotalMilliseconds < 600 AndAlso _mousePosition.Equals(New Point(pEvtObj.clientX, pEvtObj.clientY)) Then
                        SelectElemntText(pEvtObj)
                    End If
                End If
                _isDoubleClicked = False
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

#Region "MouseDoubleClick"
    ''' <summary>
    ''' Records the time and client point that the click handler compares against, then selects the
    ''' word under the pointer. When the current selection has no text, the range is first moved to
    ''' the click point. Errors are ignored.
    ''' </summary>
    Private Function WebChat_mousedoubleclick(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            _isDoubleClicked = True
            _doubleClickTime = Now
            _mousePosition = New Point(pEvtObj.clientX, pEvtObj.clientY)
            Dim range As mshtml.IHTMLTxtRange = DirectCast(DirectCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange(), mshtml.IHTMLTxtRange)
            If range.text Is Nothing Then range.moveToPoint(pEvtObj.clientX, pEvtObj.clientY)
            range.expand("word")
            range.select()
        Catch ex As Exception

        End Try
    End Function
#End Region

    ''' <summary>
    ''' Selects the text of the element that raised the event. A missing source element is ignored.
    ''' </summary>
    Public Sub SelectElemntText(pEvtObj As mshtml.IHTMLEventObj)
        Try
            Dim obj As mshtml.IHTMLElement = pEvtObj.srcElement
            If obj Is Nothing Then Return
            SelectElemntText(obj)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the current selection with the full text of the element.
    ''' </summary>
    Private Sub SelectElemntText(element As mshtml.IHTMLElement)
        Try
            Dim range As mshtml.IHTMLTxtRange = DirectCast(DirectCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange(), mshtml.IHTMLTxtRange)
            range.moveToElementText(element)
            range.select()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Switches the star menu item between "Unstar" and "Star" text and icons, depending on whether
    ''' the message is already starred. The text is passed through ChangeLanguageForText.
    ''' </summary>
    Public Sub CheckFavoriteMessage(ByVal messageID As String)
        Try
            If StarredMessagesHelper.CheckMessageExists(messageID) Then
                mnustarredmsg.Text = ChangeLanguageForText("Unstar this Message")
                mnustarredmsg.Image = My.Resources.grey_cross
            Else
                mnustarredmsg.Text = ChangeLanguageForText("Star this Message")
                mnustarredmsg.Image = My.Resources.stary
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Notify Idle Message"
#End Region

#Region "Form Events"
#End Region

End Class
