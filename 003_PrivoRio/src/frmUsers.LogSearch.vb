' Handles dragging files or HTML content onto the user grid and the filtered grid, and pages log
' search results from monthly log tables into the filtered grid. DragEnter inspects HTML content
' and sets the shared isfiledrop flag, and DragOver uses that flag to accept or refuse the drag.
' DragOver also autoscrolls the grid and highlights the hovered row, and DragDrop sends the drop
' to a chat room or a one-to-one chat depending on that row's cell tag. Both search methods walk
' the month tables newest first and carry short months forward in prevuserLogLst until at least 15
' rows exist. They keep monthCnt, SearchLastMessageId and prevtablename between calls so a later
' call resumes after the last shown row, and ResetLogSearch clears that state so the next search
' starts again from the newest month.
Imports System.IO
Imports OM.DragDrop
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.Packet.protocol

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared drop handler for both grids. sender is used late-bound (sender.Item), so the cell is
    ''' read from whichever grid raised the event. Any exception, including a hit test that lands
    ''' outside a row, ends in the catch below and is only logged.
    ''' </summary>
    Private Sub dgvUsers_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvFilterUsers.DragDrop, dgvUsers.DragDrop
        Try
            frmMain.DisableActiveTabBrowserControls(True)
            Dim derObjChatWindow As ChatMaster
            Dim ComingFilePath As String
            Dim rowindex As Short
            Dim cp As Point
            Dim fTmp As String
            Dim iTmp As Integer

            ' An HTML drop is checked before the file list. The part starting at the first
            ' "<html>" tag goes to DD_GetHtmlImages, and its result is stored in FILEDRAG_PATH for
            ' the branch below. A tag at index 0 fails the "> 0" test, so nothing is stored in
            ' that case.
            If e.Data.GetDataPresent(DataFormats.Html) Then
                fTmp = CStr(e.Data.GetData(DataFormats.Html, True))
                iTmp = fTmp.IndexOf("<html>", StringComparison.InvariantCultureIgnoreCase)
                If iTmp > 0 Then
                    FILEDRAG_PATH = DD_GetHtmlImages(fTmp.Substring(iTmp))
                End If
            End If

            ' No Windows file list is present, so only a path left in FILEDRAG_PATH can be sent.
            ' When it is empty or FILE_BLOCK is set, the drop does nothing.
            If (e.Data.GetData(DataFormats.FileDrop) Is Nothing) Then
                If Not FILEDRAG_PATH.Equals("") Then
                    If Not FILE_BLOCK Then
                        ComingFilePath = FILEDRAG_PATH
                        ' The shared path is cleared before it is used, so a later drop cannot
                        ' reuse it, even if the send below fails.
                        FILEDRAG_PATH = String.Empty
                        cp = (CType(sender, DataGridView)).PointToClient(New Point(e.X, e.Y))

                        ' Only one grid is visible at a time, so the visible one decides which
                        ' grid's row index is used. The point was converted from the screen to
                        ' sender's client coordinates.
                        If dgvUsers.Visible Then
                            rowindex = CShort(dgvUsers.HitTest(cp.X, cp.Y).RowIndex)
                        Else
                            rowindex = CShort(dgvFilterUsers.HitTest(cp.X, cp.Y).RowIndex)
                        End If

                        ' A first-column cell tagged "CU" stands for a chat room and is sent by
                        ' its chatroomid. Any other row is treated as a user and looked up by
                        ' UserId.
                        If CType(sender.Item(0, rowindex), TextAndImageCell).Tag = "CU" Then
                            DropFileInChatRoom(CType(sender.Item(0, rowindex), TextAndImageCell).chatroomid, e, ComingFilePath)
                        Else
                            Dim ru As LUser = UserCollection.GetUser(CType(sender.Item(0, rowindex), TextAndImageCell).UserId)
                            ' Nothing is sent when the user is unknown or when the target is the
                            ' signed-in client.
                            If ru Is Nothing OrElse ru.UserId = ExClient.Client().UserId Then Return
                            DragFiletoUserlist(ru, ComingFilePath)
                        End If
                    End If
                End If
                ' This return keeps the HTML path from falling through to the file-list handling
                ' below.
                Exit Sub
            End If

            ' Regular file drop: the same hit test and row routing as above. The chat room
            ' receives the whole event args with an empty path, so it reads the files itself.
            cp = (CType(sender, DataGridView)).PointToClient(New Point(e.X, e.Y))
            If dgvUsers.Visible Then
                rowindex = CShort(dgvUsers.HitTest(cp.X, cp.Y).RowIndex)
            Else
                rowindex = CShort(dgvFilterUsers.HitTest(cp.X, cp.Y).RowIndex)
            End If

            If CType(sender.Item(0, rowindex), TextAndImageCell).Tag = "CU" Then
                DropFileInChatRoom(CType(sender.Item(0, rowindex), TextAndImageCell).chatroomid, e, "")
            Else
                Dim ru As LUser = UserCollection.GetUser(CType(sender.Item(0, rowindex), TextAndImageCell).UserId)
                If ru Is Nothing OrElse ru.UserId = ExClient.Client().UserId Then Return
                ' FILE_BLOCK is checked only after the user lookup, so a blocked drop still needs
                ' a valid target row.
                If FILE_BLOCK Then Return
                Dim arr As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
                For Each filename As String In arr
                    ' Folders in the dropped list are skipped. Each remaining file becomes its own
                    ' transfer.
                    If (File.GetAttributes(filename) And FileAttributes.Directory) = FileAttributes.Directory Then 'If file is directory so we dont send it
                        Continue For
                    End If

                    Dim extArg As ExtendsChatArgs
                    ' When no chat window is open for this user, one is opened and the transfer is
                    ' built with the secure flag False. The else branch reuses the open window,
                    ' takes the secure flag from IsSecureChat, and brings that window to the
                    ' front.
                    If Not ICHAT_TABS.IsChatFormExsits(ru.Key) Then
                        derObjChatWindow = ICHAT_TABS.OpenChatWindow(ru, Nothing, True, False, False, True, False, False, False)
                        extArg = ICHAT_TABS.GetExtendsArg(derObjChatWindow, ru.Key)
                        Dim fileTransferObj As New OM.File.FileTransfer
                        fileTransferObj.Init(ru.JKey, filename, "", False, "", False, "", "", 1, "", False, "", False, "", "", "", "", False, False, False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, False, False, False, False, "", "", False, 0L)
                        ' The chat window, its extended arguments and the initialized FileTransfer
                        ' are handed to a FileWorker. The transfer works from ru.JKey and the full
                        ' file path.
                        Dim fileWorkerObj As New FileWorker(derObjChatWindow, extArg, fileTransferObj, "", False, #1/1/1900#)
                    Else
                        derObjChatWindow = ICHAT_TABS.GetChatForm(ru.Key)
                        extArg = ICHAT_TABS.GetExtendsArg(derObjChatWindow, ru.Key)
                        Dim fileTransferObj As New OM.File.FileTransfer
                        fileTransferObj.Init(ru.JKey, filename, "", False, "", False, "", "", 1, "", False, "", False, "", "", "", "", False, derObjChatWindow.IsSecureChat(extArg), False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, False, False, False, False, "", "", False, 0L)
                        Dim fileWorkerObj As New FileWorker(derObjChatWindow, extArg, fileTransferObj, "", False, #1/1/1900#)
                        ' Only the reused window is activated here. A newly opened window is left
                        ' as OpenChatWindow set it up.
                        SetActiveChatWindow(ru.Key, False)
                    End If
                    ' The recent-tab grid is updated with the file name only, without the folder,
                    ' as sent by the current client's display name.
                    Call ChangeRecentTabUserGrid(ru.Key, True, Path.GetFileName(filename), False, False, True, False, ExClient.Client().Displayname, False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The Move effect is offered for files, HTML and text. For HTML, isfiledrop starts False and
    ''' ends as the result of GetHtmlImages on the part from "&lt;html&gt;" onward. DragOver later
    ''' reads this value.
    ''' </summary>
    Private Sub dgvUsers_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvUsers.DragEnter, dgvFilterUsers.DragEnter
        Try
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effect = DragDropEffects.Move
            ElseIf e.Data.GetDataPresent(DataFormats.Html) Then
                e.Effect = DragDropEffects.Move
                Dim html As String = CStr(e.Data.GetData(DataFormats.Html, True))
                ' isfiledrop is reset on each HTML drag-enter, so a previous drag's result does
                ' not carry over.
                isfiledrop = False
                Dim iTmp As Integer = html.IndexOf("<html>", StringComparison.InvariantCultureIgnoreCase)
                If iTmp > 0 Then
                    isfiledrop = True
                    Dim sKey As String = html.Substring(iTmp)
                    isfiledrop = GetHtmlImages(sKey)
                End If
            ElseIf e.Data.GetDataPresent(DataFormats.Text) Then
                e.Effect = DragDropEffects.Move
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs repeatedly while a drag moves over either grid. It autoscrolls near the edges,
    ''' highlights the row under the cursor for file drops, and accepts or refuses HTML drags using
    ''' isfiledrop.
    ''' </summary>
    Private Sub dgvUsers_DragOver(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvUsers.DragOver, dgvFilterUsers.DragOver
        Try
            frmMain.DisableActiveTabBrowserControls(False)
            Dim gview As DataGridView
            ' The grid is picked by comparing control names, so the right grid is autoscrolled and
            ' hit-tested even when sender is the filtered grid.
            If CType(sender, DataGridView).name.Equals(dgvUsers.Name) Then gview = dgvUsers Else gview = dgvFilterUsers
            Try
                ' A cursor within 40 pixels below the grid's top edge scrolls up one row, and one
                ' within 10 pixels of its bottom edge scrolls down one row. The edges are computed
                ' in screen coordinates through the form. The empty catch ignores the
                ' ArgumentOutOfRangeException raised when the index would move past the first or
                ' last row.
                If (e.Y <= Me.PointToScreen(New Point(gview.Location.X, gview.Location.Y)).Y + 40) Then
                    gview.FirstDisplayedScrollingRowIndex -= 1
                End If
                If (e.Y >= Me.PointToScreen(New Point(gview.Location.X + gview.Width, gview.Location.Y + gview.Height)).Y - 10) Then
                    gview.FirstDisplayedScrollingRowIndex += 1
                End If
            Catch ex As Exception

            End Try

            If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
                Dim cp As Point = CType(sender, DataGridView).PointToClient(New Point(e.X, e.Y))
                Dim ri As Short = CShort(gview.HitTest(cp.X, cp.Y).RowIndex)
                ' A cursor over the header or empty space (row index -1) leaves the effect and
                ' selection unchanged.
                If ri = -1 Then Exit Sub
                e.Effect = DragDropEffects.Move
                ' The first cell of the hovered row is selected and the grid is repainted, so the
                ' user sees which row will receive the file.
                CType(sender, DataGridView).Item(0, ri).Selected = True
                CType(sender, DataGridView).Refresh()
            ElseIf e.Data.GetDataPresent(DataFormats.Html) Then
                ' isfiledrop was set in DragEnter. When it is False, the HTML drag is refused for
                ' the rest of the hover.
                If isfiledrop = False Then
                    e.Effect = DragDropEffects.None
                Else
                    e.Effect = DragDropEffects.Move
                End If
            ElseIf e.Data.GetDataPresent(DataFormats.Text) Then
                e.Effect = DragDropEffects.Move
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Update search log grid according to type
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetLogSearch()
        Try
            ' These fields hold the paging position shared by both search methods. Clearing them
            ' makes the next search start at the newest month with no skipped rows and no carried
            ' rows.
            SearchLastMessageId = ""
            prevtablename = ""
            monthCnt = 0
            lblSearchBottom.Visible = False
            USER_LOG_SELECTED = False
            prevuserLogLst = Nothing
            dgvFilterUsers.Rows.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    'This method will filter log according to searchtext by username
    Public Sub Filterlogbyusername(guser As LUser, searchText As String, displayname As String)
        ' Fills the filtered grid with one page of at least 15 rows for the given user. It reads
        ' month tables from monthCnt onward, so a repeat call without ResetLogSearch continues
        ' where the previous page stopped.
        Dim lastMessageId As String
        Try
            Dim cnt As Integer = 0
            Dim bl As Boolean = False
            Dim dtmaxdate As Date = Now
            Dim ltables As List(Of TableLog) = OMLOGDB.GetAllMonthTablesDescendingOrder()
            ' With no month tables there is nothing to search, and the grid and paging state are
            ' left unchanged.
            If ltables Is Nothing OrElse ltables.Count = 0 Then Exit Sub
            USER_LOG_SELECTED = True
            While (monthCnt < ltables.Count)
                Dim resultusr As List(Of UserViewLog)
                Dim fromDate As Date
                Dim toDate As Date
                If ltables.Count > 0 AndAlso monthCnt < ltables.Count Then
                    ' A month table name such as "M199001" becomes "199001", which gives a range
                    ' from 1990-01-01 to 1990-01-31 (the first of the next month minus one day).
                    ' Replace removes every "M" in the name, not only the leading one.
                    Dim tablename = ltables.Item(monthCnt).MonthTableName.Replace("M", "") '199001
                    dtmaxdate = OM.Common.Modcommon.ToDateTime($"{tablename.Substring(0, 4)}-{tablename.Substring(4, 2)}-1")
                    fromDate = dtmaxdate
                    toDate = dtmaxdate.AddMonths(1).AddDays(-1)
                End If

                If displayname Is Nothing Then displayname = String.Empty
                resultusr = OMLOGDB.GetLogAnnforDate(ltables.Item(monthCnt).MonthTableName, fromDate, toDate, searchText, UserID(guser.Key), displayname, False, False, False, "", False, False, False, False, False, False, False)

                ' A Nothing result moves on to the next month without touching the carried rows.
                If resultusr Is Nothing Then
                    monthCnt += 1
                    Continue While
                End If

                ' Each month's rows are reversed from the order the query returned them. Edit
                ' records with an empty message are then dropped and are not counted toward the
                ' 15-row page.
                resultusr.Reverse()
                resultusr = resultusr.Where(Function(m) Not (m.IsEdit AndAlso String.IsNullOrEmpty(m.Message))).ToList()
                Dim totalRecords As Integer
                If prevuserLogLst IsNot Nothing Then
                    totalRecords = prevuserLogLst.Count + resultusr.Count
                Else
                    totalRecords = resultusr.Count
                End If

                ' Rows from months that together hold fewer than 15 rows are carried forward in
                ' prevuserLogLst and are not shown yet. The grid is filled only once this month
                ' plus the carried rows reach 15.
                If totalRecords >= 15 Then
                    If USER_LOG_SELECTED = False Then dgvFilterUsers.Rows.Clear()
                    If prevuserLogLst IsNot Nothing AndAlso prevuserLogLst.Count > 0 Then
                        ' Here the carried rows come from newer months, so they go in front of
                        ' this month's rows.
                        resultusr.InsertRange(0, prevuserLogLst)
                        prevuserLogLst.Clear()
                    End If

                    For Each rec In resultusr
                        ' When resuming in the same month table as the previous page, rows are
                        ' skipped up to and including the row whose id matches
                        ' SearchLastMessageId. After that, every row is added until 15 are shown.
                        ' Example: a month with 20 rows shows rows 1–15 on the first call. The
                        ' next call matches row 15, adds rows 16–20, then continues into older
                        ' months.
                        If bl = False AndAlso Not SearchLastMessageId.Equals("") AndAlso ltables.Item(monthCnt).MonthTableName.Equals(prevtablename) Then
                            If SearchLastMessageId.Equals(rec.MessageID) Then
                                bl = True
                            End If
                        Else
                            cnt += 1
                            AddFilterLogToGrid(guser, rec)
                            lastMessageId = rec.MessageID
                            If cnt >= 15 Then Exit For
                        End If
                    Next

                    ' The last shown id and its table are saved as the resume point for the next
                    ' call.
                    If cnt > 0 Then
                        SearchLastMessageId = lastMessageId
                        prevtablename = ltables.Item(monthCnt).MonthTableName
                    End If
                    ' A full page returns without advancing monthCnt, so the next call queries
                    ' this same month again and relies on the skip logic above.
                    If cnt >= 15 Then Exit Sub
                Else
                    ' A month below the threshold is appended to the carried rows, or becomes the
                    ' carried list if none exists yet.
                    If prevuserLogLst IsNot Nothing Then
                        prevuserLogLst.AddRange(resultusr)
                    Else
                        prevuserLogLst = resultusr
                    End If
                End If
                monthCnt += 1
            End While

            ' After the oldest month, whatever is still carried is shown in full, even when it is
            ' fewer than 15 rows.
            If prevuserLogLst IsNot Nothing AndAlso prevuserLogLst.Count > 0 Then
                For Each message In prevuserLogLst
                    cnt += 1
                    AddFilterLogToGrid(guser, message)
                    lastMessageId = message.MessageID
                Next
                prevuserLogLst.Clear()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    'This method will filter log according to searchtext
    Public Sub FilterlogbySearchtext(Optional scroll As Boolean = False)
        ' Runs the search typed in the main form and fills the filtered grid, one page of 15 rows
        ' per call for month-by-month searches. A day-range search fills the grid with all matches
        ' in one call. scroll is True when the call loads the next page.
        Dim lastMessageId As String
        Dim fromDate As Date
        Dim toDate As Date
        Dim creatorId As Long
        Dim isFile As Boolean
        Dim isAnnouncement As Boolean
        Dim isGroupChat As Boolean
        Dim isStarredMsg As Boolean
        Dim isLink As Boolean
        Dim isAudioVideo As Boolean
        Dim isWordExcelPdf As Boolean
        Dim isImage As Boolean
        Dim isBoldHashTag As Boolean
        Dim isPoll As Boolean
        Dim searchbyday As Boolean = False
        Try
            Dim searchText As String = String.Empty
            Dim advsearchCollxn As AdvancedSearchAttributes = Nothing
            Dim userKey As String = String.Empty
            Dim displayname As String = String.Empty
            Dim cnt As Integer = 0
            Dim bl As Boolean = False
            Dim dtmaxdate As Date = Now
            Dim isAllFileSearch As Boolean
            Dim searchType As String = String.Empty
            Dim days As String

            Dim searchedText As String = frmMain.GetSearchText()
            ' Text starting with a quote or a parenthesis is a light search, which uses only its
            ' message text. Every other filter stays at its default of False or empty, and
            ' creatorId stays 0.
            If searchedText.StartsWith("""") OrElse searchedText.StartsWith("(") Then
                'Light search
                advsearchCollxn = StringHelper.GetAdvancedLightSearchAttributes(searchedText)
                If advsearchCollxn IsNot Nothing AndAlso Not String.IsNullOrEmpty(advsearchCollxn.Message) Then
                    searchText = advsearchCollxn.Message
                End If
            Else
                'Adv search
                advsearchCollxn = StringHelper.GetAdvancedSearchAttributes(searchedText, False)
                searchText = advsearchCollxn.Message
                displayname = advsearchCollxn.DisplayName
                userKey = advsearchCollxn.UserKey
                isFile = advsearchCollxn.IsFile
                isAnnouncement = advsearchCollxn.IsAnnoucement
                isGroupChat = advsearchCollxn.IsGroupChat
                isStarredMsg = advsearchCollxn.IsStarredMsg
                isImage = advsearchCollxn.IsImage
                isWordExcelPdf = advsearchCollxn.IsWordexcelpdf
                isLink = advsearchCollxn.IsLink
                isAudioVideo = advsearchCollxn.IsAudioVideo
                isAllFileSearch = advsearchCollxn.IsAllFile
                isPoll = advsearchCollxn.IsPoll

                ' Image, document and all-file searches also imply the file filter. The all-file
                ' search additionally includes links.
                If isImage OrElse isWordExcelPdf OrElse isAllFileSearch Then
                    isFile = True
                    If isAllFileSearch Then
                        isLink = True
                    End If
                End If

                days = advsearchCollxn.Days
                searchType = advsearchCollxn.Type
                searchbyday = Not String.IsNullOrEmpty(days)

                ' A day-range search is done in a single call, so a scroll request for more rows
                ' does nothing.
                If searchbyday Then
                    'Skip
                    If scroll Then Exit Sub

                    ' Text in parentheses is read as a custom range by GetCustomDateRange.
                    ' Otherwise it is a day count: "7" gives d = 6, so the range runs from six
                    ' days ago to today. "1", "2" or text that does not parse all give d = 1,
                    ' which is yesterday to today.
                    If days.Contains("(") AndAlso days.Contains(")") Then
                        StringHelper.GetCustomDateRange(days, fromDate, toDate)
                    Else
                        Dim d As Integer
                        Integer.TryParse(days, d)
                        d = d - 1
                        If d < 1 Then d = 1
                        fromDate = Date.Today.AddDays(-d)
                        toDate = Date.Today
                    End If
                End If
            End If
            ' creatorId stays 0 when no user has this display name.
            Dim user As LUser = UserCollection.GetUserByName(displayname)
            If user IsNot Nothing Then creatorId = user.UserId
            Dim ltables As List(Of TableLog) = OMLOGDB.GetAllMonthTablesDescendingOrder()
            ' The first call of a search shows label code "S". Later calls show "B" only while
            ' loading more rows by scrolling.
            If USER_LOG_SELECTED = False Then
                USER_LOG_SELECTED = True
                PressEnterLabelSearchLog("S")
            Else
                If scroll Then PressEnterLabelSearchLog("B")
            End If

            If displayname Is Nothing Then displayname = String.Empty
            If ltables IsNot Nothing Then
                While monthCnt < ltables.Count
                    Dim resultusr As List(Of UserViewLog)
                    Dim newresult As List(Of UserViewLog)

                    ' The month range is taken from the table name only for month-by-month
                    ' searches. Day searches keep the range set above.
                    If searchbyday = False AndAlso ltables.Count > 0 AndAlso monthCnt < ltables.Count Then
                        Dim tablename = ltables.Item(monthCnt).MonthTableName.Replace("M", "") '199001
                        dtmaxdate = OM.Common.Modcommon.ToDateTime($"{tablename.Substring(0, 4)}-{tablename.Substring(4, 2)}-1")
                        fromDate = dtmaxdate
                        toDate = dtmaxdate.AddMonths(1).AddDays(-1)
                    End If

                    If searchbyday Then
                        resultusr = New List(Of UserViewLog)
                        Dim tmaxdate = toDate
                        ' Walks back month by month from toDate while its month is at or after
                        ' fromDate's month. Example: for Mar 28 to Apr 3, the April table and then
                        ' the March table are queried, and February stops the loop. Each month is
                        ' reversed and appended, so newer months come first.
                        While DateDiff(DateInterval.Month, tmaxdate.Date, fromDate.Date) <= 0
                            Dim tName = OMLOGDB.CTableName(tmaxdate)
                            ' A userKey containing "conference" is searched as a room log. Any
                            ' other key goes through the query filtered by creator and display
                            ' name.
                            If userKey.Contains("conference") Then
                                newresult = OMLOGDB.GetLogRoomforDate(tName, fromDate, toDate, searchText, userKey, isFile,
                                                                      False, False, searchType, isStarredMsg, isLink, isImage,
                                                                      isWordExcelPdf, isAudioVideo, isPoll, False)
                            Else
                                newresult = OMLOGDB.GetLogAnnforDate(tName, fromDate, toDate, searchText, creatorId,
                                                                     displayname, isFile, isAnnouncement, isGroupChat,
                                                                     searchType, isStarredMsg, isLink, isImage,
                                                                     isWordExcelPdf, isAudioVideo, isPoll, False)
                            End If

                            If newresult IsNot Nothing AndAlso newresult.Count > 0 Then
                                newresult.Reverse()
                                resultusr.AddRange(newresult)
                            End If

                            tmaxdate = tmaxdate.AddMonths(-1)
                        End While
                    Else
                        If userKey.Contains("conference") Then
                            resultusr = OMLOGDB.GetLogRoomforDate(ltables(monthCnt).MonthTableName, fromDate, toDate, searchText,
                                                                  userKey, isFile, False, False, searchType, isStarredMsg,
                                                                  isLink, isImage, isWordExcelPdf, isAudioVideo, isPoll, isBoldHashTag)
                        Else
                            resultusr = OMLOGDB.GetLogAnnforDate(ltables(monthCnt).MonthTableName, fromDate, toDate,
                                                                 searchText, creatorId, displayname, isFile, isAnnouncement,
                                                                 isGroupChat, searchType, isStarredMsg, isLink, isImage,
                                                                 isWordExcelPdf, isAudioVideo, isPoll, isBoldHashTag)
                        End If

                        If resultusr IsNot Nothing Then
                            resultusr.Reverse()
                        End If
                    End If

                    If resultusr IsNot Nothing Then
                        resultusr = resultusr.Where(Function(m) Not (m.IsEdit AndAlso String.IsNullOrEmpty(m.Message))).ToList()
                        Dim totalRecords As Integer
                        If prevuserLogLst IsNot Nothing Then
                            totalRecords = prevuserLogLst.Count + resultusr.Count
                        Else
                            totalRecords = resultusr.Count
                        End If

                        ' A day search always fills the grid, and its rows are never capped at 15.
                        If totalRecords >= 15 OrElse searchbyday Then
                            If USER_LOG_SELECTED = False Then dgvFilterUsers.Rows.Clear()
                            If prevuserLogLst IsNot Nothing AndAlso prevuserLogLst.Count > 0 Then
                                resultusr.InsertRange(0, prevuserLogLst)
                                prevuserLogLst.Clear()
                            End If

                            For Each rec In resultusr

                                ' This is the same resume rule as in Filterlogbyusername: rows in
                                ' the previously shown table are skipped up to and including
                                ' SearchLastMessageId.
                                If bl = False AndAlso Not SearchLastMessageId.Equals("") AndAlso ltables.Item(monthCnt).MonthTableName.Equals(prevtablename) Then
                                    If SearchLastMessageId.Equals(rec.MessageID) Then bl = True
                                Else
                                    cnt += 1
                                    AddFilterLogSearchToGrid(rec)
                                    lastMessageId = rec.MessageID
                                    If searchbyday = False AndAlso cnt >= 15 Then
                                        HidePressEnterLabelSearchLog(scroll)
                                        Exit For
                                    End If
                                End If
                            Next

                            ' Only month-by-month searches record a resume point. Reaching 15 rows
                            ' jumps to ShowResult without advancing monthCnt.
                            If searchbyday = False Then
                                If cnt > 0 Then
                                    SearchLastMessageId = lastMessageId
                                    prevtablename = ltables.Item(monthCnt).MonthTableName
                                End If
                                If cnt >= 15 Then
                                    GoTo ShowResult
                                End If
                            End If
                        Else
                            If prevuserLogLst IsNot Nothing Then
                                prevuserLogLst.AddRange(resultusr)
                            Else
                                prevuserLogLst = resultusr
                            End If
                        End If
                    End If

                    ' The day-range query already covered every month it needed, so the month loop
                    ' ends after this first pass.
                    If searchbyday Then
                        GoTo ShowResult
                    End If
                    monthCnt += 1
                End While

ShowResult:
                ' Once every month table is used, carried rows are flushed, the label is hidden,
                ' and code "M" is shown if nothing matched. The code also takes this branch when
                ' the table list is empty.
                If monthCnt >= ltables.Count Then
                    If prevuserLogLst IsNot Nothing AndAlso prevuserLogLst.Count > 0 Then
                        For Each message In prevuserLogLst
                            cnt += 1
                            AddFilterLogSearchToGrid(message)
                            lastMessageId = message.MessageID
                        Next
                        prevuserLogLst.Clear()
                    End If
                    HidePressEnterLabelSearchLog(scroll)
                    If dgvFilterUsers.Rows.Count = 0 Then PressEnterLabelSearchLog("M")
                Else
                    If dgvFilterUsers.Rows.Count = 0 Then
                        PressEnterLabelSearchLog("M")
                    ElseIf lblNouser.Tag = "M" OrElse searchbyday Then
                        HidePressEnterLabelSearchLog(scroll)
                    ElseIf monthCnt < ltables.Count Then
                        If CheckScrollbarShowing(dgvFilterUsers) = False Then CheckRowsAndShowMoreLabel()
                    End If
                End If

            Else
                ' With no month table list, label code "M" is shown and the grid is left
                ' unchanged.
                PressEnterLabelSearchLog("M")
                Exit Sub
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
