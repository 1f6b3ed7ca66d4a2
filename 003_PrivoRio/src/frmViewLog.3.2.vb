' Renders chat history into the log viewer's embedded browsers, reading either the local monthly
' log tables through ViewLog or per-user central CSV logs through ViewCentralLog, chosen by
' _isCentralLogTabSelected. History is paged by month: monthCnt 0 is the newest month, and each
' loader walks older months until it finds content (or, when searching, more than 10 hits). It
' then appends a link whose onclick calls back through window.external with the next monthCnt and
' a message id, so the next page carries on from there. LoadStyleSheet and LoadUserListStyleSheet
' inject the CSS, page scripts and window.external objects the pages use. Spinners are shown and
' Application.DoEvents is called so they paint before the synchronous work that follows.
Imports OM
Imports System.Globalization
Imports PrivoRio.Internals

Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder


    ''' <summary>
    ''' Builds the spinner placeholder: a div of class load whose background image is the load_20
    ''' resource, turned into an image source by HtmlHelper.
    ''' </summary>
    Private Function GetLoadHtml() As String
        Dim imgload As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20, "load_20.gif")
        Dim strLoading = String.Format("<div class=""load"" style=""background-image: url('{0}');"" ></div>", imgload)
        Return strLoading
    End Function


    ''' <summary>
    ''' Local-log search view for a date range: one ViewLog accumulates every day from startdate to
    ''' enddate inclusive, then the whole body is replaced at once and the current search hit is
    ''' located and highlighted. When the central tab is selected, ShowCentralLogforSearchDays does
    ''' the work instead. If startdate is after enddate, no day is read and the body gets only the
    ''' empty list and the notify HTML.
    ''' </summary>
    Private Sub ShowLogforSearchDays(ByVal startdate As Date, ByVal enddate As Date, Optional ByVal userid As Integer = 0, Optional ByVal chatroomkey As String = "", Optional ByVal searchMessageID As String = "")
        Try
            If _isCentralLogTabSelected Then
                ShowCentralLogforSearchDays(startdate, enddate, userid, chatroomkey, searchMessageID)
                Exit Sub
            End If
            Dim tmpdate As Date
            Dim tmp1 As New ViewLog(_currentUser.UserId, _currentUser.Name, Me, False)
            ' The spinner replaces the whole body, and DoEvents lets it paint before the blocking
            ' per-day loop below.
            _htmlDocument.body.innerHTML = GetLoadHtml()

            Application.DoEvents()
            tmpdate = startdate
            ' The table name is resolved per day, so a range spanning a month boundary reads each
            ' day from the table CTableName gives for that day; a three-day range runs
            ' AppendLogforDate three times.
            Do While tmpdate <= enddate
                Dim tableName = Modcommon.OMLOGDB.CTableName(tmpdate)
                tmp1.AppendLogforDate(tableName, tmpdate, enddate, userid, True, True, "", chatroomkey, Me.IsFileSearch, Me.IsAnnouncementSearch, False, "", False, False, False, False, False, IsPollOnly, False, "")
                tmpdate = tmpdate.AddDays(1)
            Loop
            ' Overwrites the spinner with the accumulated entries plus the notify HTML in one
            ' assignment.
            _htmlDocument.body.innerHTML = tmp1.GetLogList() & GetNotifyHtml()
            ' A search term already held in SearchMsg wins; the filter textbox is read only when
            ' none is set.
            If String.IsNullOrEmpty(SearchMsg) Then
                AssignSearchText(txtFilterSearch.TBox.Text)
            End If

            FindFilterNext(SearchMsg, _rowindex, searchMessageID)

            ' FindFilterNext runs before this lookup. The row id is "c_" followed by _svalue, and
            ' when that row exists it is scrolled to the top of the view and passed to the page's
            ' selectsearchtext function.
            If webViewLog.Document.GetElementById("c_" & _svalue) IsNot Nothing Then
                webViewLog.Document.GetElementById("c_" & _svalue).ScrollIntoView(True)
                webViewLog.Document.InvokeScript("selectsearchtext", {_svalue})
            End If

            ' The ViewLog is needed only until its HTML has been read, so it is released here.
            If Not IsNothing(tmp1) Then tmp1.Dispose() : tmp1 = Nothing

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Central-log counterpart of the day search: reads the month CSV for the shown user and keeps
    ''' a 24-hour window starting at startDate. The userId and endDate arguments do not drive the
    ''' result. The id becomes the current user's, or Modcommon.UserID(UserKey) when that is
    ''' positive, and the end is recomputed below.
    ''' </summary>
    Private Sub ShowCentralLogforSearchDays(ByVal startDate As DateTime, ByVal endDate As DateTime, Optional ByVal userId As Integer = 0, Optional ByVal chatRoomKey As String = "", Optional ByVal searchMessageID As String = "")
        Dim _logStartDate = startDate
        Dim _logEndDate = endDate
        Dim fName As String = _currentUser.Name
        Try
            userId = _currentUser.UserId
            If Modcommon.UserID(UserKey) > 0 Then
                userId = Modcommon.UserID(UserKey)
                Dim logUser As User.LUser = UserCollection.GetUser(userId)
                ' fName defaults to the current user's name and changes only when UserCollection
                ' knows the chosen id; it is passed on to ConvertFileToList.
                If logUser IsNot Nothing Then fName = logUser.Name
            End If

            ' The window is always one day, whatever endDate was passed. With a startDate at
            ' midnight it covers exactly that calendar day; a time part shifts the 24 hours along
            ' with it.
            _logEndDate = DateAdd(DateInterval.Day, 1, _logStartDate)
            ' The path is CentralRootPath\<userId>\<yyyyMM>.csv, with yyyyMM taken from the start
            ' date using the invariant culture, so the whole month's file is read and the Where
            ' below trims it.
            Dim fPath = IO.Path.Combine(IO.Path.Combine(ViewCentralLog.CentralRootPath, userId), String.Format("{0}.csv", _logStartDate.ToString("yyyyMM", Globalization.CultureInfo.InvariantCulture)))

            _htmlDocument.body.innerHTML = GetLoadHtml()
            Application.DoEvents()

            Dim userViewLogs As List(Of OMDB.DTO.UserViewLog) = ViewCentralLog.ConvertFileToList(fPath, fName, False, _logStartDate, _logEndDate)
            ' A null or empty list skips the filter and goes to ChatLogList unchanged.
            If userViewLogs IsNot Nothing AndAlso userViewLogs.Count > 0 Then
                ' Start is inclusive and end exclusive, so an entry stamped exactly at the next
                ' midnight falls outside this day.
                userViewLogs = userViewLogs.Where(Function(log) log.CreatedDate >= _logStartDate AndAlso log.CreatedDate < _logEndDate).ToList
            End If
            Dim tmpcentrallog As New ViewLog(_currentUser.UserId, _currentUser.Name, Me, False)
            tmpcentrallog.ChatLogList(userViewLogs, False, True, False, False, False, "", False)
            ' Unlike the local path, no notify HTML is appended after the list.
            _htmlDocument.body.innerHTML = tmpcentrallog.GetLogList()
            If String.IsNullOrEmpty(SearchMsg) Then
                AssignSearchText(txtFilterSearch.TBox.Text)
            End If

            FindFilterNext(SearchMsg, _rowindex, searchMessageID)

            If webViewLog.Document.GetElementById("c_" & _svalue) IsNot Nothing Then
                webViewLog.Document.GetElementById("c_" & _svalue).ScrollIntoView(True)
                webViewLog.Document.InvokeScript("selectsearchtext", {_svalue})
            End If

            If Not IsNothing(tmpcentrallog) Then tmpcentrallog.Dispose() : tmpcentrallog = Nothing

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Adds a style element to the head holding the view-log, emoji-menu, font and tooltip CSS
    ''' joined by line breaks, then a script element carrying the view-log JavaScript. The document
    ''' needs a head element, since item(0) and (0) are used unchecked; a failure is logged and the
    ''' remaining setup is skipped. The window.external object is set on webViewLog, not on
    ''' wBrowser, and only when none is set yet, so repeated calls keep the first ChatScript.
    ''' </summary>
    Public Sub LoadStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            Dim htmlDocument2 As mshtml.HTMLDocument = DirectCast(wBrowser.Document.DomDocument, mshtml.HTMLDocument)
            Dim element As mshtml.IHTMLElement = DirectCast(htmlDocument2.getElementsByTagName("head").item(0), mshtml.IHTMLElement)
            Dim st As mshtml.IHTMLStyleElement = DirectCast(htmlDocument2.createElement("style"), mshtml.IHTMLStyleElement)
            st.type = "text/css"
            st.styleSheet.cssText = HtmlHelper.GetViewlogStyles() + vbCrLf + Emojicss.GetEmojiMenuCSS() + vbCrLf + HtmlHelper.GetFontCSS() + vbCrLf + BrowserHelper.GetTooltipCSS()
            element.AppendChild(st)

            Dim link As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim s As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim d As mshtml.IHTMLScriptElement = CType(s.DomElement, mshtml.IHTMLScriptElement)
            d.text = HtmlHelper.GetViewlogJavascript()
            link.AppendChild(s)
            If webViewLog.ObjectForScripting Is Nothing Then webViewLog.ObjectForScripting = ChatScript
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same injection for the user-list browser. createStyleSheet("", 0) adds an empty sheet at the
    ''' front of the document's sheet collection, which is then filled with the user-list and
    ''' emoji-menu CSS, and the user-list script goes into the head. WebFilterText gets a new
    ''' ChatScriptHelper bound to this form only if it has no scripting object yet.
    ''' </summary>
    Public Sub LoadUserListStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            Dim htmlDocument2 As mshtml.IHTMLDocument2 = DirectCast(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2)
            Dim styleSheet6 As mshtml.IHTMLStyleSheet2 = DirectCast(htmlDocument2.createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            styleSheet6.cssText = HtmlHelper.GetViewLogUserListCSS() + vbCrLf + Emojicss.GetEmojiMenuCSS()

            Dim link As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim s As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim d As mshtml.IHTMLScriptElement = CType(s.DomElement, mshtml.IHTMLScriptElement)
            d.text = HtmlHelper.GetViewLogUserListjs()
            link.AppendChild(s)
            If WebFilterText.ObjectForScripting Is Nothing Then WebFilterText.ObjectForScripting = New ChatScriptHelper(Me)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' method used for showing next logs when reached the end of current log and used to show next logs
    ''' </summary>
    ''' <param name="userID">userID of the username which need to show chatlog</param>
    ''' <param name="monthCnt">which month table need to retrieve data for search</param>
    ''' <param name="firstMessageID">lastmessageid of the current month table for showing next/previous log</param>
    ''' <param name="chatRoomKey">go to specific chatroom button is clicked</param>
    ''' <remarks></remarks>
    Private Sub ShowAllCentralLog(userID As Long, monthCnt As Int16, firstMessageID As String, Optional chatRoomKey As String = "")
        ' Works out the calendar month lying monthCnt months before the current one and creates a
        ' ViewCentralLog for it with this form, the user, the chatroom key and the paging values;
        ' the instance is not stored or used afterwards here.
        Try
            Dim _logEndDate As DateTime
            ' Counts back from day 1 of the current month; monthCnt 2 while Now is in month 5
            ' gives day 1 of month 3.
            Dim _logStartDate As DateTime = DateAdd(DateInterval.Month, -1 * monthCnt, New DateTime(Now.Year, Now.Month, 1))
            ' The end is the last day of the same month at 00:00, e.g. day 31 of month 3 in the
            ' example above.
            _logEndDate = _logStartDate.AddMonths(1).AddDays(-1)
            Dim centralLog As ViewCentralLog = New ViewCentralLog(Me, _logStartDate, _logEndDate, userID, False, chatRoomKey, False, False, monthCnt, firstMessageID, True)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' method used for showing next logs when reached the end of current log and used to show next logs
    ''' </summary>
    ''' <param name="userID">userID of the username which need to show chatlog</param>
    ''' <param name="monthCnt">which month table need to retrieve data for search</param>
    ''' <param name="firstMessageID">lastmessageid of the current month table for showing next/previous log</param>
    ''' <param name="chatRoomKey">go to specific chatroom button is clicked</param>
    ''' <remarks></remarks>
    Public Sub ShowLogforAllDays(Optional ByVal userid As Integer = 0, Optional ByVal chatroomkey As String = "", Optional ByVal monthCnt As Int16 = 0, Optional ByVal firstMessageID As String = "")
        ' Routes first: the central tab goes to ShowAllCentralLog, and no search text goes to
        ' ShowLogforAllDaysWithoutSearchValue from the newest month, dropping the passed monthCnt
        ' and firstMessageID. With search text it renders month after month from index monthCnt of
        ' the descending month-table list, adding up SearchMessageCount. It stops once the running
        ' total exceeds 10 in a month that itself had hits, and appends a Load More link for the
        ' next index.
        Try

            If _isCentralLogTabSelected Then
                ShowAllCentralLog(userid, monthCnt, firstMessageID, chatroomkey)
                Exit Sub
            End If

            Dim tmpMessageId As String = String.Empty
            Dim messagedate As Date = Now
            Dim startdate As Date
            Dim enddate As Date
            Dim tmpMessage As ViewLog = Nothing
            Dim frshload As Boolean
            Dim searchCount As Integer
            ' Kept before the loop reassigns firstMessageID, so a follow-up page scrolls back to
            ' the row it was loaded from.
            Dim lastMsgId = firstMessageID
            If Not IsSearchByText() Then
                ShowLogforAllDaysWithoutSearchValue(userid, 0, "", chatroomkey)
                Exit Sub
            End If

            ToggleLoadingLabel(True)
            Dim logList As List(Of OMDB.DTO.TableLog) = Modcommon.OMLOGDB.GetAllMonthTablesDescendingOrder()
            ' A monthCnt past the end returns at once; a monthCnt equal to the count skips the
            ' loop and only scrolls.
            If logList IsNot Nothing AndAlso monthCnt > logList.Count Then Exit Sub
            If logList IsNot Nothing Then

                Do While monthCnt < logList.Count
                    ' frshload marks a first page (monthCnt 0), which ends scrolled to the top
                    ' rather than at the earlier position.
                    If monthCnt = 0 Then frshload = True
                    VisibleLoadMoreLoader(firstMessageID)

                    If logList.Count > 0 Then
                        Dim CurrentDate As String
                        CurrentDate = logList(monthCnt).MonthTableName
                        CurrentDate = CurrentDate.Replace("M", "")
                        ' With every "M" removed, the table name must start with a four-digit year
                        ' and a two-digit month; YYYYMM gives day 1 of that month, and the end
                        ' date below is that month's last day.
                        messagedate = OM.Common.Modcommon.ToDateTime($"{CurrentDate.Substring(0, 4)}-{CurrentDate.Substring(4, 2)}-1")

                        startdate = messagedate
                        enddate = messagedate.AddMonths(1).AddDays(-1)
                        ShowPrevMessageLoader(firstMessageID)
                        ' The previous month's ViewLog is released before the next one replaces
                        ' it, so only one is alive at a time.
                        If Not IsNothing(tmpMessage) Then tmpMessage.Dispose() : tmpMessage = Nothing
                        tmpMessage = ShowLogforDays(startdate, enddate, userid, False, chatroomkey, True, True, 0, "")
                        HideLoadMoreLoader(firstMessageID)
                    End If

                    ' The last table ends the walk with the no-history notice; its hits are never
                    ' added to searchCount, because the adding happens only in this branch.
                    If monthCnt < logList.Count - 1 Then
                        monthCnt += 1
                        searchCount += tmpMessage.SearchMessageCount
                        ' Months with 4, 0 and 8 hits give totals of 4, 4 and 12. On the third
                        ' month, 12 exceeds 10 and that month had 8, so the link carries monthCnt
                        ' 3 and that month's FirstMessageID. A month with no hits never stops the
                        ' walk, even when the total is already above 10.
                        If searchCount > 10 AndAlso tmpMessage.SearchMessageCount > 0 Then
                            firstMessageID = tmpMessage.FirstMessageID
                            InsertLoadMoreLink(userid, monthCnt, firstMessageID, chatroomkey)
                            Exit Do
                        End If
                    Else
                        SearchDisplayNoMessageHistory()
                        Exit Do
                    End If
                Loop
                ' ScrollMessage goes to the incoming id's row and falls back to the top when that
                ' row is absent.
                If frshload Then
                    ScrollToTop()
                Else
                    ScrollMessage(lastMsgId)
                End If
                If Not IsNothing(tmpMessage) Then tmpMessage.Dispose() : tmpMessage = Nothing
            End If

            System.Windows.Forms.Cursor.Current = Cursors.Default
            ToggleLoadingLabel(False)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' method used for showing next logs when reached the end of current log and used to show next logs
    ''' </summary>
    ''' <param name="userID">userID of the username which need to show chatlog</param>
    ''' <param name="monthCnt">which month table need to retrieve data for search</param>
    ''' <param name="firstMessageID">lastmessageid of the current month table for showing next/previous log</param>
    ''' <param name="chatRoomKey">go to specific chatroom button is clicked</param>
    ''' <remarks></remarks>
    Public Sub ShowLogforAllDaysWithoutSearchValue(userID As Long, monthCnt As Int16, firstMessageID As String, Optional chatRoomKey As String = "")
        ' Local-log paging without a search term. Starting at index monthCnt of the descending
        ' month-table list, it renders one month per pass and stops at the first month whose HTML
        ' is non-empty. There it appends a show-previous link carrying the next index and that
        ' month's first message id. Empty months are passed over, reaching the last table stops
        ' without a link, and the central tab routes to ShowAllCentralLog instead.
        Try
            If _isCentralLogTabSelected Then
                ShowAllCentralLog(userID, monthCnt, firstMessageID, chatRoomKey)
                Exit Sub
            End If
            Dim messagedate As Date = Now
            Dim startdate As Date
            Dim enddate As Date
            Dim tmpMessage As ViewLog = Nothing
            Dim frshload As Boolean
            Dim lastMsgId = firstMessageID

            ToggleLoadingLabel(True)
            Dim logList As List(Of OMDB.DTO.TableLog) = Modcommon.OMLOGDB.GetAllMonthTablesDescendingOrder()
            ' Same bounds as the search variant: past the end returns at once, equal to the count
            ' skips the loop.
            If logList IsNot Nothing AndAlso monthCnt > logList.Count Then Exit Sub
            If logList IsNot Nothing Then

                Do While monthCnt < logList.Count

                    If monthCnt = 0 Then frshload = True
                    ShowPrevMessageLoader(firstMessageID)
                    Dim CurrentDate As String
                    CurrentDate = logList(monthCnt).MonthTableName
                    CurrentDate = CurrentDate.Replace("M", "")
                    ' Same parsing as the search variant: year from the first four characters and
                    ' month from the next two once "M" is removed.
                    messagedate = OM.Common.Modcommon.ToDateTime($"{CurrentDate.Substring(0, 4)}-{CurrentDate.Substring(4, 2)}-1")

                    startdate = messagedate
                    enddate = messagedate.AddMonths(1).AddDays(-1)
                    ShowPrevMessageLoader(firstMessageID)
                    tmpMessage = ShowLogforDays(startdate, enddate, userID, False, chatRoomKey, True, False, 0, "")
                    HidePrevMessageLoader(firstMessageID)

                    If monthCnt < logList.Count - 1 Then
                        monthCnt += 1
                        ' If indexes 0 and 1 render nothing and index 2 has entries, monthCnt is 3
                        ' after the increment, so the link asks for index 3 next.
                        If tmpMessage.GetLogList().Length > 0 Then
                            firstMessageID = tmpMessage.FirstMessageID
                            DisplayShowPreviousMessageLink(userID, monthCnt, firstMessageID, chatRoomKey)
                            Exit Do
                        End If
                    Else
                        ' The last table stops without a link, whether or not it had entries.
                        Exit Do
                    End If

                Loop
                If frshload Then
                    ScrollToTop()
                Else
                    ScrollMessage(lastMsgId)
                End If
                If Not IsNothing(tmpMessage) Then tmpMessage.Dispose() : tmpMessage = Nothing
            End If

            System.Windows.Forms.Cursor.Current = Cursors.Default
            ToggleLoadingLabel(False)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' method used for showing next logs when reached the end of current log and used to show next logs
    ''' </summary>
    ''' <param name="userID">userID of the username which need to show chatlog</param>
    ''' <param name="monthCnt">which month table need to retrieve data for search</param>
    ''' <param name="firstMessageID">lastmessageid of the current month table for showing next/previous log</param>
    ''' <param name="chatRoomKey">go to specific chatroom button is clicked</param>
    ''' <remarks></remarks>
    Public Sub ThreadShowCentralLogforAllDaysWithoutSearchValue(logs As List(Of OMDB.DTO.UserViewLog), userID As Long, monthCnt As Int16, firstMessageID As String, Optional chatRoomKey As String = "", Optional reminaingFilesCount As Int16 = 0)

        ' For callers on another thread: BeginInvoke queues
        ' ShowCentralLogforAllDaysWithoutSearchValue on the form's thread and returns at once, so
        ' the controls are touched only from their owning thread. Exceptions raised while the
        ' queued delegate runs are not caught by this Try; they reach the inner method's own
        ' handler.
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 ShowCentralLogforAllDaysWithoutSearchValue(logs, userID, monthCnt, firstMessageID, chatRoomKey, reminaingFilesCount)
                                             End Sub))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' method used for showing next logs when reached the end of current log and used to show next logs
    ''' </summary>
    ''' <param name="userID">userID of the username which need to show chatlog</param>
    ''' <param name="monthCnt">which month table need to retrieve data for search</param>
    ''' <param name="firstMessageID">lastmessageid of the current month table for showing next/previous log</param>
    ''' <param name="chatRoomKey">go to specific chatroom button is clicked</param>
    ''' <remarks></remarks>
    Public Sub ShowCentralLogforAllDaysWithoutSearchValue(logs As List(Of OMDB.DTO.UserViewLog), userID As Long, monthCnt As Int16, firstMessageID As String, Optional chatRoomKey As String = "", Optional reminaingFilesCount As Int16 = 0)

        ' Renders one month of central log entries in the non-search view, or hands everything to
        ' ShowCentralLogforAllDays when a search term is active. A monthCnt of 0 clears the body
        ' first, and each call appends the month's HTML. It then either adds a show-previous link
        ' for monthCnt + 1, moves to the next month when this one rendered nothing, or shows the
        ' no-history notice when reminaingFilesCount is 0.
        Try
            If IsSearchByText() Then
                ShowCentralLogforAllDays(logs, userID, monthCnt, firstMessageID, chatRoomKey, reminaingFilesCount)
                Exit Sub
            End If
            Dim lastMsgId = firstMessageID
            Dim frshload As Boolean
            Dim userName As String = _currentUser.Name
            ' 0 means the current user; the display name stays the current user's when the id is
            ' not found in UserCollection.
            If userID = 0 Then userID = _currentUser.UserId
            If userID > 0 Then
                Dim foundUser As User.LUser = UserCollection.GetUser(userID)
                If foundUser IsNot Nothing Then userName = foundUser.Name
            End If

            ' Same month window as ShowAllCentralLog; monthCnt 1 gives day 1 through the last day
            ' of the previous calendar month, and ApplyFilterInServerLog receives these bounds
            ' with the user.
            Dim _logStartDate As DateTime = DateAdd(DateInterval.Month, -1 * monthCnt, New DateTime(Now.Year, Now.Month, 1))
            Dim _logEndDate As DateTime = _logStartDate.AddMonths(1).AddDays(-1)
            logs = ApplyFilterInServerLog(logs, _logStartDate, _logEndDate, userID, userName)


            Dim logViewer As New ViewLog(userID, userName, Me, True)
            ToggleLoadingLabel(True)

            ' A first page starts from an empty body so older months are appended below it.
            If monthCnt = 0 Then
                frshload = True
                _htmlDocument.body.innerHTML = String.Empty
            End If
            ShowPrevMessageLoader(firstMessageID)
            ShowPrevMessageLoader(firstMessageID)
            Dim showLinksOnly As Boolean = False
            ' Links-only output applies only when both IsLinkOnly and IsFileSearch are set.
            If IsLinkOnly AndAlso IsFileSearch Then showLinksOnly = True
            logViewer.ChatLogList(logs, False, True, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, showLinksOnly)
            AppendHtmlToHtmlDocument(logViewer.GetLogList())
            HidePrevMessageLoader(firstMessageID)
            ' The first message id and the next month index are taken before the branch, so both
            ' the link and the fallback call continue from this month.
            firstMessageID = logViewer.FirstMessageID
            monthCnt += 1
            If reminaingFilesCount > 0 Then
                If logViewer.GetLogList.Length > 0 Then
                    DisplayShowPreviousMessageLink(userID, monthCnt, firstMessageID, chatRoomKey)
                Else
                    ' An empty month moves straight on; while the central tab is selected, this
                    ' call reaches ShowAllCentralLog again with the incremented monthCnt, and this
                    ' method returns without scrolling.
                    ShowLogforAllDaysWithoutSearchValue(userID, monthCnt, firstMessageID, chatRoomKey)
                    Exit Sub
                End If
            Else
                DisplayNoMessageHistory()
            End If
            If frshload Then
                ScrollToTop()
            Else
                ScrollMessage(lastMsgId)
            End If
            If Not IsNothing(logViewer) Then logViewer.Dispose() : logViewer = Nothing
            System.Windows.Forms.Cursor.Current = Cursors.Default
            ToggleLoadingLabel(False)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Search variant for central logs. Each call covers day 1 of the month monthCnt months back up
    ''' to today, orders entries by CreatedDateOnly, filters them and renders the search list into
    ''' WebFilterText. It adds this batch's hits to the _searchMessageCount field, which a monthCnt
    ''' of 0 resets. With files remaining, it either appends Load More once the total exceeds 10 in
    ''' a batch that had hits, or continues through ShowLogforAllDays with monthCnt + 1; with none
    ''' left, it shows both no-history notices.
    ''' </summary>
    Public Sub ShowCentralLogforAllDays(logs As List(Of OMDB.DTO.UserViewLog), userID As Long, monthCnt As Int16, firstMessageID As String, Optional chatRoomKey As String = "", Optional reminaingFilesCount As Int16 = 0)

        Try
            Dim lastMsgId = firstMessageID
            Dim frshload As Boolean
            Dim userName As String = _currentUser.Name
            If userID = 0 Then userID = _currentUser.UserId
            If userID > 0 Then
                Dim foundUser As User.LUser = UserCollection.GetUser(userID)
                If foundUser IsNot Nothing Then userName = foundUser.Name
            End If

            Dim _logStartDate As DateTime = DateAdd(DateInterval.Month, -1 * monthCnt, New DateTime(Now.Year, Now.Month, 1))
            ' Unlike the non-search view, the window ends at today's date, so each higher monthCnt
            ' reaches further back without dropping the newer months.
            Dim _logEndDate As DateTime = Now.Date
            ' Entries are ordered by CreatedDateOnly before the filter runs; logs(0) below, used
            ' as the paging id, is read from the filtered list.
            logs = (From log In logs Order By log.CreatedDateOnly).ToList
            logs = ApplyFilterInServerLog(logs, _logStartDate, _logEndDate, userID, userName)


            Dim logViewer As New ViewLog(userID, userName, Me, True)
            ToggleLoadingLabel(True)

            If monthCnt = 0 Then
                _searchMessageCount = 0
                frshload = True
            End If
            VisibleLoadMoreLoader(firstMessageID)
            ShowPrevMessageLoader(lastMsgId)
            Dim showLinksOnly As Boolean = False
            If IsLinkOnly AndAlso IsFileSearch Then showLinksOnly = True
            logViewer.ChatLogList(logs, True, True, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, showLinksOnly)
            AppendHtml(logViewer.GetSearchLogList)
            HideLoadMoreLoader(firstMessageID)
            ' When the filtered list is empty, firstMessageID keeps its incoming value.
            If logs IsNot Nothing AndAlso logs.Count > 0 Then firstMessageID = logs(0).MessageID
            monthCnt += 1
            _searchMessageCount += logViewer.SearchMessageCount
            If reminaingFilesCount > 0 Then
                ' A first call with 6 hits leaves the total at 6, so it continues with monthCnt 1.
                ' If that batch has 7 hits, the total is 13, above 10 with hits in this batch, so
                ' Load More is appended for monthCnt 2. The total lives in a field because each
                ' batch arrives in a separate call.
                If _searchMessageCount > 10 AndAlso logViewer.SearchMessageCount > 0 Then
                    InsertLoadMoreLink(userID, monthCnt, firstMessageID, chatRoomKey)
                    ' OpenFirstMessage runs only when the main body is Nothing or exactly equals
                    ' the GetNoMessageHistory markup.
                    If _htmlDocument.body.innerHTML Is Nothing OrElse _htmlDocument.body.innerHTML = GetNoMessageHistory() Then
                        OpenFirstMessage()
                    End If
                Else
                    If Not IsNothing(logViewer) Then logViewer.Dispose() : logViewer = Nothing
                    ' The ViewLog is released before the call because Exit Sub skips the release
                    ' at the end.
                    ShowLogforAllDays(userID, chatRoomKey, monthCnt, firstMessageID)
                    Exit Sub
                End If

            Else
                DisplayNoMessageHistory()
                SearchDisplayNoMessageHistory()
            End If
            ' Scrolling is skipped while a search term is set.
            If String.IsNullOrEmpty(SearchMsg) Then
                If frshload Then
                    ScrollToTop()
                Else
                    ScrollMessage(lastMsgId)
                End If
            End If
            If Not IsNothing(logViewer) Then logViewer.Dispose() : logViewer = Nothing
            System.Windows.Forms.Cursor.Current = Cursors.Default
            ToggleLoadingLabel(False)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends to the WebFilterText body, where search results and the Load More link go. Assigning
    ''' InnerHtml re-parses the whole body, so element references taken earlier no longer point into
    ''' the page.
    ''' </summary>
    Public Sub AppendHtml(ByVal msg As String)
        Try
            With WebFilterText.Document
                .Body.InnerHtml &= msg
            End With
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prepends to the main body, then re-runs EllipsizeText over the rebuilt content.
    ''' </summary>
    Public Sub InsertHtml(ByVal msg As String)
        Try
            _htmlDocument.body.innerHTML = msg & _htmlDocument.body.innerHTML
            EllipsizeText()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends to the main body. As with AppendHtml, the whole body is re-parsed, then
    ''' EllipsizeText runs again.
    ''' </summary>
    Public Sub AppendHtmlToHtmlDocument(ByVal msg As String)
        Try
            _htmlDocument.body.innerHTML &= msg
            EllipsizeText()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ScrollToTop()
        Try
            ' Scrolling is skipped unless a document with a non-empty body exists.
            If webViewLog.Document IsNot Nothing AndAlso webViewLog.Document.Body IsNot Nothing AndAlso webViewLog.Document.Body.All.Count > 0 Then
                webViewLog.Document.Window.ScrollTo(0, 0)
                webViewLog.Document.Focus()
            End If
        Catch ex As Exception
            Common.Func.LogData("ScrollToTop", ex)
        End Try
    End Sub

    Public Sub ScrollToElement(elem As HtmlElement)
        Try
            If webViewLog.Document IsNot Nothing AndAlso webViewLog.Document.Body IsNot Nothing AndAlso webViewLog.Document.Body.All.Count > 0 Then
                ' False aligns the element with the bottom of the visible area.
                elem.ScrollIntoView(False)
            End If
        Catch ex As Exception
            Common.Func.LogData("ScrollToElement", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Places the element's top 100 pixels below the top of the view, with increaseHeight shrinking
    ''' that gap; OffsetRectangle.Y 500 and increaseHeight 20 scroll to 420. OffsetRectangle is
    ''' measured from the offset parent, so this matches page position only when that parent is the
    ''' body.
    ''' </summary>
    Public Sub ScrollToElement(elem As HtmlElement, increaseHeight As Int16)
        Try
            If webViewLog.Document IsNot Nothing AndAlso webViewLog.Document.Body IsNot Nothing AndAlso webViewLog.Document.Body.All.Count > 0 Then
                webViewLog.Document.Window.ScrollTo(0, elem.OffsetRectangle.Y - 100 + increaseHeight)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ScrollMessage(lastID As String)
        Try
            Dim msgid As String = lastID
            ' Looks up the row c_<lastID>; when no such row is rendered, the view goes to the top
            ' instead.
            Dim element As HtmlElement = webViewLog.Document.GetElementById($"c_{msgid}")
            If element IsNot Nothing Then
                ScrollToElement(element)
            Else
                ScrollToTop()
            End If
        Catch ex As Exception
            Common.Func.LogData("ScrollMessage", ex)
        End Try
    End Sub

#Region " Load-More-Link (First Implementation "

    ''' <summary>
    ''' Appends the show-previous block with id prevmsg_&lt;lastMessageID&gt;, the same id the two
    ''' loader helpers build, so its spinner image can be toggled. The click calls
    ''' ShowMoreViewDayLog when CanAutoLoad is true and ShowMoreViewLog otherwise. userID 7,
    ''' monthCnt 3, id abc and key r1 produce window.external.ShowMoreViewLog("7", 3,"abc","r1").
    ''' </summary>
    Private Sub DisplayShowPreviousMessageLink(userID As Long, monthCnt As Int16, lastMessageID As String, chatroomkey As String)
        Try
            Dim imgHtml As String
            Dim imgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.more2_18, "more2_18.png")
            Dim imgloadPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.dots_loading, "dots_loading.gif")

            Dim javascriptfunc As String
            If CanAutoLoad() Then
                javascriptfunc = "window.external.ShowMoreViewDayLog(""" & userID & """, " & monthCnt & ",""" & lastMessageID & """,""" & chatroomkey & """)"
            Else
                javascriptfunc = "window.external.ShowMoreViewLog(""" & userID & """, " & monthCnt & ",""" & lastMessageID & """,""" & chatroomkey & """)"
            End If
            ' The onclick value sits inside single quotes while the script arguments use double
            ' quotes, so both quotings coexist in the markup; the tooltip text goes through
            ' ChangeLanguageForText.
            imgHtml = $"<div id='prevmsg_{lastMessageID}' class='previous_message'><img class='load' src=""{imgloadPath}""></img><img class='info' id='prevmsgclick' onclick='{javascriptfunc}' src=""{imgPath}"" title='{Modcommon.ChangeLanguageForText("Show Previous Messages")}' style='display:inline;' /></div><div class='sep'></div>"
            AppendHtmlToHtmlDocument(imgHtml)
        Catch ex As Exception
            Common.Func.LogData("DisplayShowPreviousMessageLink", ex)
        End Try
    End Sub

    Private Sub ShowPrevMessageLoader(lastMessageId As String)
        Dim id As String = $"prevmsg_{lastMessageId}"
        ' Passes an empty first argument, the block id and 0 to the page's showprevmsgloader.
        ' DoEvents lets the change paint before the caller's blocking work. With no Try here, a
        ' failure goes to the caller's handler.
        webViewLog.Document.InvokeScript("showprevmsgloader", {"", id, 0})
        Application.DoEvents()
    End Sub

    Private Sub HidePrevMessageLoader(lastMessageId As String)
        Dim id As String = $"prevmsg_{lastMessageId}"
        ' Same arguments for hideprevmsgloader, again followed by DoEvents so the change paints at
        ' once.
        webViewLog.Document.InvokeScript("hideprevmsgloader", {"", id, 0})
        Application.DoEvents()
    End Sub
#End Region


#Region " Load-More-Button "
    ''' <summary>
    ''' Appends a Load More block with id loadmore_&lt;lastMessageID&gt; to WebFilterText. Clicking
    ''' its text calls window.external.LoadMoreSearchLog with the user id as a string, monthCnt as a
    ''' number, then the message id and chatroom key, quoted like the show-previous link.
    ''' </summary>
    Private Sub InsertLoadMoreLink(userID As Long, monthCnt As Int16, lastMessageID As String, chatroomkey As String)
        Try
            Dim message As String
            Dim imgload As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20, "load_20.gif")
            Dim searchoption As String = "window.external.LoadMoreSearchLog(""" & userID & """, " & monthCnt & ",""" & lastMessageID & """,""" & chatroomkey & """)"
            message = "<div id='loadmore_" & lastMessageID & "' class='load-more' ><img class='load' src=""" & imgload & """></img><span class='info' onclick='" & searchoption & "'>Load More</span></div>"
            AppendHtml(message)
        Catch ex As Exception
            Common.Func.LogData("DisplayShowPreviousMessageLink", ex)
        End Try

    End Sub
#End Region
End Class
