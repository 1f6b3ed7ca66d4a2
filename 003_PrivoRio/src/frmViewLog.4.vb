' Renders chat log history into two embedded browser controls on the log viewer form, taking it
' either from local month tables through OMLOGDB or from central CSV log files when
' _isCentralLogTabSelected is set. Day-range views build one ViewLog and replace the whole body of
' _htmlDocument. "All days" views page backwards a month at a time and stop once a month produces
' output. They then append a link whose window.external callback comes back with the next month
' count and a message id. Search results go into WebFilterText, plain history into _htmlDocument,
' and loader indicators are switched through page scripts followed by Application.DoEvents so they
' paint before blocking work.
Imports mshtml
Imports OM.User.UserInfo
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports System.Web
Imports OM.Common
Imports System.Windows.Forms
Imports OM.Plugin
Partial Public Class frmViewLog : Inherits frmBorder 

#Region "Events"





#End Region

#Region "Functions"



    ''' <summary>
    ''' Builds a placeholder div that shows the loading image as a CSS background. The image is
    ''' embedded into a source path by HtmlHelper, and GetResourceImage and GetTemplateValue choose
    ''' which of the two variants is used.
    ''' </summary>
    Private Function GetLoadHtml() As String
        Dim src = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"))
        Return String.Format("<div class=""load"" style=""background-image: url('{0}');"" ></div>", src)
    End Function

    ''' <summary>
    ''' Renders every calendar day from startdate to enddate inclusive into a single ViewLog, then
    ''' replaces the log body with the result. If startdate is after enddate the loop never runs,
    ''' and the body gets only the empty list plus the notify HTML.
    ''' </summary>
    Private Sub ShowLogforSearchDays(ByVal startdate As DateTime, ByVal enddate As DateTime, Optional ByVal userid As Integer = 0, Optional ByVal chatroomkey As String = "", Optional ByVal searchMessageID As String = "")
        Try
            ' The central tab is served from CSV files by a separate routine, so none of the local
            ' table logic below applies to it.
            If _isCentralLogTabSelected Then
                ShowCentralLogforSearchDays(startdate, enddate, userid, chatroomkey, searchMessageID)
                Return
            End If

            Dim tableName As String
            Dim [cdate] As DateTime
            Dim vl As New ViewLog(_currentUser.UserId, _currentUser.Name, Me, False)

            ' The placeholder is set and DoEvents is pumped so it is visible before the per-day
            ' database loop blocks the UI thread.
            _htmlDocument.body.innerHTML = GetLoadHtml()
            Application.DoEvents()

            [cdate] = startdate
            ' [cdate] keeps the time of day from startdate. For example, a start at 10:00 on day 1
            ' and an end at 09:00 on day 3 renders days 1 and 2 only, because day 3 at 10:00 is
            ' later than 09:00.
            While [cdate] <= enddate
                ' Each day gets its table name from OMLOGDB.CTableName, and every day appends into
                ' the same vl, so the output accumulates in date order.
                tableName = OMLOGDB.CTableName([cdate])
                vl.AppendLogforDate(tableName, [cdate], enddate, userid,
                                    True, True, "", chatroomkey, IsFileSearch, IsAnnouncementSearch, False, "", False, False, False, False, False, IsPollOnly, False, "")
                [cdate] = [cdate].AddDays(1)
            End While
            ' This assignment replaces the loading placeholder with the accumulated list and the
            ' notify HTML in a single write.
            _htmlDocument.body.innerHTML = vl.GetLogList() & GetNotifyHtml()
            ' When no search message is stored yet, the current filter box text is used, so
            ' FindFilterNext runs against what the user typed.
            If String.IsNullOrEmpty(SearchMsg) Then
                AssignSearchText(txtFilterSearch.TBox.Text)
            End If
            FindFilterNext(SearchMsg, _rowindex, searchMessageID)

            ' Rows are addressed by the id "c_" plus _svalue. When that element exists it is
            ' scrolled to the top, and the page's selectsearchtext script highlights the match.
            Dim htmlElement = webViewLog.Document.GetElementById("c_" & _svalue)
            If htmlElement IsNot Nothing Then
                htmlElement.ScrollIntoView(True)
                webViewLog.Document.InvokeScript("selectsearchtext", New String() {_svalue})
            End If

            If vl IsNot Nothing Then
                vl.Dispose()
                vl = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Central-log counterpart of the day search. It reads the month CSV file for the chosen user
    ''' and keeps one day starting at startDate. The userId argument is replaced by the current
    ''' user, or by Modcommon.UserID(UserKey) when that is positive.
    ''' </summary>
    Private Sub ShowCentralLogforSearchDays(ByVal startDate As DateTime, ByVal endDate As DateTime, Optional ByVal userId As Integer = 0, Optional ByVal chatRoomKey As String = "", Optional ByVal searchMessageID As String = "")
        Dim username As String = _currentUser.Name
        Try

            userId = _currentUser.UserId
            ' The selected user's name is used only when UserCollection finds the user; otherwise
            ' the current user's name is kept for the file conversion.
            If Modcommon.UserID(UserKey) > 0 Then
                userId = Modcommon.UserID(UserKey)
                Dim selectUser = UserCollection.GetUser(userId)
                If selectUser IsNot Nothing Then
                    username = selectUser.Name
                End If
            End If

            ' The caller's endDate is discarded, so the window is always startDate plus one day,
            ' whatever range was requested.
            endDate = DateAdd(DateInterval.Day, 1, startDate)
            ' The path is CentralRootPath, then a folder named by the user id, then a file named
            ' by the year and month of startDate in yyyyMM form with the invariant culture. Any
            ' day in the range therefore maps to that month's file.
            Dim logFilePath = System.IO.Path.Combine(System.IO.Path.Combine(ViewCentralLog.CentralRootPath, userId), $"{startDate.ToString("yyyyMM", System.Globalization.CultureInfo.InvariantCulture)}.csv")

            _htmlDocument.body.innerHTML = GetLoadHtml()
            Application.DoEvents()

            Dim logs = ViewCentralLog.ConvertFileToList(logFilePath, username, False, startDate, endDate)
            If logs IsNot Nothing AndAlso logs.Count > 0 Then
                ' Message-type filter: an empty MsgType keeps everything, and the file type keeps
                ' entries whose text starts with "File:". Any other value needs an exact MsgType
                ' match. A null or empty list skips filtering and is passed on as is.
                logs = logs.Where(Function(log)
                                      If Not String.IsNullOrEmpty(MsgType) Then
                                          If MsgType = enuViewLogMessageType.file.ToString() Then
                                              Return log.MsgText IsNot Nothing AndAlso log.MsgText.StartsWith("File:")
                                          Else
                                              Return log.MsgType = MsgType
                                          End If
                                      Else
                                          Return True
                                      End If
                                  End Function).ToList()
            End If

            Dim vl As New ViewLog(_currentUser.UserId, _currentUser.Name, Me, False)
            vl.ChatLogList(logs, False, True, False, False, False, "", False)

            ' Unlike the local path, no notify HTML is appended after the central list.
            _htmlDocument.body.innerHTML = vl.GetLogList()

            If String.IsNullOrEmpty(SearchMsg) Then
                AssignSearchText(txtFilterSearch.TBox.Text)
            End If
            FindFilterNext(SearchMsg, _rowindex, searchMessageID)

            Dim htmlElement = webViewLog.Document.GetElementById("c_" & _svalue)
            If htmlElement IsNot Nothing Then
                htmlElement.ScrollIntoView(True)
                webViewLog.Document.InvokeScript("selectsearchtext", New String() {_svalue})
            End If

            If vl IsNot Nothing Then
                vl.Dispose()
                vl = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Style Sheet"

    ''' <summary>
    ''' Injects the log CSS and the page scripts into the head of the given browser's document. The
    ''' head must already exist, because item(0) and index 0 are read without a check.
    ''' </summary>
    Public Sub LoadStyleSheet(wBrowser As WebBrowser)
        Try

            Dim htmlDoc As mshtml.HTMLDocument = wBrowser.Document.DomDocument
            ' head is held as Object, so AppendChild below is resolved late-bound on the mshtml
            ' element.
            Dim head As Object = DirectCast(htmlDoc.getElementsByTagName("head").item(0), IHTMLElement)
            Dim styleElement As mshtml.IHTMLStyleElement = htmlDoc.createElement("style")
            styleElement.type = "text/css"
            styleElement.styleSheet.cssText = GetViewLogSheetCss()

            head.AppendChild(styleElement)
            ' A reference to the injected style element is kept in _logStyleElement so the form
            ' can reach it after loading.
            Me._logStyleElement = styleElement

            Dim headElement As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptElement As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim scriptObject As IHTMLScriptElement = scriptElement.DomElement
            ' Several script sources are joined with new lines into one script element. Functions
            ' called later through InvokeScript must be defined in the page for those calls to
            ' work.
            scriptObject.text = HtmlHelper.GetViewlogJavascript() & vbNewLine & Modcommon.ICHAT_TABS.GetTopLoadImageJS() & vbNewLine & Modcommon.ICHAT_DESIGN.GetJS(True) & vbNewLine & BrowserHelper.GetVotePollJS()
            headElement.AppendChild(scriptElement)

            ' ObjectForScripting is what page script reaches as window.external. The "Show
            ' Previous Messages" links call ShowMoreViewLog or ShowMoreViewDayLog through it, and
            ' it is assigned only once.
            If webViewLog.ObjectForScripting Is Nothing Then
                webViewLog.ObjectForScripting = ChatScript
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Filter-list counterpart of LoadStyleSheet. It adds a new style sheet at index 0 through
    ''' createStyleSheet, keeps it in _filterStyleSheet, and injects the user-list and slim scroll
    ''' bar scripts.
    ''' </summary>
    Public Sub LoadUserListStyleSheet(wBrowser As WebBrowser)
        Try
            Dim htmlDoc As mshtml.IHTMLDocument2 = wBrowser.Document.DomDocument
            Dim stylesheet As mshtml.IHTMLStyleSheet

            stylesheet = htmlDoc.createStyleSheet("", 0)
            stylesheet.cssText = GetFilterListSheetCss()
            Me._filterStyleSheet = stylesheet

            Dim headElement As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptElement As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim scriptObject As IHTMLScriptElement = scriptElement.DomElement
            scriptObject.text = HtmlHelper.GetViewLogUserListjs() & vbCrLf & HtmlHelper.GetLightDocumentSlimScrollBarJS()
            headElement.AppendChild(scriptElement)

            ' The "Load More" links built by InsertLoadMoreLink live in this browser, so their
            ' window.external.LoadMoreSearchLog calls resolve to this ChatScriptHelper.
            If WebFilterText.ObjectForScripting Is Nothing Then
                WebFilterText.ObjectForScripting = New ChatScriptHelper(Me)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Message Display"
    ''' <summary>
    ''' Computes one calendar month counted back from the current month and hands it to a new
    ''' ViewCentralLog. The instance is not stored, so any effect comes from its constructor.
    ''' </summary>
    Private Sub ShowAllCentralLog(ByVal userID As Long, ByVal monthCnt As Int16, ByVal firstMessageID As String, Optional chatRoomKey As String = "")
        Try

            ' toDate is the first day of the month monthCnt months back, and fromDate is that
            ' month's last day. For example, monthCnt 0 covers the current month from day 1 to its
            ' last day, and 2 covers the month two months earlier.
            Dim toDate As Date = DateAdd(DateInterval.Month, -1 * monthCnt, New DateTime(Now.Year, Now.Month, 1))
            Dim fromDate = toDate.AddMonths(1).AddDays(-1)
            Dim showForAllDays As New ViewCentralLog(Me, toDate, fromDate,
                                                     userID, False, chatRoomKey,
                                                     False, False, monthCnt, firstMessageID, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Local search paging. It walks month tables newest first from index monthCnt and renders each
    ''' month through ShowLogforDays. It stops once enough hits have been shown, or at the oldest
    ''' table. Without search text it restarts the non-search paging at month 0 and ignores monthCnt
    ''' and firstMessageID.
    ''' </summary>
    Public Sub ShowLogforAllDays(Optional ByVal userid As Integer = 0, Optional ByVal chatroomkey As String = "", Optional ByVal monthCnt As Int16 = 0, Optional ByVal firstMessageID As String = "")
        Try
            If _isCentralLogTabSelected Then
                ShowAllCentralLog(userid, monthCnt, firstMessageID, chatroomkey)
                Return
            End If

            Dim username As String = String.Empty
            Dim logsall As List(Of OM.OMDB.DTO.TableLog)
            Dim tabelCreateDate As DateTime = Now
            Dim fromDate As DateTime
            Dim toDate As DateTime
            Dim logFrom As String
            Dim isScroolTop As Boolean
            Dim vl As ViewLog
            Dim totalcount As Integer
            Dim lastMessageId As String = firstMessageID

            If Not IsSearchByText() Then
                ShowLogforAllDaysWithoutSearchValue(userid, 0, String.Empty, chatroomkey)
                Return
            End If
            ToggleLoadingLabel(True)

            logsall = OMLOGDB.GetAllMonthTablesDescendingOrder()
            If logsall IsNot Nothing Then
                ' A monthCnt beyond the table count means nothing is left to page. When monthCnt
                ' equals the count, the loop is skipped and only the scroll step runs.
                If monthCnt > logsall.Count Then
                    Return
                End If

                ' isScroolTop becomes true only on the first page, so later pages keep the
                ' position of the previously shown message.
                While monthCnt < logsall.Count
                    If monthCnt = 0 Then
                        isScroolTop = True
                    End If

                    VisibleLoadMoreLoader(firstMessageID)

                    If logsall.Count > 0 Then
                        ' After removing "M", the table name must begin with four year digits
                        ' followed by two month digits. These build the first day of that month,
                        ' and toDate is the last day of the same month.
                        logFrom = logsall(monthCnt).MonthTableName.Replace("M", "")
                        tabelCreateDate = ToDateTime(String.Format("{0}-{1}-1", logFrom.Substring(0, 4), logFrom.Substring(4, 2)))
                        fromDate = tabelCreateDate
                        toDate = tabelCreateDate.AddMonths(1).AddDays(-1)

                        ShowPrevMessageLoader(firstMessageID)
                        ' The previous month's ViewLog is disposed before the next one replaces
                        ' it, so only one is alive at a time.
                        If vl IsNot Nothing Then
                            vl.Dispose()
                        End If
                        vl = ShowLogforDays(fromDate, toDate, userid, False, chatroomkey, True, True, 0, "")

                        HideLoadMoreLoader(firstMessageID)
                    End If

                    ' The oldest table has been reached, so the no-history marker is shown instead
                    ' of a further link.
                    If monthCnt >= logsall.Count - 1 Then
                        SearchDisplayNoMessageHistory()
                        Exit While
                    Else
                        monthCnt = monthCnt + 1
                        ' Hits add up across months. For example, month hits of 4, 0 and 8 give
                        ' totals of 4, 4 and then 12. On that third month the total exceeds 10 and
                        ' the month has hits, so a Load More link carrying the next month index is
                        ' inserted.
                        totalcount = totalcount + vl.SearchMessageCount

                        If totalcount > 10 AndAlso vl.SearchMessageCount > 0 Then
                            ' The first message id of this batch becomes the suffix of the new
                            ' link's id and is passed back on the next call.
                            firstMessageID = vl.FirstMessageID
                            InsertLoadMoreLink(userid, monthCnt, firstMessageID, chatroomkey)
                            Exit While
                        End If
                    End If
                End While

                ' The first page scrolls to the top; later pages scroll back to the message that
                ' led the previous batch.
                If isScroolTop Then
                    ScrollToTop()
                Else
                    ScrollMessage(lastMessageId)
                End If
                If vl IsNot Nothing Then
                    vl.Dispose()
                    vl = Nothing
                End If
            End If

            Cursor.Current = Cursors.Default
            ToggleLoadingLabel(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <param name="firstMessageID">Last display message id in screen</param>
    Public Sub ShowLogforAllDaysWithoutSearchValue(ByVal userID As Long, ByVal monthCnt As Int16, ByVal firstMessageID As String, Optional chatRoomKey As String = "")
        ' Local non-search paging. Same month walk as ShowLogforAllDays, but it stops at the first
        ' month whose rendered list is non-empty and appends a "Show Previous Messages" link. On
        ' the oldest table it simply stops, with no link and no marker.
        Try
            If _isCentralLogTabSelected Then
                ShowAllCentralLog(userID, monthCnt, firstMessageID, chatRoomKey)
                Return
            End If

            Dim logsAll As List(Of TableLog)
            Dim tabelCreateDate As DateTime = Now
            Dim fromDate As DateTime
            Dim toDate As DateTime
            Dim logFrom As String
            Dim isScroolTop As Boolean
            Dim vl As ViewLog
            Dim lastMessageId As String = firstMessageID

            ToggleLoadingLabel(True)

            logsAll = OMLOGDB.GetAllMonthTablesDescendingOrder()
            If logsAll IsNot Nothing Then
                ' A monthCnt past the end returns at once; a monthCnt equal to the count skips the
                ' loop.
                If monthCnt > logsAll.Count Then
                    Return
                End If

                While monthCnt < logsAll.Count
                    If monthCnt = 0 Then
                        isScroolTop = True
                    End If

                    ShowPrevMessageLoader(firstMessageID)

                    Dim mTableLog = logsAll(monthCnt)
                    ' Table names are parsed exactly as in the search path: year and month digits
                    ' after removing "M", then the first to last day of that month.
                    logFrom = mTableLog.MonthTableName.Replace("M", "")
                    tabelCreateDate = ToDateTime(String.Format("{0}-{1}-1", logFrom.Substring(0, 4), logFrom.Substring(4, 2)))
                    fromDate = tabelCreateDate
                    toDate = tabelCreateDate.AddMonths(1).AddDays(-1)

                    ShowPrevMessageLoader(firstMessageID)
                    If vl IsNot Nothing Then
                        vl.Dispose()
                    End If
                    vl = ShowLogforDays(fromDate, toDate, userID, False, chatRoomKey, True, False, 0, "")
                    HidePrevMessageLoader(firstMessageID)

                    ' When the oldest table has been rendered no link is added, whatever the month
                    ' produced.
                    If monthCnt >= logsAll.Count - 1 Then
                        Exit While
                    End If

                    ' The count is incremented before the link is built, so the link asks for the
                    ' next older month. For example, output on index 0 yields a link with monthCnt
                    ' 1.
                    monthCnt = monthCnt + 1
                    If vl.GetLogList.Length > 0 Then
                        firstMessageID = vl.FirstMessageID
                        DisplayShowPreviousMessageLink(userID, monthCnt, firstMessageID, chatRoomKey)
                        Exit While
                    End If
                End While

                If isScroolTop Then
                    ScrollToTop()
                Else
                    ScrollMessage(lastMessageId)
                End If
                If vl IsNot Nothing Then
                    vl.Dispose()
                    vl = Nothing
                End If
            End If

            Cursor.Current = Cursors.Default
            ToggleLoadingLabel(False)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marshals the central non-search rendering onto the UI thread with BeginInvoke and returns at
    ''' once. Errors raised inside the delegate are handled by the invoked method, not here.
    ''' </summary>
    Public Sub ThreadShowCentralLogforAllDaysWithoutSearchValue(ByVal logs As List(Of OM.OMDB.DTO.UserViewLog), ByVal userID As Long, ByVal monthCnt As Int16, ByVal firstMessageID As String, Optional chatRoomKey As String = "", Optional ByVal reminaingFilesCount As Int16 = 0)
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                              Me.ShowCentralLogforAllDaysWithoutSearchValue(logs, userID, monthCnt, firstMessageID,
                                                                                            chatRoomKey, reminaingFilesCount)
                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Central non-search paging for one month of server logs. Logs are filtered to the month
    ''' monthCnt back and appended to the log body. If more files remain and nothing rendered, it
    ''' moves on to the next month; otherwise it adds a previous link or the no-history marker. With
    ''' search text it uses the search flow instead.
    ''' </summary>
    Public Sub ShowCentralLogforAllDaysWithoutSearchValue(ByVal logs As List(Of OM.OMDB.DTO.UserViewLog), ByVal userID As Long, ByVal monthCnt As Int16, ByVal firstMessageID As String, Optional chatRoomKey As String = "", Optional ByVal reminaingFilesCount As Int16 = 0)
        Try
            If IsSearchByText() Then
                ShowCentralLogforAllDays(logs, userID, monthCnt, firstMessageID, chatRoomKey, reminaingFilesCount)
                Return
            End If

            Dim lastMessageId As String = firstMessageID
            Dim username As String = _currentUser.Name
            ' A userID of 0 stands for the current user, and the name comes from UserCollection
            ' when the user is found.
            If userID = 0 Then
                userID = _currentUser.UserId
            End If
            If userID > 0 Then
                Dim selectUser = UserCollection.GetUser(userID)
                If selectUser IsNot Nothing Then
                    username = selectUser.Name
                End If
            End If

            ' Same month window as ShowAllCentralLog: toDate is the month's first day and fromDate
            ' its last.
            Dim toDate As Date = DateAdd(DateInterval.Month, -1 * monthCnt, New DateTime(Now.Year, Now.Month, 1))
            Dim fromDate = toDate.AddMonths(1).AddDays(-1)
            logs = ApplyFilterInServerLog(logs, toDate, fromDate, userID, username)

            Dim isScroolTop As Boolean
            Dim showForAllDays As New ViewLog(userID, username, Me, True)
            ToggleLoadingLabel(True)

            ' The first page clears the log body, because later pages append rather than replace.
            If monthCnt = 0 Then
                isScroolTop = True
                Me._htmlDocument.body.innerHTML = String.Empty
            End If

            ShowPrevMessageLoader(firstMessageID)

            ShowPrevMessageLoader(firstMessageID)

            Dim isLinkFileLookup As Boolean = False
            ' Link-only lookup applies only when both the link-only and the file-search flags are
            ' set.
            If IsLinkOnly AndAlso IsFileSearch Then
                isLinkFileLookup = True
            End If

            showForAllDays.ChatLogList(logs, False, True, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, isLinkFileLookup)
            AppendHtmlToHtmlDocument(showForAllDays.GetLogList())

            HidePrevMessageLoader(firstMessageID)

            firstMessageID = showForAllDays.FirstMessageID
            monthCnt = monthCnt + 1
            ' If more files remain and this month rendered nothing, the next month is requested
            ' through the local non-search routine. With the central tab selected that routine
            ' forwards to ShowAllCentralLog, and this method returns before scrolling.
            If reminaingFilesCount > 0 Then
                If showForAllDays.GetLogList.Length > 0 Then
                    DisplayShowPreviousMessageLink(userID, monthCnt, firstMessageID, chatRoomKey)
                Else
                    showForAllDays.Dispose()
                    showForAllDays = Nothing
                    ShowLogforAllDaysWithoutSearchValue(userID, monthCnt, firstMessageID, chatRoomKey)
                    Return
                End If
            Else
                ' When no files remain, the no-history marker is shown instead of a link.
                DisplayNoMessageHistory()
            End If

            If isScroolTop Then
                ScrollToTop()
            Else
                ScrollMessage(lastMessageId)
            End If
            If showForAllDays IsNot Nothing Then
                showForAllDays.Dispose()
                showForAllDays = Nothing
            End If

            Cursor.Current = Cursors.Default
            ToggleLoadingLabel(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Search Flow
    ''' </summary>
    Public Sub ShowCentralLogforAllDays(ByVal logs As List(Of OM.OMDB.DTO.UserViewLog), ByVal userID As Long, ByVal monthCnt As Int16, ByVal firstMessageID As String, Optional chatRoomKey As String = "", Optional ByVal reminaingFilesCount As Int16 = 0)
        ' Central search paging. Filtered hits are appended to the filter browser. If more files
        ' remain, this continues into older months until more than 10 hits have accumulated and
        ' the current month contributed some; then a Load More link is added.
        Try

            Dim lastMessageId As String = firstMessageID
            Dim username As String = _currentUser.Name
            If userID = 0 Then
                userID = _currentUser.UserId
            End If
            If userID > 0 Then
                Dim selectUser = UserCollection.GetUser(userID)
                If selectUser IsNot Nothing Then
                    username = selectUser.Name
                End If
            End If

            ' The window runs from the first day of the month monthCnt back up to today. It is
            ' therefore wider than the single month used by the non-search view.
            Dim toDate As Date = DateAdd(DateInterval.Month, -1 * monthCnt, New DateTime(Now.Year, Now.Month, 1))
            Dim fromDate As Date = Now.Date
            ' Logs are sorted by creation date in ascending order before filtering, and logs(0)
            ' supplies the id used for the next link.
            logs = logs.OrderBy(Function(log) log.CreatedDateOnly).ToList()
            logs = ApplyFilterInServerLog(logs, toDate, fromDate, userID, username)

            Dim isScroolTop As Boolean
            Dim showForAllDays As New ViewLog(userID, username, Me, True)
            ToggleLoadingLabel(True)

            If monthCnt = 0 Then
                ' _searchMessageCount is a form field, so the hit total survives across separate
                ' Load More calls and is reset only on the first page.
                _searchMessageCount = 0
                isScroolTop = True
            End If

            VisibleLoadMoreLoader(firstMessageID)

            ShowPrevMessageLoader(firstMessageID)

            Dim isLinkFileLookup As Boolean = False
            If IsLinkOnly AndAlso IsFileSearch Then
                isLinkFileLookup = True
            End If

            showForAllDays.ChatLogList(logs, True, True, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, isLinkFileLookup)
            AppendHtml(showForAllDays.GetSearchLogList())

            HideLoadMoreLoader(firstMessageID)
            If logs IsNot Nothing AndAlso logs.Count > 0 Then
                firstMessageID = logs(0).MessageID
            End If
            monthCnt = monthCnt + 1
            _searchMessageCount += showForAllDays.SearchMessageCount

            If reminaingFilesCount > 0 Then
                ' For example, a running total of 12 with 3 hits this month adds a link. A total
                ' of 12 with 0 hits this month moves to the next month instead, through
                ' ShowLogforAllDays, which forwards to ShowAllCentralLog under the central tab.
                If _searchMessageCount > 10 AndAlso showForAllDays.SearchMessageCount > 0 Then
                    InsertLoadMoreLink(userID, monthCnt, firstMessageID, chatRoomKey)
                    ' When the log body currently shows the no-history marker, the first message
                    ' is opened so the view is not left empty next to the search results.
                    If IsNoMessageHistoryShown(_htmlDocument.body.innerHTML) Then
                        OpenFirstMessage()
                    End If
                Else
                    showForAllDays.Dispose()
                    showForAllDays = Nothing
                    Me.ShowLogforAllDays(userid:=userID, chatroomkey:=chatRoomKey, monthCnt:=monthCnt, firstMessageID:=firstMessageID)
                    Return
                End If
            Else
                DisplayNoMessageHistory()
                SearchDisplayNoMessageHistory()
            End If

            ' Scrolling is skipped while a search message is set.
            If String.IsNullOrEmpty(SearchMsg) Then
                If isScroolTop Then
                    ScrollToTop()
                Else
                    ScrollMessage(lastMessageId)
                End If
            End If

            If showForAllDays IsNot Nothing Then
                showForAllDays.Dispose()
                showForAllDays = Nothing
            End If

            Cursor.Current = Cursors.Default
            ToggleLoadingLabel(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Appends to the filter browser by rewriting the whole body's InnerHtml. Existing nodes are
    ''' reparsed into new ones, so element references held from before the call no longer point into
    ''' the page.
    ''' </summary>
    Public Sub AppendHtml(ByVal msg As String)
        Try
            With WebFilterText.Document.Body
                .InnerHtml = .InnerHtml & msg
            End With
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts at the start of the log body without reparsing existing content, then re-runs text
    ''' ellipsizing over the page.
    ''' </summary>
    Public Sub InsertHtml(ByVal msg As String)
        Try
            _htmlDocument.body.insertAdjacentHTML("afterBegin", msg)
            EllipsizeText()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts at the end of the log body, which preserves existing nodes, then re-runs
    ''' ellipsizing.
    ''' </summary>
    Public Sub AppendHtmlToHtmlDocument(ByVal msg As String)
        Try
            _htmlDocument.body.insertAdjacentHTML("beforeEnd", msg)
            EllipsizeText()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Scroll down"

    ''' <summary>
    ''' Does nothing until the log document has a body with at least one element, then scrolls to
    ''' the origin and focuses the document.
    ''' </summary>
    Public Sub ScrollToTop()
        Try
            If webViewLog.Document IsNot Nothing AndAlso webViewLog.Document.Body IsNot Nothing AndAlso webViewLog.Document.Body.All.Count > 0 Then
                webViewLog.Document.Window.ScrollTo(0, 0)
                webViewLog.Document.Focus()
            End If
        Catch ex As Exception
            LogData("ScrollToTop", ex)
        End Try
    End Sub

    ''' <summary>
    ''' ScrollIntoView(False) aligns the element with the bottom of the view, unlike the search
    ''' paths, which align the found row with the top.
    ''' </summary>
    Public Sub ScrollToElement(ByVal elem As HtmlElement)
        Try
            If webViewLog.Document IsNot Nothing AndAlso webViewLog.Document.Body IsNot Nothing AndAlso webViewLog.Document.Body.All.Count > 0 Then 
                elem.ScrollIntoView(False)
            End If
        Catch ex As Exception
            LogData("ScrollToElement", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Places the element 100 pixels below the top of the view, adjusted by increaseHeight. For
    ''' example, an offset Y of 500 with an increase of 20 scrolls to 420. OffsetRectangle is
    ''' relative to the offset parent, so this holds when that parent is the body.
    ''' </summary>
    Public Sub ScrollToElement(ByVal elem As HtmlElement, ByVal increaseHeight As Int16)
        Try
            If webViewLog.Document IsNot Nothing AndAlso webViewLog.Document.Body IsNot Nothing AndAlso webViewLog.Document.Body.All.Count > 0 Then
                webViewLog.Document.Window.ScrollTo(0, elem.OffsetRectangle.Y - 100 + increaseHeight)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scrolls to the row with id "c_" plus lastID, falling back to the top when the row is not in
    ''' the page.
    ''' </summary>
    Private Sub ScrollMessage(ByVal lastID As String)
        Try
            Dim elementID As String = lastID
            Dim ele As HtmlElement = webViewLog.Document.GetElementById(String.Format("c_{0}", elementID))
            If ele IsNot Nothing Then
                ScrollToElement(ele)
            Else
                ScrollToTop()
            End If
        Catch ex As Exception
            LogData("ScrollMessage", ex)
        End Try
    End Sub
#End Region

#Region "Insert Link"
    ''' <summary>
    ''' Appends a "Show Previous Messages" link to the log body. Its onclick calls back through
    ''' window.external, and CanAutoLoad chooses ShowMoreViewDayLog or ShowMoreViewLog. userID and
    ''' monthCnt are inserted as written, while lastMessageID and chatroomkey are wrapped in double
    ''' quotes.
    ''' </summary>
    Private Sub DisplayShowPreviousMessageLink(ByVal userID As Long, ByVal monthCnt As Int16, ByVal lastMessageID As String, ByVal chatroomkey As String)
        Try
            Dim showpevMsgDiv, clickcalltitle As String
            If CanAutoLoad() Then
                clickcalltitle = "window.external.ShowMoreViewDayLog(""" & userID & """, " & monthCnt & ",""" & lastMessageID & """,""" & chatroomkey & """)"
            Else
                clickcalltitle = "window.external.ShowMoreViewLog(""" & userID & """, " & monthCnt & ",""" & lastMessageID & """,""" & chatroomkey & """)"
            End If

            ' The id "prevmsg_" plus the message id matches the id that ShowPrevMessageLoader and
            ' HidePrevMessageLoader look for, so the next page's loader calls can find this link.
            showpevMsgDiv = HtmlHelper.GetLoadMoreHtml(String.Format("prevmsg_{0}", lastMessageID), clickcalltitle, ChangeLanguageForText("Show Previous Messages"))

            AppendHtmlToHtmlDocument(showpevMsgDiv)
        Catch ex As Exception
            LogData("DisplayShowPreviousMessageLink", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the log page's showprevmsgloader script to show the loader on the previous-messages
    ''' link, then pumps messages so it paints before loading starts.
    ''' </summary>
    Private Sub ShowPrevMessageLoader(ByVal lastMessageId As String)

        Dim loadMoreId As String = String.Format("prevmsg_{0}", lastMessageId)

        'ShowPreviousLoader
        webViewLog.Document.InvokeScript("showprevmsgloader", New String() {"", loadMoreId, 0})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Hides that loader through the page's hideprevmsgloader script, using the same "prevmsg_" id.
    ''' </summary>
    Private Sub HidePrevMessageLoader(ByVal lastMessageId As String)
        Dim loadMoreId As String = String.Format("prevmsg_{0}", lastMessageId)

        webViewLog.Document.InvokeScript("hideprevmsgloader", New String() {"", loadMoreId, 0})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Appends a Load More link to the filter browser. Its id "loadmore_" plus the message id is
    ''' the target of VisibleLoadMoreLoader and HideLoadMoreLoader, and its onclick calls
    ''' LoadMoreSearchLog with the next month index.
    ''' </summary>
    Private Sub InsertLoadMoreLink(ByVal userID As Long, ByVal monthCnt As Int16, ByVal lastMessageID As String, ByVal chatroomkey As String)
        Try
            Dim showpevKeyData, clickcalltitle As String

            Dim src = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"))
            clickcalltitle = "window.external.LoadMoreSearchLog(""" & userID & """, " & monthCnt & ",""" & lastMessageID & """,""" & chatroomkey & """)"
            showpevKeyData = "<div id='loadmore_" & lastMessageID & "' class='load-more' ><img class='load' src=""" & src & """></img><span class='info' onclick='" & clickcalltitle & "'>Load More</span></div>"

            AppendHtml(showpevKeyData)
        Catch ex As Exception
            LogData("DisplayShowPreviousMessageLink", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the loader on the Load More link in the filter browser through its showloadmoreloader
    ''' script, then pumps messages so it appears before the search runs.
    ''' </summary>
    Private Sub VisibleLoadMoreLoader(ByVal lastMessageId As String)

        Dim loadMoreId As String = String.Format("loadmore_{0}", lastMessageId)

        'ShowLoader
        WebFilterText.Document.InvokeScript("showloadmoreloader", New String() {loadMoreId})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Hides that loader through the filter page's hideloadmoreloader script, using the same
    ''' "loadmore_" id.
    ''' </summary>
    Private Sub HideLoadMoreLoader(ByVal lastMessageId As String)
        Dim loadMoreId As String = String.Format("loadmore_{0}", lastMessageId)

        WebFilterText.Document.InvokeScript("hideloadmoreloader", New String() {loadMoreId})
        Application.DoEvents()
    End Sub
#End Region

#End Region


End Class
