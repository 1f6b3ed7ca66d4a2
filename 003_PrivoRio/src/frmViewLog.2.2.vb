' Loads chat history into the form's browser documents, from local monthly log tables or from a
' supplied list of log entries. ShowLogforDays walks back month by month from endDate to
' startDate. For each month it has one ViewLog append that month's table, then writes the
' collected HTML into the main view or the search view, or inserts or appends it. With auto-load
' it can go round again for an earlier day. When the central log tab is selected it hands off to
' ViewCentralLog instead. ThreadShowCentralLogforDays marshals a given list onto the UI thread,
' where ShowCentralLogforDays filters it with ApplyFilterInServerLog and renders it. Both paths
' read the same form-level filter state (SearchMsg, IsFileSearch, IsLinkOnly, MsgType and the
' other Is* flags).
Imports mshtml
Imports OM
Imports OM.Common.Modcommon
Imports OM.IO.ModFile
Imports OM.Common
Imports OM.Common.Func
Imports OM.DragDrop.ModDragDrop
Imports OM.Client.ModClient
Imports OM.Packet.ModPacket
Imports OM.OMDB.DTO
Imports OM.User
Imports System.Web

Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' Returns the ViewLog that was filled, including after a logged exception, or Nothing when the
    ''' central log tab is selected.
    ''' </summary>
    Public Function ShowLogforDays(startDate As Date, endDate As Date, Optional userID As Integer = 0, Optional isInsertMessage As Boolean = False, Optional chatRoomKey As String = "", Optional isAppendMessage As Boolean = False, Optional isUnlimitSearch As Boolean = False, Optional dayCnt As Short = 0, Optional firstMessageID As String = "") As ViewLog
        If _isCentralLogTabSelected Then
            ' The central tab skips the local-table path completely; the auto-load arguments are
            ' passed as 0, "" and False rather than the caller's values.
            Dim v As New ViewCentralLog(Me, startDate, endDate, userID, isInsertMessage, chatRoomKey, isAppendMessage, isUnlimitSearch, 0, "", False)
            Return Nothing
        End If

        Dim beginDate As Date
        Dim includesFileDisplay As Boolean = True
        Dim includesProgressDisplay As Boolean = True
        ' Created once before the outer loop, so every month and every auto-load pass appends into
        ' this same instance.
        Dim log As New ViewLog(_currentUser.UserID, _currentUser.Name, Me, False)
        Dim viewDate As String
        Dim searchByText As Boolean = IsSearchByText()
        Cursor.Current = Cursors.WaitCursor
        ' The oldest monthly table sets the lower bound: the outer loop never asks for an endDate
        ' earlier than this table's date.
        Dim firstTableName As String = OMLOGDB.GetFirstMonthTableName()
        Dim firstTableDate As Date = CTableNameToDate(firstTableName)
        Try
            ' Only a fresh display clears the body; insert and append modes keep what is already
            ' shown.
            If Not isInsertMessage AndAlso Not isAppendMessage Then
                _htmlDocument.body.innerHTML = String.Empty
            End If

            log.IsUnlimited = isUnlimitSearch
            ' Normally runs once. It repeats only on the auto-load path below, when a pass found
            ' no message and the range moves one day further back.
            Do While endDate >= firstTableDate
                beginDate = endDate

                If CanAutoLoad() Then
                    ShowPrevMessageLoader(firstMessageID)
                End If

                ' DateDiff by Month counts calendar-month boundaries. With startDate 20 Jan and
                ' endDate 5 Mar, the values are 2, 1 and 0, so the Mar, Feb and Jan tables are
                ' read; Dec gives -1 and ends the loop. Each call still gets the full
                ' startDate..endDate range for filtering.
                Do Until DateDiff(DateInterval.Month, startDate.Date, beginDate.Date) < 0
                    viewDate = OMLOGDB.CTableName(beginDate)

                    If Not searchByText Then
                        log.AppendLogforDate(viewDate, startDate, endDate, userID, includesFileDisplay, includesProgressDisplay, "", chatRoomKey, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, IsStarSearch, IsImagesOnly, IsLinkOnly, IsWordExcelPDFOnly, IsVideoOnly, IsPollOnly, IsOthersOnly, _displayName)
                    Else
                        log.AppendLogforDate(viewDate, startDate, endDate, userID, includesFileDisplay, includesProgressDisplay, SearchMsg.Trim, chatRoomKey, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, IsStarSearch, IsImagesOnly, IsLinkOnly, IsWordExcelPDFOnly, IsVideoOnly, IsPollOnly, IsOthersOnly, _displayName)
                        ' A text search stops reading older months once the ViewLog reports its
                        ' result limit, so the newest matches are the ones kept.
                        If log.IsReachSearchMessageLimit() Then Exit Do
                    End If

                    beginDate = beginDate.AddMonths(-1)
                Loop

                AppendBodyClassName("centrallog", "")

                ' Every text-search branch leaves the outer loop, so auto-load never repeats for a
                ' search. If WebFilterText is disposed, nothing is rendered.
                If searchByText Then
                    If Not WebFilterText.IsDisposed Then
                        If isAppendMessage Then
                            AppendHtml(log.GetSearchLogList())
                            Exit Do
                        Else
                            WebFilterText.Document.Body.InnerHtml = log.GetSearchLogList()
                            WebFilterText.Document.Window.ScrollTo(0, 0)

                            SearchDisplayNoMessageHistory()
                            Exit Do
                        End If
                    End If
                    Exit Do
                Else
                    ' Removes the loader placeholder shown at the start of this pass, keyed by the
                    ' same firstMessageID.
                    If CanAutoLoad() Then
                        HidePrevMessageLoader(firstMessageID)
                    End If

                    If isInsertMessage Then
                        InsertHtml(log.GetLogList())
                    ElseIf isAppendMessage Then
                        AppendHtmlToHtmlDocument(log.GetLogList())
                    Else
                        _htmlDocument.title = "OuputMessenger Log"
                        ' Only the full replace adds the seen-users, emoji-chooser and notify
                        ' markup; the insert and append branches add just the log list.
                        _htmlDocument.body.innerHTML = log.GetLogList() & BrowserHelper.GetSeenUsersHtml("viewlog") & BrowserHelper.GetReactEmojiChooserHtml() & GetNotifyHtml()

                        webViewLog.Document.Window.ScrollTo(0, 0)
                        webViewLog.Document.Focus()
                        Invalidate()
                    End If

                    If CanAutoLoad() Then
                        ' dayCnt counts how many days back auto-load has gone. With dayCnt 2 and
                        ' FirstMessageID "abc", the new ID is "3_abc", and it is passed to the
                        ' previous-messages link.
                        dayCnt += 1
                        Dim newFirstMessageID As String = String.Format("{0}_{1}", dayCnt, log.FirstMessageID)
                        DisplayShowPreviousMessageLink(userID, dayCnt, newFirstMessageID, chatRoomKey)

                        ' An empty FirstMessageID means this pass showed nothing. The next day is
                        ' counted back from today, not from endDate: dayCnt 3 gives today minus 3
                        ' days.
                        If String.IsNullOrEmpty(log.FirstMessageID) Then
                            Dim newEndDate As Date = Date.Today.Date.AddDays(dayCnt * -1)
                            Dim newTableName As String = OMLOGDB.CTableName(newEndDate)
                            Dim isContinueLoader As Boolean = True
                            ' Stops before the oldest table's date. In the oldest table's own
                            ' month, it also stops before the first message's date, or when that
                            ' date's year is 1900 or earlier.
                            If DateTime.Compare(newEndDate, firstTableDate) < 0 Then
                                isContinueLoader = False
                            ElseIf firstTableName = newTableName Then
                                Dim firstMessageDate As Date = ToDateTime(OMLOGDB.GetFirstMessageCreatedDate(firstTableName))
                                If DateTime.Compare(newEndDate, firstMessageDate.Date) < 0 OrElse firstMessageDate.Year <= 1900 Then isContinueLoader = False
                            End If

                            ' Loops again over a one-day range in append mode, carrying the new ID
                            ' so the loader and link are placed for that pass.
                            If isContinueLoader Then
                                startDate = newEndDate
                                endDate = newEndDate
                                firstMessageID = newFirstMessageID
                                isAppendMessage = True
                            Else
                                HidePrevMessageLoader(newFirstMessageID)
                                Exit Do
                            End If
                        Else
                            ' A message was shown; further history is loaded only through the link
                            ' displayed above.
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                End If
            Loop
        Catch ex As System.Exception
            ' Errors are logged, not rethrown; the cursor reset in Finally still runs.
            LogData(ex)
        Finally
            Cursor.Current = Cursors.Default
        End Try

        Return log
    End Function

    ''' <summary>
    ''' Empty placeholder that is added only when ShowLogforDays replaces the whole body.
    ''' </summary>
    Private Function GetNotifyHtml() As String
        Return "<div id='just-notify' class='just-notify'></div>"
    End Function

    ''' <summary>
    ''' Builds a lazy LINQ chain in which every active filter is ANDed. ToList runs it inside the
    ''' Try, so if any predicate throws, the Catch logs it and the original unfiltered list is
    ''' returned. No return type is declared, so the result is returned as Object.
    ''' </summary>
    Private Function ApplyFilterInServerLog(logs As List(Of UserViewLog), startDate As Date, endDate As Date, userID As Integer, userName As String)
        Try
            Dim filterLogs As IEnumerable(Of UserViewLog) = Nothing
            Dim searchText As String = SearchMsg.Trim()
            Dim moreSearchMsg As String = String.Empty
            ' Pushes endDate to the last tick of its own day, so the inclusive comparison below
            ' takes in that whole day.
            Dim excludeSearchMsg As String = String.Empty
            ' Pushes endDate to the last instant of its own day: 5 Mar 14:00 becomes 5 Mar 23:59:59.9999999. startDate
            ' keeps its time.
            endDate = DateAdd(DateInterval.Day, 1, endDate.Date).AddTicks(-1)

            ' Both bounds are inclusive. startDate keeps its time of day, so entries earlier on
            ' the start day are dropped.
            filterLogs = logs.Where(Function(log As UserViewLog) log.CreatedDate >= startDate AndAlso log.CreatedDate <= endDate)
            ' String.Contains is an ordinal, case-sensitive match, unlike the extension checks
            ' below, which ignore case.
            If Not String.IsNullOrEmpty(searchText) Then filterLogs = filterLogs.Where(Function(log As UserViewLog) log.Message.Contains(searchText))

            ' The file and link flags combine three ways: files only, files or link-like messages,
            ' or link-like messages only.
            If IsFileSearch AndAlso Not IsLinkOnly Then filterLogs = filterLogs.Where(Function(log As UserViewLog) log.IsFile)

            ' A message counts as a link if it contains any of these substrings anywhere; "//" on
            ' its own is enough.
            If IsFileSearch AndAlso IsLinkOnly Then filterLogs = filterLogs.Where(Function(log As UserViewLog) log.IsFile OrElse log.Message.IndexOf("http://", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("https://", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("www.", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("file:/", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("//", StringComparison.OrdinalIgnoreCase) >= 0)

            If IsLinkOnly AndAlso Not IsFileSearch Then filterLogs = filterLogs.Where(Function(log As UserViewLog) log.Message.IndexOf("http://", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("https://", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("www.", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("file:/", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("//", StringComparison.OrdinalIgnoreCase) >= 0)

            ' Keeps entries with no FileName whose message contains an image extension as a
            ' substring. For example, "see chart.png" matches through ".png".
            If IsImagesOnly Then filterLogs = filterLogs.Where(Function(log As UserViewLog) String.IsNullOrEmpty(log.FileName) AndAlso (((log.Message.IndexOf(".ai", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".png", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".gif", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".jpeg", StringComparison.OrdinalIgnoreCase) >= 0) OrElse (log.Message.IndexOf(".ico", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".bmp", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".jpg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".psd", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".ps", StringComparison.OrdinalIgnoreCase) >= 0)) OrElse (log.Message.IndexOf(".svg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".tif", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".tiff", StringComparison.OrdinalIgnoreCase) >= 0)))

            ' Keeps entries whose FileName contains none of the image extensions. IndexOf is
            ' called on FileName directly, so an entry whose FileName is Nothing throws during
            ' ToList and ends in the Catch.
            If IsWordExcelPDFOnly Then filterLogs = filterLogs.Where(Function(log As UserViewLog) log.FileName.IndexOf(".ai", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".png", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".gif", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".jpeg", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".ico", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".bmp", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".jpg", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".psd", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".ps", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".svg", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".tif", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".tiff", StringComparison.OrdinalIgnoreCase) < 0)

            ' Uses the same exclusion test as the Word/Excel/PDF filter, so turning on both flags
            ' gives the same result as either one.
            If IsOthersOnly Then filterLogs = filterLogs.Where(Function(log As UserViewLog) log.FileName.IndexOf(".ai", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".png", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".gif", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".jpeg", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".ico", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".bmp", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".jpg", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".psd", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".ps", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".svg", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".tif", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".tiff", StringComparison.OrdinalIgnoreCase) < 0)

            If IsAnnouncementSearch Then filterLogs = filterLogs.Where(Function(log As UserViewLog) log.IsAnnouncement)
            ' Only "R" or "S" narrows by Type; any other MsgType leaves both kinds in.
            If MsgType.Equals("R") Then filterLogs = filterLogs.Where(Function(log As UserViewLog) log.Type.Equals("R"))
            If MsgType.Equals("S") Then filterLogs = filterLogs.Where(Function(log As UserViewLog) log.Type.Equals("S"))

            ' Requires IsFile. It then matches an audio or video extension in Message when
            ' FileName is empty, or in FileName otherwise; audio extensions such as .mp3 count
            ' too.
            If IsVideoOnly Then filterLogs = filterLogs.Where(Function(log As UserViewLog) log.IsFile AndAlso ((String.IsNullOrEmpty(log.FileName) AndAlso ((log.Message.IndexOf(".avi", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".mp4", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".3gp", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".ogg", StringComparison.OrdinalIgnoreCase) >= 0) OrElse (log.Message.IndexOf(".wmv", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".mov", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".flv", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".aiff", StringComparison.OrdinalIgnoreCase) >= 0) OrElse (log.Message.IndexOf(".m4a", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".mp3", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".wma", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".wv", StringComparison.OrdinalIgnoreCase) >= 0))) OrElse log.FileName.IndexOf(".avi", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".mp4", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".3gp", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".ogg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".wmv", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".mov", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".flv", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".aiff", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".m4a", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".mp3", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".wma", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".wv", StringComparison.OrdinalIgnoreCase) >= 0))

            If filterLogs IsNot Nothing Then logs = filterLogs.ToList()
        Catch ex As Exception
            LogData(ex)
        End Try

        Return logs
    End Function

    ''' <summary>
    ''' Queues the render with BeginInvoke and returns at once. The Catch covers only posting the
    ''' call, for example when the form has no window handle yet.
    ''' </summary>
    Public Sub ThreadShowCentralLogforDays(logs As List(Of UserViewLog), startDate As Date, endDate As Date, Optional userID As Integer = 0, Optional isInsertMessage As Boolean = False, Optional chatRoomKey As String = "", Optional isAppendMessage As Boolean = False, Optional isUnlimitSearch As Boolean = False)
        Try
            Me.BeginInvoke(New System.Windows.Forms.MethodInvoker(Sub()
                                                                      ShowCentralLogforDays(logs, startDate, endDate, userID, isInsertMessage, chatRoomKey, isAppendMessage, isUnlimitSearch)
                                                                  End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowCentralLogforDays(logs As List(Of UserViewLog), startDate As Date, endDate As Date, Optional userID As Integer = 0, Optional isInsertMessage As Boolean = False, Optional chatRoomKey As String = "", Optional isAppendMessage As Boolean = False, Optional isUnlimitSearch As Boolean = False)
        ' Defaults to the current user; it switches to userID only when UserCollection finds that
        ' user, so an unknown ID silently shows as the current user.
        Dim _userID As Long = _currentUser.UserID
        Dim _name As String = _currentUser.Name
        If userID > 0 Then
            Dim user As LUser = UserCollection.GetUser(userID)
            If user IsNot Nothing Then
                _userID = userID
                _name = user.Name
            End If
        End If

        ' Filtering happens before rendering, using the same form flags that are also passed to
        ' ChatLogList.
        logs = ApplyFilterInServerLog(logs, startDate, endDate, userID, _name)
        Dim log As New ViewLog(_userID, _name, Me, True)

        Dim searchByText As Boolean = IsSearchByText()
        Cursor.Current = Cursors.WaitCursor
        Try
            ' Only insert mode keeps the existing body; append mode clears it here, unlike the
            ' local-table path.
            If Not isInsertMessage Then
                _htmlDocument.body.innerHTML = String.Empty
            End If

            log.IsUnlimited = isUnlimitSearch
            ' Without search text, the links-plus-files combination is passed through. With search
            ' text, that flag is always False and the second argument becomes True.
            If String.IsNullOrEmpty(SearchMsg.Trim) Then
                Dim isLinkOnlyNFile As Boolean = False
                If IsLinkOnly AndAlso IsFileSearch Then
                    isLinkOnlyNFile = True
                End If
                log.ChatLogList(logs, False, True, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, isLinkOnlyNFile)
            Else
                log.ChatLogList(logs, True, True, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, False)
            End If

            AppendBodyClassName("", "centrallog")

            ' Search results go to WebFilterText. Append mode stops after that, but otherwise the
            ' main view below is also rewritten.
            If searchByText Then
                If Not WebFilterText.IsDisposed Then
                    If isAppendMessage Then
                        AppendHtml(log.GetSearchLogList())
                        Return
                    Else
                        WebFilterText.Document.Body.InnerHtml = log.GetSearchLogList()
                        WebFilterText.Document.Window.ScrollTo(0, 0)

                        SearchDisplayNoMessageHistory()
                    End If
                End If
            End If

            ' Insert mode places the list into the existing document without resetting the scroll
            ' or title.
            If isInsertMessage Then
                InsertHtml(log.GetLogList())
                ' Returning here skips the no-history display further down; Finally still
                ' disposes the log, resets the cursor and runs ToggleLoadingLabel.
                Return
            Else
                _htmlDocument.title = "OuputMessenger Log"
                _htmlDocument.body.innerHTML = log.GetLogList()
                webViewLog.Document.Window.ScrollTo(0, 0)
                webViewLog.Document.Focus()
                Invalidate()
            End If

            If searchByText AndAlso Not isAppendMessage Then
                If Not WebFilterText.IsDisposed Then
                    ' After a text search replaces the main view, an empty body or one showing
                    ' only the no-history markup triggers OpenFirstMessage.
                    If _htmlDocument.body.innerHTML Is Nothing OrElse _htmlDocument.body.innerHTML = GetNoMessageHistory() Then
                        OpenFirstMessage()
                    End If
                End If
            End If

            ' Reached only by the full-replace path, because the insert branch and the
            ' search-append branch return earlier.
            DisplayNoMessageHistory()
        Catch ex As System.Exception
            LogData(ex)
        Finally
            ' The ViewLog is disposed here, whereas ShowLogforDays hands its instance back to the
            ' caller.
            If log IsNot Nothing Then
                log.Dispose()
                log = Nothing
            End If

            ' Runs on every exit, including the Returns above, after errors as well as after success.
            Cursor.Current = Cursors.Default
            ' Clears the loading label in the same Finally, so it is hidden on every exit.
            ToggleLoadingLabel(False)
        End Try
    End Sub

End Class
