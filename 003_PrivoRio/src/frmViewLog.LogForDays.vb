' Loads message history into the log viewer's HTML views, either from local monthly log tables or
' from a list of central logs. ShowLogforDays walks the local tables from the end month back to
' the start month and feeds each one to a ViewLog that builds HTML. It then writes that HTML into
' the main document or into the search-results browser. With auto-load on, it keeps stepping back
' one day at a time until a message turns up or the earliest log date is passed. The central path
' goes through ThreadShowCentralLogforDays, which marshals onto the UI thread, then
' ShowCentralLogforDays, which filters the list with ApplyFilterInServerLog before rendering; both
' paths share the form's filter flags, search text, _htmlDocument and WebFilterText.
Imports mshtml
Imports OM.Common
Imports OM.Plugin
Imports OM.User
Imports OM.OMDB.DTO

Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' Renders local log history for a date range and returns the ViewLog that built it.
    ''' isInsertMessage and isAppendMessage choose how the HTML is added to the page. dayCnt counts
    ''' how many days auto-load has already stepped back, and firstMessageID names the loader
    ''' element shown while loading.
    ''' </summary>
    Function ShowLogforDays(ByVal startDate As Date, ByVal endDate As Date, Optional ByVal userID As Integer = 0, Optional ByVal isInsertMessage As Boolean = False,
                            Optional ByVal chatRoomKey As String = "", Optional ByVal isAppendMessage As Boolean = False,
                            Optional ByVal isUnlimitSearch As Boolean = False, Optional ByVal dayCnt As Short = 0,
                            Optional ByVal firstMessageID As String = "") As ViewLog
        ' On the central-log tab the work goes to a new ViewCentralLog built from these arguments,
        ' and none of the local-table code below runs.
        If _isCentralLogTabSelected Then
            Dim cls As New ViewCentralLog(Me, startDate, endDate, userID, isInsertMessage, chatRoomKey, isAppendMessage, isUnlimitSearch, 0, "", False)
        Else
            Dim monthEndDate As Date
            Dim logSQL As String
            Dim isBindUserGroup As Boolean = True
            Dim isBindEnterpriseGroup As Boolean = True
            Dim isCentralLogList As Boolean = False
            ' One builder serves every pass of the outer loop, and it is returned even when an
            ' exception is caught.
            Dim viewLogHTML As New ViewLog(_currentUser.UserId, _currentUser.Name, Me, isCentralLogList)
            ' Read once, so the search mode cannot change between passes of the loops.
            Dim isTextSearch As Boolean = IsSearchByText()
            Dim tstartDate As Date
            Windows.Forms.Cursor.Current = Cursors.WaitCursor
            Dim firstMonthTableName As String = Modcommon.OMLOGDB.GetFirstMonthTableName
            ' The earliest month table sets the lower bound: the outer loop only runs while
            ' endDate is on or after this date.
            Dim minLoadDate As Date = OM.Common.Modcommon.CTableNameToDate(firstMonthTableName)

            Try
                ' Only a full replace clears the page; insert and append keep the content that is
                ' already shown.
                If Not isInsertMessage AndAlso Not isAppendMessage Then
                    _htmlDocument.body.innerHTML = String.Empty
                End If

                viewLogHTML.IsUnlimited = isUnlimitSearch

                'Load longest message history
                While endDate >= minLoadDate
                    ' Each outer pass restarts the month walk from the current endDate, which
                    ' auto-load may have moved to a single earlier day.
                    monthEndDate = endDate
                    ' The loader is shown under the current firstMessageID and hidden under the
                    ' same ID once the pass renders.
                    If CanAutoLoad() Then
                        ShowPrevMessageLoader(firstMessageID)
                    End If

                    ' Walks month tables backwards while monthEndDate is in startDate's month or
                    ' later. For example, start 10 Jan and end 5 Mar visit the Mar, Feb and Jan
                    ' tables; Dec gives a month difference of -1 and stops.
                    While DateDiff(DateInterval.Month, startDate.Date, monthEndDate.Date) >= 0
                        ' The table name comes from the month of monthEndDate, while the full
                        ' startDate and endDate are still passed to narrow rows within that table.
                        logSQL = Modcommon.OMLOGDB.CTableName(monthEndDate)

                        ' A non-text query passes an empty search string. The text branch passes
                        ' the trimmed search text and can stop early at the message limit.
                        If Not isTextSearch Then
                            viewLogHTML.AppendLogforDate(logSQL, startDate, endDate, userID, isBindEnterpriseGroup, isBindUserGroup,
                                                         "", chatRoomKey, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch,
                                                         MsgType, IsStarSearch, IsImagesOnly, IsLinkOnly, IsWordExcelPDFOnly,
                                                         IsVideoOnly, IsPollOnly, IsOthersOnly, _displayName)

                        Else
                            viewLogHTML.AppendLogforDate(logSQL, startDate, endDate, userID, isBindEnterpriseGroup, isBindUserGroup,
                                                         SearchMsg.Trim, chatRoomKey, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch,
                                                         MsgType, IsStarSearch, IsImagesOnly, IsLinkOnly, IsWordExcelPDFOnly,
                                                         IsVideoOnly, IsPollOnly, IsOthersOnly, _displayName)

                            ' Stops the month walk once the search limit is reached; the results
                            ' gathered so far are still shown below.
                            If viewLogHTML.IsReachSearchMessageLimit() Then
                                Exit While
                            End If
                        End If

                        monthEndDate = monthEndDate.AddMonths(-1)
                    End While

                    ' Marks the page body as a local-log view, the reverse argument order of the
                    ' central path.
                    AppendBodyClassName("centrallog", "")

                    ' A text search always ends the outer loop after one pass, so the day-by-day
                    ' auto-load below never applies to searches.
                    If isTextSearch Then
                        ' If the search browser has been disposed, nothing is written, but the
                        ' loop still exits.
                        If Not WebFilterText.IsDisposed Then
                            If isAppendMessage Then
                                AppendHtml(viewLogHTML.GetSearchLogList())
                            Else
                                WebFilterText.Document.Body.InnerHtml = viewLogHTML.GetSearchLogList()
                                WebFilterText.Document.Window.ScrollTo(0, 0)
                                SearchDisplayNoMessageHistory()
                            End If
                        End If
                        Exit While
                    Else
                        If CanAutoLoad() Then
                            HidePrevMessageLoader(firstMessageID)
                        End If

                        ' Insert and append merge the new HTML into the existing page. Otherwise
                        ' the body is rebuilt with the seen-users, emoji chooser and notify markup
                        ' after the log list.
                        If isInsertMessage Then
                            InsertHtml(viewLogHTML.GetLogList())
                        ElseIf isAppendMessage Then
                            AppendHtmlToHtmlDocument(viewLogHTML.GetLogList())
                        Else
                            _htmlDocument.title = "OuputMessenger Log"
                            _htmlDocument.body.innerHTML = viewLogHTML.GetLogList() & BrowserHelper.GetSeenUsersHtml("viewlog") & BrowserHelper.GetReactEmojiChooserHtml() & GetNotifyHtml()
                            webViewLog.Document.Window.ScrollTo(0, 0)
                            webViewLog.Document.Focus()
                            Me.Invalidate()
                        End If

                        ' Auto-load adds a "previous messages" link for the next day back and,
                        ' when this pass found no message, tries that earlier day right away.
                        If CanAutoLoad() Then
                            dayCnt += 1S
                            ' The link ID pairs the step count with the first message ID. For
                            ' example, with dayCnt 2 and first ID "abc" this gives "2_abc".
                            Dim messageID As String = String.Format("{0}_{1}", dayCnt, viewLogHTML.FirstMessageID)

                            DisplayShowPreviousMessageLink(userID, dayCnt, messageID, chatRoomKey)

                            ' An empty FirstMessageID means nothing has been rendered yet, so the
                            ' loop keeps looking further back.
                            If String.IsNullOrEmpty(viewLogHTML.FirstMessageID) Then
                                ' Counts back from today, not from the given startDate. With
                                ' dayCnt 3 the next day tried is today minus 3 days.
                                tstartDate = Date.Today.Date.AddDays(dayCnt * -1)

                                Dim logPrefix As String = Modcommon.OMLOGDB.CTableName(tstartDate)
                                Dim canLoadMore As Boolean = True

                                ' Past the earliest month table there is nothing left to load.
                                If tstartDate < minLoadDate Then
                                    'check current chat log exist or not, if not exist then exit loadmore
                                    canLoadMore = False
                                ElseIf firstMonthTableName = logPrefix Then
                                    ' In the earliest month the bound is tightened from the month
                                    ' start to the date of the first stored message, so empty days
                                    ' at the start of that month are not tried.
                                    minLoadDate = OM.Common.Modcommon.ToDateTime(Modcommon.OMLOGDB.GetFirstMessageCreatedDate(firstMonthTableName)).Date

                                    ' A first-message date in year 1900 or earlier also ends
                                    ' loading.
                                    If tstartDate < minLoadDate OrElse minLoadDate.Year <= 1900 Then
                                        canLoadMore = False
                                    End If
                                End If

                                ' Narrows the range to that single day and switches to append
                                ' mode, so the next outer pass adds to the page instead of
                                ' replacing it.
                                If canLoadMore Then
                                    startDate = tstartDate
                                    endDate = tstartDate
                                    firstMessageID = messageID
                                    isAppendMessage = True
                                Else
                                    ' Hides the loader that was named by the new link ID before
                                    ' giving up.
                                    HidePrevMessageLoader(messageID)
                                    Exit While
                                End If
                            Else
                                Exit While
                            End If
                        Else
                            Exit While
                        End If
                    End If
                End While
            Catch ex As Exception
                ' The exception is only logged; the partly built viewLogHTML is still returned.
                LogData(ex)
            Finally
                Windows.Forms.Cursor.Current = Cursors.Default
            End Try
            Return viewLogHTML
        End If
    End Function

    ''' <summary>
    ''' Empty placeholder div that is added to the body when ShowLogforDays rebuilds the page.
    ''' </summary>
    Private Function GetNotifyHtml() As String
        Return "<div id='just-notify' class='just-notify'></div>"
    End Function

    ''' <summary>
    ''' Narrows a central log list to the date range and the form's active filters, then returns the
    ''' result as a new list. userID and userName are not read. If any step throws, the input list
    ''' is returned unfiltered.
    ''' </summary>
    Private Function ApplyFilterInServerLog(logs As List(Of UserViewLog), startDate As DateTime, endDate As DateTime, userID As Integer, userName As String)
        Try
            Dim filteredLogs As IEnumerable(Of UserViewLog) = Nothing

            ' Trimmed, so a search made only of spaces applies no text filter.
            Dim filterText As String = SearchMsg.Trim

            ' Extends endDate to the last moment of its day. For example, 5 Mar becomes the end of
            ' 5 Mar, so the whole end day is included. startDate is compared with its time
            ' part as passed.
            endDate = endDate.Date.AddDays(1).AddTicks(-1)
            ' Each later Where is chained onto this one, so all active filters must match (AND).
            ' None of them runs until ToList.
            filteredLogs = logs.Where(Function(log)
                                          Return log.LogTime >= startDate AndAlso log.LogTime <= endDate
                                      End Function)

            ' Case-insensitive substring match anywhere in the message text.
            If Not String.IsNullOrEmpty(filterText) Then
                filteredLogs = filteredLogs.Where(Function(log) log.Message.IndexOf(filterText, StringComparison.OrdinalIgnoreCase) >= 0)
            End If

            ' File search alone keeps file messages. File search with link-only also keeps
            ' link-like messages. Link-only without file search keeps only link-like ones.
            If IsFileSearch AndAlso Not IsLinkOnly Then
                filteredLogs = filteredLogs.Where(Function(log) log.IsFile)
            End If

            If IsFileSearch AndAlso IsLinkOnly Then
                ' Any message containing "//" counts as a link, so this test also matches text
                ' that only has a double slash.
                filteredLogs = filteredLogs.Where(Function(log) log.IsFile OrElse (log.Message.IndexOf("http://", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("https://", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("www.", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("file:/", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("//", StringComparison.OrdinalIgnoreCase) >= 0))
            End If

            If IsLinkOnly AndAlso Not IsFileSearch Then
                filteredLogs = filteredLogs.Where(Function(log) log.Message.IndexOf("http://", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("https://", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("www.", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("file:/", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("//", StringComparison.OrdinalIgnoreCase) >= 0)
            End If

            If IsImagesOnly Then
                ' Image matches use substring tests on the message of entries with no file name.
                ' ".ps" also matches ".psd", and ".tif" also matches ".tiff".
                filteredLogs = filteredLogs.Where(Function(log) String.IsNullOrEmpty(log.FileName) AndAlso (log.Message.IndexOf(".ai", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".png", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".gif", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".jpeg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".ico", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".bmp", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".jpg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".psd", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".ps", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".svg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".tif", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".tiff", StringComparison.OrdinalIgnoreCase) >= 0))
            End If

            If IsWordExcelPDFOnly Then
                ' Keeps entries whose file name contains none of the image extensions, so it works
                ' by exclusion rather than by listing document types.
                filteredLogs = filteredLogs.Where(Function(log) log.FileName.IndexOf(".ai", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".png", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".gif", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".jpeg", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".ico", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".bmp", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".jpg", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".psd", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".ps", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".svg", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".tif", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".tiff", StringComparison.OrdinalIgnoreCase) < 0)
            End If

            If IsOthersOnly Then
                ' Uses the same exclusion test as the Word/Excel/PDF filter, so on this list the
                ' two flags give the same result.
                filteredLogs = filteredLogs.Where(Function(log) log.FileName.IndexOf(".ai", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".png", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".gif", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".jpeg", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".ico", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".bmp", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".jpg", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".psd", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".ps", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".svg", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".tif", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".tiff", StringComparison.OrdinalIgnoreCase) < 0)
            End If

            If IsAnnouncementSearch Then
                filteredLogs = filteredLogs.Where(Function(log) log.IsAnnouncement)
            End If

            ' Only "R" or "S" narrows by message type; any other MsgType keeps both.
            If MsgType.Equals("R") Then
                filteredLogs = filteredLogs.Where(Function(log) log.Type.Equals("R"))
            End If

            If MsgType.Equals("S") Then
                filteredLogs = filteredLogs.Where(Function(log) log.Type.Equals("S"))
            End If

            If IsVideoOnly Then

                ' Requires a file entry. It matches a media extension, audio included, in the
                ' message when the file name is empty, or else in the file name.
                filteredLogs = filteredLogs.Where(Function(log) log.IsFile AndAlso ((String.IsNullOrEmpty(log.FileName) AndAlso (log.Message.IndexOf(".avi", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".mp4", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".3gp", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".ogg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".wmv", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".mov", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".flv", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".aiff", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".m4a", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".mp3", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".wma", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".wv", StringComparison.OrdinalIgnoreCase) >= 0)) OrElse (log.FileName.IndexOf(".avi", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".mp4", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".3gp", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".ogg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".wmv", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".mov", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".flv", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".aiff", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".m4a", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".mp3", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".wma", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".wv", StringComparison.OrdinalIgnoreCase) >= 0)))
            End If

            ' ToList runs the deferred filters here, so a failure in any predicate surfaces at
            ' this line and is caught below.
            If filteredLogs IsNot Nothing Then
                logs = filteredLogs.ToList()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

        Return logs
    End Function

    ''' <summary>
    ''' May be called off the UI thread. BeginInvoke queues the rendering on the form's thread and
    ''' returns without waiting for it.
    ''' </summary>
    Public Sub ThreadShowCentralLogforDays(ByVal logs As List(Of UserViewLog), ByVal startDate As Date, ByVal endDate As Date, Optional ByVal userID As Integer = 0, Optional ByVal isInsertMessage As Boolean = False,
                                           Optional ByVal chatRoomKey As String = "", Optional ByVal isAppendMessage As Boolean = False,
                                           Optional ByVal isUnlimitSearch As Boolean = False)
        Try
            ' Exceptions thrown while rendering happen later on the UI thread, not in this Try.
            BeginInvoke(New MethodInvoker(Sub() ShowCentralLogforDays(logs, startDate, endDate, userID, isInsertMessage, chatRoomKey, isAppendMessage, isUnlimitSearch)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders an already fetched central log list into the page. Insert mode and text-search
    ''' append mode return early; the cursor, loading label and ViewLog are cleaned up in Finally on
    ''' every path.
    ''' </summary>
    Public Sub ShowCentralLogforDays(ByVal logs As List(Of UserViewLog), ByVal startDate As Date, ByVal endDate As Date, Optional ByVal userID As Integer = 0, Optional ByVal isInsertMessage As Boolean = False,
                                     Optional ByVal chatRoomKey As String = "", Optional ByVal isAppendMessage As Boolean = False,
                                     Optional ByVal isUnlimitSearch As Boolean = False)
        Dim userLogID As Long = _currentUser.UserId
        Dim displayName As String = _currentUser.Name

        ' The log is shown as the selected user only if that user is found. Otherwise it falls
        ' back to the current user's ID and name.
        If userID > 0 Then
            Dim selectedUser As LUser = UserCollection.GetUser(userID)
            If selectedUser IsNot Nothing Then
                userLogID = userID
                displayName = selectedUser.Name
            End If
        End If

        logs = ApplyFilterInServerLog(logs, startDate, endDate, userID, displayName)

        ' The last argument marks this builder as a central-log list, unlike the local path.
        Dim chatLogList As ViewLog = New ViewLog(userLogID, displayName, Me, True)
        Dim isTextSearch As Boolean = IsSearchByText()
        Windows.Forms.Cursor.Current = Cursors.WaitCursor

        Try
            ' Unlike the local path, only insert mode keeps the page; an append call still clears
            ' the body.
            If Not isInsertMessage Then
                _htmlDocument.body.innerHTML = String.Empty
            End If

            chatLogList.IsUnlimited = isUnlimitSearch

            ' Without search text the list is built in non-search mode. The file-and-link flag is
            ' passed only when both link-only and file search are on.
            If String.IsNullOrEmpty(SearchMsg.Trim) Then
                Dim isFileLinkOnlySearch As Boolean = False
                If IsLinkOnly AndAlso IsFileSearch Then
                    isFileLinkOnlySearch = True
                End If
                chatLogList.ChatLogList(logs, False, True, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, isFileLinkOnlySearch)
            Else
                chatLogList.ChatLogList(logs, True, True, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, False)
            End If

            AppendBodyClassName("", "centrallog")

            ' A text search fills the search browser first, then still falls through to update the
            ' main page unless it is appending.
            If isTextSearch AndAlso Not WebFilterText.IsDisposed Then
                ' Appending search results returns here. The no-history handling at the end does
                ' not run on this path.
                If isAppendMessage Then
                    AppendHtml(chatLogList.GetSearchLogList())
                    Return
                End If
                WebFilterText.Document.Body.InnerHtml = chatLogList.GetSearchLogList()
                WebFilterText.Document.Window.ScrollTo(0, 0)
                SearchDisplayNoMessageHistory()
            End If

            If isInsertMessage Then
                InsertHtml(chatLogList.GetLogList())
                Return
            Else
                _htmlDocument.title = "OuputMessenger Log"
                _htmlDocument.body.innerHTML = chatLogList.GetLogList()
                webViewLog.Document.Window.ScrollTo(0, 0)
                webViewLog.Document.Focus()
                Me.Invalidate()
            End If

            ' When the page shows only the no-history message after a fresh text search, the first
            ' message is opened instead.
            If isTextSearch AndAlso Not isAppendMessage AndAlso Not WebFilterText.IsDisposed AndAlso IsNoMessageHistoryShown(_htmlDocument.body.innerHTML) Then
                OpenFirstMessage()
            End If

            DisplayNoMessageHistory()

        Catch ex As Exception
            LogData(ex)
        Finally
            ' Placed in the Finally block, so this also runs after a caught exception and after
            ' the early returns above.
            Windows.Forms.Cursor.Current = Cursors.Default
            ' The loading label is hidden even when rendering failed or returned early.
            ToggleLoadingLabel(False)
            If Not chatLogList Is Nothing Then
                chatLogList.Dispose()
            End If
        End Try
    End Sub

End Class
