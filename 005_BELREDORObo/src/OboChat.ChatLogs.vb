' Loads stored chat history into the embedded browser one page at a time, inserting each older
' page above what is already shown, and keeps the day-separator headers between messages
' consistent. LoadSmoothChatLogs wraps the paging work in the page's disablechatscroll and
' resetscroll scripts. LoadSmoothChatLogsOnly shows a loader, queries the log database for
' messages before a date and message ID, renders them through AppendChatLogs and inserts a "Show
' Previous Messages" link keyed by the oldest message. It then saves that message's ID and date in
' _historyFromDate and _historyFirstMessageID as the cursor for the next page. _prevDate and
' _prevName carry the last rendered message across AppendChatLogs iterations and are reset before
' each batch. Date headers are found by regex over the body HTML and through the first element
' whose class is dashedline.
Imports System.Globalization
Imports mshtml
Imports OM.Common
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Plugin
Imports System.Text

Partial Public Class OboChat
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Initiates the initial chat logs on chat start
    ''' </summary>
    Private Sub LoadInitialSmoothChatLogs()
        Try
            ' BeginInvoke queues the load on the form's message loop, so it runs after the current
            ' handler returns; an exception thrown inside the lambda is not caught by this Try
            ' because it runs later.
            Me.BeginInvoke(New MethodInvoker(
                Sub()
                    Me.LoadSmoothChatLogs(_historyFromDate, _historyFirstMessageID, True)
                End Sub))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the next older page, using the cursor saved by the last successful load.
    ''' </summary>
    Public Sub LoadSmoothChatLogs()
        Try
            Me.LoadSmoothChatLogs(_historyFromDate, _historyFirstMessageID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Preview previous messages
    ''' </summary>
    Public Sub LoadSmoothChatLogs(ByVal fromDate As DateTime, ByVal lastMessageID As String, Optional ByVal isInitialLoad As Boolean = False, Optional ByVal isFromSearch As Boolean = False, Optional ByVal noScrolling As Boolean = False)
        Try
            If Me.IsDisposed Then Return

            ' Page scrolling is turned off while HTML is inserted above the current view and
            ' restored afterwards; DoEvents lets the browser lay out the new content before
            ' resetscroll runs.
            Me.webChat.Document.InvokeScript("disablechatscroll", New String() {Me.Key})

            LoadSmoothChatLogsOnly(fromDate, lastMessageID, isInitialLoad, isFromSearch, noScrolling)

            Application.DoEvents()
            Me.webChat.Document.InvokeScript("resetscroll", New String() {Me.Key})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when at least one message was rendered; it returns False when logging is
    ''' off, when the query returns nothing, or when an exception is logged.
    ''' </summary>
    Public Function LoadSmoothChatLogsOnly(ByVal fromDate As DateTime, ByVal lastMessageID As String, Optional ByVal isInitialLoad As Boolean = False, Optional ByVal isFromSearch As Boolean = False, Optional ByVal noScrolling As Boolean = False) As Boolean
        ' A null or empty lastMessageID means no earlier page is on screen, so further down the
        ' body is rebuilt and scrolled to the bottom instead of anchored to a previous message.
        Dim isLatestIDSame As Boolean = String.IsNullOrEmpty(lastMessageID)
        Dim userLogLst As List(Of UserLog)
        Dim chatHistoryFirstMessageDate As DateTime
        Dim chatHistoryFirstMessageID As String
        Dim prevOfPrevDate As DateTime
        Dim noOfMessage As Int16 = _noOfMessage

        Try
            Try
                ' Null is normalised so that every loader and link element ID comes out as
                ' "prevmsg_" followed by the ID.
                If lastMessageID Is Nothing Then
                    lastMessageID = String.Empty
                End If

                ' The loader is shown before the blocking query and hidden in the Finally block
                ' around it.
                ShowPrevMessageLoader(lastMessageID)

                ' With CHATLOG_SAVE off there are no stored logs to read; an initial load still
                ' shows the empty-chat content.
                If Not CHATLOG_SAVE Then
                    If isInitialLoad Then
                        _isInitialEmptyChat = True
                        ClearBody()
                        ShowEmptyChatAbout()
                    End If

                    Return False
                End If

                ' Years up to 1900 are the "unset" sentinel written by ClearDatas, so the query
                ' then starts from the current time.
                If fromDate.Year <= 1900 Then
                    fromDate = Now
                End If

                _htmlDocument = TryCast(Me.webChat.Document.DomDocument, IHTMLDocument2)

                ' Captures the date of the last message rendered by the previous batch before
                ' ClearPrevData resets it; this decides below whether a header is needed at the
                ' batch boundary.
                prevOfPrevDate = _prevDate
                ClearPrevData()

                If isInitialLoad Then
                    Me.ClearHistoryLatestMessageIDs()
                End If

                ' On a maximised initial load the page size is 30 for a window taller than it is
                ' wide and 20 otherwise; in every other case it stays _noOfMessage.
                If isInitialLoad Then
                    If Me.IsMaximizedState Then
                        If (Me.Height > Me.Width) Then
                            noOfMessage = 30
                        Else
                            noOfMessage = 20
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Preparation errors are only logged, so the query below still runs.
                Func.LogData("LoadChatRoomLogs", ex)
            End Try

            Try
                userLogLst = DBHelper.OMLOGDB.GetEarlierChatLog(Me.Key, fromDate, lastMessageID, noOfMessage, False, New Date(1900, 1, 1), "", False, ModCommon.GetDevelopmentDate)
            Finally
                ' Hidden before the empty check, so the loader also disappears when nothing more is
                ' found or the query fails.
                HidePrevMessageLoader(lastMessageID)
            End Try

            If (userLogLst Is Nothing OrElse userLogLst.Count = 0) Then
                If isInitialLoad Then
                    _isInitialEmptyChat = True
                    ClearBody()
                    ShowEmptyChatAbout()
                End If

                Return False
            End If

            If ((userLogLst IsNot Nothing) AndAlso (userLogLst.Count > 0)) Then
                ' Item 0 later becomes the paging cursor, and the last item is treated as the
                ' message next to content already on screen; its date drives the header checks.
                Dim userLog As UserLog = userLogLst.Item(userLogLst.Count - 1)
                Dim firstLoadMsgDate As DateTime = New Date(1900, 1, 1)
                Dim isRead As Boolean

                If userLog.CreatedTime IsNot Nothing Then
                    firstLoadMsgDate = userLog.CreatedTime.ToDateTime
                End If

                If userLog.IsUnread IsNot Nothing Then
                    isRead = userLog.IsUnread
                End If

                ' For example, if the previous batch ended on 5 March and this batch's last
                ' message is from 4 March, a 5 March header is inserted at the top because
                ' isEearlierMessage is True.
                If prevOfPrevDate.Year > 1900 Then
                    If prevOfPrevDate.Date = firstLoadMsgDate.Date Then
                        'do nothing
                    Else
                        DisplayDateHeader(prevOfPrevDate, True)
                    End If
                End If

                ' An initial load rebuilds the body and records the batch's last message as the
                ' latest history message.
                If isInitialLoad Then
                    _isInitialEmptyChat = False
                    ClearBody()
                    InsertTopLoadingImage()

                    Me.SetHistoryLatestMessageIDs(userLogLst(userLogLst.Count - 1).MessageID, userLogLst(userLogLst.Count - 1).CreatedTime.ToDateTime)
                End If

                ' On later pages the top header is hidden if it shows the same day as this batch's
                ' last message, since AppendChatLogs emits its own header for that day above it. A
                ' full reload clears the body instead.
                If Not isLatestIDSame Then
                    RemoveSameHeader(firstLoadMsgDate, False)
                Else
                    ClearBody()
                    InsertTopLoadingImage()
                End If

                'AppendChatLogs
                InsertHtml(AppendChatLogs(userLogLst))

                If isInitialLoad Then
                    ' Adds a Today header when the newest loaded message is from an earlier day;
                    ' DisplayDateHeader decides whether one is actually added.
                    If firstLoadMsgDate.Date <> Now.Date Then
                        DisplayDateHeader(Now)
                    End If
                End If

                ' The first message of the batch becomes the cursor for the next "Show Previous
                ' Messages" request.
                chatHistoryFirstMessageDate = userLogLst(0).CreatedTime.ToDateTime
                chatHistoryFirstMessageID = userLogLst(0).MessageID
            Else
                Return False
            End If

            'ShowPrevMessageLink
            DisplayShowPreviousMessageLink(0, chatHistoryFirstMessageID)

            ' On a full reload, if even the first message of the batch is from today, the matching
            ' top header is hidden.
            If isLatestIDSame Then
                If Not noScrolling Then
                    Me.ScrollToBottom()
                End If

                Dim checkDate As DateTime = userLogLst(0).CreatedTime.ToDateTime()

                If DateDiff(DateInterval.Day, checkDate.Date, Now.Date) = 0 Then
                    RemoveSameHeader(checkDate, False)
                End If
            ElseIf Not isFromSearch Then
                ' When paging, the view is moved to the message that was first before this load,
                ' unless the load came from a search.
                Me.ScrollMessage(lastMessageID)
                Me.ScrollForSmoothLoad(0)
            End If

            ' The cursor is updated only after a successful render; failed or empty loads keep the
            ' old cursor.
            _historyFromDate = chatHistoryFirstMessageDate
            _historyFirstMessageID = chatHistoryFirstMessageID

            Return True
        Catch ex As Exception
            Func.LogData("LoadSmoothChatLogs", ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds one HTML string for the batch in list order and emits a date header whenever the day
    ''' changes from _prevDate. A ReplyMessageID of "102" or "103" means Message holds serialized
    ''' data that is deserialized before rendering; any other value renders Message as plain text.
    ''' The function returns Nothing for a null list or on an outer error.
    ''' </summary>
    Private Function AppendChatLogs(ByVal userLogLst As List(Of UserLog), Optional ByVal isUserOnline As Boolean = False) As String
        Dim strAppend As New StringBuilder

        Try
            If userLogLst IsNot Nothing Then
                ' Refreshes cached culture data so that date text reflects the current system
                ' settings.
                Globalization.CultureInfo.CurrentCulture.ClearCachedData()

                For Each userLog As UserLog In userLogLst
                    Try
                        DBHelper.OMLOGDB.ReplaceUserLogNullValues(userLog)

                        Dim msgDt As DateTime = userLog.CreatedTime.ToDateTime

                        ' The sentinel always yields a header for the first message; for example,
                        ' 10 June 23:50 followed by 11 June 00:05 gives a DateDiff of 1, so a new
                        ' header is added.
                        If _prevDate.Year = 1900 OrElse DateDiff(DateInterval.Day, _prevDate.Date, msgDt.Date) <> 0 Then
                            strAppend.Append(GetDateHeaderBox(msgDt))
                        End If

                        Select Case userLog.ReplyMessageID
                            Case "102"
                                Dim obj As OboDataMessageMaster = ToClassObject(Of OboDataMessageMaster)(userLog.Message)
                                ' An entry that fails to deserialize is skipped, and _prevDate is
                                ' left unchanged for it.
                                If obj Is Nothing Then Continue For
                                obj.m = False
                                strAppend.Append(GetMessageHTML(obj.r, False, userLog.FromName, "", False, obj, userLog.MessageID, msgDt))

                            Case "103"
                                Dim obj As OboMatchLogDetails = ToClassObject(Of OboMatchLogDetails)(userLog.Message)
                                If obj Is Nothing Then Continue For
                                obj.m = False
                                strAppend.Append(GetMatchLogHTML(obj, userLog.FromName, "", userLog.MessageID, msgDt))

                            Case Else
                                strAppend.Append(GetMessageHTML(userLog.Message, True, "", "", False, Nothing, userLog.MessageID, msgDt))
                        End Select

                        ' Records the message for the next iteration's header comparison; a
                        ' failing entry is logged and skipped without stopping the batch.
                        _prevName = userLog.FromName
                        _prevDate = msgDt
                    Catch ex As Exception
                        Func.LogData("AppendChatLogs", ex)
                    End Try
                Next

                Return strAppend.ToString
            End If
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            ' The builder is cleared only after ToString has produced the returned string.
            strAppend.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new link only when no element with the prevmsg_ ID for this message exists;
    ''' otherwise it re-shows the existing element through the page script.
    ''' </summary>
    Private Sub DisplayShowPreviousMessageLink(ByVal monthCnt As Int16, ByVal lastMessageID As String)
        Try
            If (Me.IsWebBrowserDisposed()) Then Return
            Dim strHTML As String

            Dim previousMessageID As String = Me.GetPreviousMessageID(lastMessageID)
            If Not Me.HasElementByQuery(previousMessageID) Then
                strHTML = Me.GetShowPreviousMessageLink(monthCnt, lastMessageID)
                Me.InsertHtml(strHTML)
            Else
                Me.ShowPrevMessageLink(lastMessageID)
            End If
        Catch ex As Exception
            Func.LogData("DisplayShowPreviousMessageLink", ex)
        End Try
    End Sub

    Private Sub ShowPrevMessageLink(ByVal lastMessageId As String)
        Try
            If Me.IsDisposed OrElse Me.IsWebBrowserDisposed Then Return

            Dim previousMessageID As String = Me.GetPreviousMessageID(lastMessageId)
            If Not Me.IsWebBrowserDisposed() Then
                Me.webChat.Document.InvokeScript("showprevmsg", New String() {Me.Key, previousMessageID})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function GetShowPreviousMessageLink(ByVal monthCnt As Int16, ByVal lastMessageID As String) As String
        Try
            Dim previousMessageID As String = Me.GetPreviousMessageID(lastMessageID)
            Dim moreLogPath As String = ModCommon.PLUGIN_HOST.GetEmbedImageToSourcePath("more2_18", "more2_18_g", "more2_18.png", "more2_18_g.png")
            Dim whiteLoaderSrc As String = ModCommon.PLUGIN_HOST.GetEmbedImageToSourcePath("dots_loading", "dots_loading_g3", "dots_loading.gif", "dots_loading_g3.gif")
            ' The onclick handler calls back into the host with monthCnt and the message ID quoted
            ' as a script string.
            Dim showPreviousMessagesFunc As String = "window.external.ShowMorelog(" & monthCnt & ",'" & lastMessageID & "')"
            ' Placeholders: {0} is the element ID, {1} the icon, {2} the loading image, {3} the
            ' click handler and {4} the localized tooltip; the loader scripts toggle the two
            ' images inside this element by its ID.
            Const STR_FORMAT As String = "<div id='{0}' class='previous_message'><img class='load' src=""{2}"" /><img class='info' onclick=""{3}"" title='{4}' src=""{1}"" style='display:inline' /></div><div class='sep previous_message_sep'></div>"

            GetShowPreviousMessageLink = String.Format(STR_FORMAT, previousMessageID, moreLogPath, whiteLoaderSrc, showPreviousMessagesFunc, ChangeLanguageForText("Show Previous Messages"))
        Catch ex As Exception
            Func.LogData("DisplayShowPreviousMessageLink", ex)
        End Try
    End Function

    Private Sub ShowPrevMessageLoader(ByVal lastMessageId As String)
        Try
            If Me.IsDisposed Then Return

            Dim previousMessageID As String = Me.GetPreviousMessageID(lastMessageId)
            If Not Me.IsWebBrowserDisposed() Then
                Me.webChat.Document.InvokeScript("showprevmsgloaderonly", New String() {Me.Key, previousMessageID})
            End If
            ' DoEvents lets the browser paint the loader before the synchronous database query
            ' blocks the UI thread.
            Application.DoEvents()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub HidePrevMessageLoader(ByVal lastMessageId As String)
        Try
            If Me.IsDisposed Then Return

            Dim previousMessageID As String = Me.GetPreviousMessageID(lastMessageId)
            If Not Me.IsWebBrowserDisposed() Then
                Me.webChat.Document.InvokeScript("hideprevmsgloader", New String() {Me.Key, previousMessageID})
            End If
            Application.DoEvents()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For example, "abc" gives "prevmsg_abc" and an empty ID gives "prevmsg_"; this ties the link,
    ''' the loader calls and the existence check to one element.
    ''' </summary>
    Private Function GetPreviousMessageID(ByVal lastMessageID As String) As String
        Return String.Format("prevmsg_{0}", lastMessageID)
    End Function

    Private Sub ClearPrevData()
        Try
            _prevName = String.Empty
            ' 1900-01-01 is the sentinel that the Year checks elsewhere treat as "no date yet".
            _prevDate = New Date(1900, 1, 1)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ClearHistoryLatestMessageIDs()
        Try
            _historyLatestMessageID = String.Empty
            _historyLatestMessageDate = New Date(1900, 1, 1)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets all paging state, so the next load starts from the current time with an empty ID,
    ''' which means a full rebuild.
    ''' </summary>
    Private Sub ClearDatas()
        Try
            Me.ClearPrevData()
            Me.ClearHistoryLatestMessageIDs()

            _historyFromDate = New Date(1900, 1, 1)
            _historyFirstMessageID = String.Empty

            Me.ClearBody()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Check if the window is in maximised state
    ''' </summary>
    Private Function IsMaximizedState() As Boolean
        Try
            ' In the default view the host's main window decides the state; otherwise this form's
            ' state does. An exception yields False.
            If ModCommon.PLUGIN_HOST.GetDefaultView Then
                Return ModCommon.PLUGIN_HOST.GetMainForm.WindowState = FormWindowState.Maximized
            Else
                Return Me.WindowState = FormWindowState.Maximized
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Function IsWebBrowserDisposed() As Boolean
        Try
            ' An exception is logged and reported as False.
            If Me.webChat.IsDisposed Then Return True
            Return False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Sub DisplayDateHeader(ByVal sentDate As DateTime, Optional ByVal isEearlierMessage As Boolean = False)
        Try
            If (Me.IsWebBrowserDisposed()) Then Return

            Dim strHtmlAppend As String = String.Empty

            Dim docBody As HtmlElement = Me.webChat.Document.GetElementById(String.Format("cb_{0}", Me.Key))
            If docBody Is Nothing Then Return

            Dim bodyHtml As String = docBody.InnerHtml
            Dim isToday As Boolean = sentDate.Date.Equals(Now.Date)

            ' Works on past dates, earlier-message inserts, or bodies that already have a header
            ' (counting Today and Yesterday headers only when sentDate is not today). For example,
            ' today's date with only a Today header present fails this test and falls through to
            ' CheckForTodayBox.
            If sentDate.Date < Now.Date OrElse isEearlierMessage OrElse Me.IsExistsDateHeader(bodyHtml, Not isToday) Then
                ' Skips the date entirely when a numbered header for that exact day already
                ' exists.
                If Not Me.IsExistsDateHeader(bodyHtml, sentDate) Then
                    If sentDate.Date.Equals(Now.Date) Then
                        If Not Me.IsExistsDateHeaderTodayYesterday(bodyHtml, "Today") Then
                            strHtmlAppend = Me.GetDateHeaderBox(sentDate)
                        Else
                            ' An existing Today header that may be hidden is made visible again
                            ' instead of being duplicated.
                            Me.ShowSameHeader(sentDate)
                        End If
                    ElseIf sentDate.Date.Equals(Date.Today.AddDays(-1).Date) Then
                        If Not Me.IsExistsDateHeaderTodayYesterday(bodyHtml, "Yesterday") Then
                            strHtmlAppend = Me.GetDateHeaderBox(sentDate)
                        End If
                    Else
                        strHtmlAppend = Me.GetDateHeaderBox(sentDate)
                    End If

                    If Not String.IsNullOrEmpty(strHtmlAppend) Then
                        ' Earlier messages get their header inserted at the top; otherwise it is
                        ' appended at the bottom.
                        If isEearlierMessage Then
                            Me.InsertHtml(strHtmlAppend)
                        Else
                            Me.AppendHtml(strHtmlAppend, False, False)
                        End If
                    End If
                End If
            Else
                Me.CheckForTodayBox(bodyHtml)
            End If
        Catch ex As Exception
            Func.LogData("DisplayDateHeader", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a Today header only when the body already has some header but none reading Today; a
    ''' body with no headers is left unchanged.
    ''' </summary>
    Private Sub CheckForTodayBox(ByVal html As String)
        Try
            If Me.IsWebBrowserDisposed Then Return
            Dim strHtmlAppend As String = String.Empty

            If Not Me.IsExistsDateHeader(html) Then Return
            If Me.IsExistsDateHeaderTodayYesterday(html, "Today") Then Return
            strHtmlAppend = Me.GetDateHeaderBox(Now)
            Me.AppendHtml(strHtmlAppend, Nothing, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ShowSameHeader(ByVal dt As DateTime)
        Try
            Dim bodyElm As HtmlElement = Me.GetDocumentBody
            If (bodyElm Is Nothing) Then Return

            Dim sameDateHeaderElm As HtmlElement = Me.ElementByClass(bodyElm, "dashedline")

            If sameDateHeaderElm Is Nothing OrElse sameDateHeaderElm.Style Is Nothing Then
                Return
            End If

            ' The header text is split on carriage return into a day part and a month part; Today
            ' and Yesterday headers have only one part.
            Dim dateTextArr As String() = sameDateHeaderElm.InnerText.Trim().Split(New Char() {Microsoft.VisualBasic.vbCr})
            Dim exstDateShort As Short
            Dim exstMon As String = String.Empty
            Dim exstDateM As DateTime
            Dim exstDateYear As Int16
            Dim exstDate As String
            Dim existStyle As String

            ' Today and Yesterday labels are mapped to a day and a short month derived from the
            ' current date; numbered headers are read from their own text.
            Select Case dateTextArr(0).Trim.ToLower
                Case "today"
                    exstDateShort = Now.Day
                    exstMon = Now.ToString("MMM")
                Case "yesterday"
                    exstDateShort = Date.Today.AddDays(-1).Day
                    exstMon = Date.Today.AddDays(-1).ToString("MMM")
                Case Else
                    ' A failed parse leaves 0, which never equals a day of the month, so no match
                    ' follows.
                    Short.TryParse(dateTextArr(0), exstDateShort)

                    If (dateTextArr.Length > 1) Then
                        exstMon = dateTextArr(1).Trim()
                    End If
            End Select

            exstDateM = dt
            exstDateYear = exstDateM.Day
            exstDate = exstDateM.ToDateHeaderFormat

            existStyle = sameDateHeaderElm.Style
            ' Both the day number and the month text must match dt before a hidden header is shown
            ' again.
            If (exstDateShort = exstDateYear AndAlso exstMon = exstDate) Then
                If existStyle.Contains("display:none") OrElse existStyle.Contains("display: none") Then
                    sameDateHeaderElm.Style = "display:block;"
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same matching as ShowSameHeader on the first dashedline element, but hides it when
    ''' it shows dt's day.
    ''' </summary>
    Private Sub RemoveSameHeader(ByVal dt As DateTime, Optional ByVal isForward As Boolean = False)
        Try
            Dim bodyElm As HtmlElement = Me.GetDocumentBody
            If (bodyElm Is Nothing) Then Return

            Dim sameDateHeaderElm As HtmlElement = Me.ElementByClass(bodyElm, "dashedline")

            If sameDateHeaderElm IsNot Nothing Then
                Dim dateTextArr As String() = sameDateHeaderElm.InnerText.Trim().Split(New Char() {Microsoft.VisualBasic.vbCr})
                Dim exstDateShort As Short
                Dim exstMon As String = String.Empty
                Dim exstDateM As DateTime
                Dim exstDateYear As Short
                Dim exstDate As String

                Select Case dateTextArr(0).Trim.ToLower
                    Case "today"
                        ' The "dd" text is converted to Short, so "05" becomes 5 and compares
                        ' numerically with the parsed header day.
                        exstDateShort = Now.ToString("dd")
                        exstMon = Now.ToString("MMM")
                    Case "yesterday"
                        exstDateShort = Date.Today.AddDays(-1).ToString("dd")
                        exstMon = Date.Today.AddDays(-1).ToString("MMM")
                    Case Else
                        Short.TryParse(dateTextArr(0), exstDateShort)

                        If (dateTextArr.Length > 1) Then
                            exstMon = dateTextArr(1).Trim()
                        End If
                End Select

                exstDateM = dt
                exstDateYear = exstDateM.ToString("dd")
                exstDate = exstDateM.ToDateHeaderFormat

                If (exstDateShort = exstDateYear AndAlso exstMon = exstDate) Then
                    sameDateHeaderElm.Style = "display:none;"
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The day difference from today picks the layout: 0 gives Today, 1 gives Yesterday, and
    ''' anything else, including future dates, gives the day number with the ToDateHeaderFormat
    ''' month. The dt attribute holds Actions.FormatDate's text.
    ''' </summary>
    Private Function GetDateHeaderBox(ByVal dt As DateTime) As String
        Dim strHmtlAppend As String
        Dim str_date As String = Actions.FormatDate(dt)
        Dim [date] As Long = DateDiff(DateInterval.Day, dt.Date, Date.Now.Date)

        Select Case [date]
            Case 0
                strHmtlAppend = String.Format("<div class=""dashedline"" dt='{0}'><div class=""todaydateheader""><div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div></div></div><div class='sep'></div>", str_date)
            Case 1
                strHmtlAppend = String.Format("<div class=""dashedline"" dt='{0}'><div class=""dateheader""><div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div></div></div><div class='sep'></div>", str_date)
            Case Else
                strHmtlAppend = String.Format("<div class=""dashedline"" dt='{2}'><div class=""dateheader""><div class=""datebox""><span class=""datefont"">{0}<br></span><span class=""monthfont"">{1}</span></div></div></div><div class='sep'></div>", dt.ToString("dd"), dt.ToDateHeaderFormat(), str_date)
        End Select

        Return strHmtlAppend
    End Function

    ''' <summary>
    ''' Returns True for any numbered header. Otherwise, when needCheckToday is set, it returns True
    ''' for a Today or Yesterday header, since both use the todaydatefont class. An exception yields
    ''' False.
    ''' </summary>
    Private Function IsExistsDateHeader(ByVal content As String, Optional ByVal needCheckToday As Boolean = True) As Boolean
        Try
            If Not Actions.RegexMatch("<span\s*class\s*=\s*[""']?datefont[""']?\s*>", content) Then
                If needCheckToday Then
                    Return Actions.RegexMatch("<span\s*class\s*=\s*[""']?todaydatefont[""']?\s*>", content)
                Else
                    Return False
                End If
            Else
                Return True
            End If
        Catch ex As Exception

        End Try
    End Function

    Public Function IsExistsDateHeader(ByVal content As String, ByVal dt As DateTime) As Boolean
        Try
            ' Matches the numbered header for dt's exact day with flexible whitespace, in the same
            ' layout GetDateHeaderBox produces.
            Return Actions.RegexMatch("<span\s*class\s*=\s*[""']?datefont[""']?\s*>\s*" & dt.ToString("dd") & "\s*<br>\s*</span>\s*<span\s*class\s*=\s*[""']?monthfont[""']?\s*>\s*" & dt.ToDateHeaderFormat & "\s*</span>", content)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Function IsExistsDateHeaderTodayYesterday(ByVal content As String, ByVal dateinput As String) As Boolean
        Try
            ' Today and Yesterday headers share a class and differ only in their label text, so
            ' the label decides the match.
            Return Actions.RegexMatch("<span\s*class\s*=\s*[""']?todaydatefont[""']?\s*>\s*" & dateinput & "</span>", content)
        Catch ex As Exception

        End Try
    End Function

    Private Function GetDocumentBody() As HtmlElement
        Try
            ' The chat body container's ID is "cb_" followed by the chat key; an error yields
            ' Nothing.
            Return Me.webChat.Document.GetElementById(String.Format("cb_{0}", Me.Key))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Function ElementByClass(ByVal ele As HtmlElement, ByVal className As String) As HtmlElement
        Try
            ' Returns the first element in document order whose className equals the given value
            ' exactly; an element carrying extra classes does not match. Nothing is returned when
            ' none matches or on error.
            Return (From matches As HtmlElement In ele.All.Cast(Of HtmlElement)() Where matches.GetAttribute("className") = className).FirstOrDefault
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

End Class
