' Handles drag-and-drop of files, dragged HTML content or text onto the two user grids, and pages
' search results from month-based log tables into the filter grid. DragEnter decides whether an
' HTML drag carries usable images and stores that in isfiledrop; DragOver reads it to accept or
' refuse the drag. DragDrop then sends each dropped file to a chat room or to a single user's chat
' window. The two log search methods share paging state (monthCnt, SearchLastMessageId,
' prevtablename, prevuserLogLst) between calls so each call appends the next block of up to 15
' rows, and ResetLogSearch clears that state.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports OM
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.OMDB.SqlLite
Imports OM.Packet.protocol

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both grids share this handler, so sender is the grid that received the drop. Any exception,
    ''' including an OverflowException when a RowIndex does not fit in a Short, is caught and logged
    ''' by the outer Catch.
    ''' </summary>
    Private Sub dgvUsers_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) _
        Handles dgvUsers.DragDrop, dgvFilterUsers.DragDrop
        Try

            ' DragOver calls the same method with False, so the browser controls are switched back
            ' and forth as the drag moves and then drops.
            frmMain.DisableActiveTabBrowserControls(True)
            If e.Data.GetDataPresent(DataFormats.Html) Then

                Dim startTag As String = "<html>"

                Dim html As String = CStr(e.Data.GetData(DataFormats.Html, True))

                ' The HTML clipboard format puts a text header before the markup, so only the part
                ' from the first "<html>" tag onward is passed on. A tag found at position 0, or
                ' not found at all, leaves FILEDRAG_PATH unchanged.
                Dim htmlstartidx As Integer = html.ToString().IndexOf(startTag, StringComparison.InvariantCultureIgnoreCase)
                If (htmlstartidx > 0) Then
                    Dim htmlText As String = html.ToString().Substring(htmlstartidx)
                    ' Whatever DD_GetHtmlImages returns is kept in FILEDRAG_PATH, and the branch
                    ' below uses it when the drop has no file list.
                    FILEDRAG_PATH = DD_GetHtmlImages(htmlText)
                End If
            End If

            ' With no FileDrop list, the only thing that can be sent is the path taken from the
            ' HTML above. An empty FILEDRAG_PATH means nothing happens.
            If e.Data.GetData(DataFormats.FileDrop) Is Nothing Then ' user dropped test or link or image etc

                Dim path As String = "", index As Int16
                Dim p As Point
                If Not FILEDRAG_PATH.Equals("") Then
                    If Not FILE_BLOCK Then

                        path = FILEDRAG_PATH
                        ' The shared path is cleared before it is sent, so a later drop cannot
                        ' send the same file again.
                        FILEDRAG_PATH = String.Empty
                        ' The drop point comes in screen coordinates and must be converted to grid
                        ' client coordinates before the hit test. Only the visible grid is tested.
                        p = CType(sender.PointToClient(New Point(e.X, e.Y)), Point)
                        If dgvUsers.Visible Then
                            index = CType(dgvUsers.HitTest(p.X, p.Y).RowIndex, Short)
                        Else
                            index = CType(dgvFilterUsers.HitTest(p.X, p.Y).RowIndex, Short)
                        End If

                        ' Column 0 holds a TextAndImageCell. A Tag of "CU" sends the drop to that
                        ' row's chatroomid, and any other Tag looks up a single user by the cell's
                        ' UserId.
                        If CType(sender.Item(0, index), TextAndImageCell).Tag = "CU" Then


                            DropFileInChatRoom(CType(sender.Item(0, index), TextAndImageCell).chatroomid, e, path)


                        Else

                            'primary user
                            Dim luser = UserCollection.GetUser(CType(sender.Item(0, index), TextAndImageCell).UserId)
                            ' A row with no known user, or the signed-in user's own row, ends the
                            ' drop without sending anything.
                            If luser Is Nothing OrElse luser.UserId = Client().UserId Then Exit Sub

                            DragFiletoUserlist(luser, path)

                        End If

                    End If
                End If

            Else

                ' This is the same hit test as the branch above, repeated for a real file drop.
                Dim p As Point = CType(sender.PointToClient(New Point(e.X, e.Y)), Point)

                Dim index As Int16
                If dgvUsers.Visible Then
                    index = CType(dgvUsers.HitTest(p.X, p.Y).RowIndex, Short)
                Else
                    index = CType(dgvFilterUsers.HitTest(p.X, p.Y).RowIndex, Short)
                End If

                If CType(sender.Item(0, index), TextAndImageCell).Tag = "CU" Then

                    'chatroom user
                    DropFileInChatRoom(CType(sender.Item(0, index), TextAndImageCell).chatroomid, e, "")

                Else
                    'primary user
                    Dim luser = UserCollection.GetUser(CType(sender.Item(0, index), TextAndImageCell).UserId)

                    If luser Is Nothing OrElse luser.UserId = Client().UserId Then Exit Sub

                    ' In this branch FILE_BLOCK is checked only after a user is found. A chat-room
                    ' drop above still goes through when it is set.
                    If FILE_BLOCK Then Exit Sub

                    Dim oFile() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
                    For Each s As String In oFile

                        ' Folders in the dropped list are skipped, and only plain files are sent,
                        ' one transfer for each file.
                        If (System.IO.File.GetAttributes(s) And FileAttributes.Directory) = FileAttributes.Directory Then
                            'do nothing
                        Else

                            Dim chatForm As ChatMaster
                            Dim chatArgs As ExtendsChatArgs

                            ' If no chat window is open for the user, one is opened and the
                            ' transfer starts in it. Otherwise the existing window is reused and
                            ' brought to the front.
                            If Not ICHAT_TABS.IsChatFormExsits(luser.Key) Then

                                chatForm = ICHAT_TABS.OpenChatWindow(luser, Nothing, True, False)
                                chatArgs = ICHAT_TABS.GetExtendsArg(chatForm, luser.Key)

                                Dim transfer As New OM.File.FileTransfer()
                                ' This shorter Init call leaves the remaining parameters at their
                                ' defaults. Unlike the existing-window branch below, it does not
                                ' pass the chat's secure flag.
                                transfer.Init(luser.JKey, s, "", False,, False, "", "", 1)
                                Dim fileitem As New FileWorker(chatForm, chatArgs, transfer, "", False)

                            Else

                                chatForm = ICHAT_TABS.GetChatForm(luser.Key)
                                chatArgs = ICHAT_TABS.GetExtendsArg(chatForm, luser.Key)

                                Dim transfer As New OM.File.FileTransfer()
                                ' The last argument passes whether the already open chat is
                                ' secure, so the transfer follows that chat's mode.
                                transfer.Init(luser.JKey, s, "", False, "", False, "", "", 1, "", False, "", False, "", "", "", "", False, chatForm.IsSecureChat(chatArgs))
                                Dim fileitem As New FileWorker(chatForm, chatArgs, transfer, "", False)

                                SetActiveChatWindow(luser.Key)

                            End If

                            ' Each file sent also updates the user's entry in the recent tab,
                            ' using the file name and the signed-in user's display name.
                            ChangeRecentTabUserGrid(luser.Key, True, System.IO.Path.GetFileName(s), False, False, True, False, Client().Displayname)

                        End If

                    Next

                End If


            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the drop effect to Move for file, HTML or text data. For HTML it also works out whether
    ''' the drag carries images that can be dropped.
    ''' </summary>
    Private Sub dgvUsers_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) _
        Handles dgvUsers.DragEnter, dgvFilterUsers.DragEnter
        Try

            If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
                e.Effect = DragDropEffects.Move
            ElseIf e.Data.GetDataPresent(DataFormats.Html) Then
                e.Effect = DragDropEffects.Move

                Dim startTag As String = "<html>"

                Dim html As String = CStr(e.Data.GetData(DataFormats.Html, True))


                ' The flag is reset first so that the result from an earlier drag cannot carry
                ' over when the HTML has no "<html>" tag past position 0.
                isfiledrop = False
                Dim htmlstartidx As Integer = html.ToString().IndexOf(startTag, StringComparison.InvariantCultureIgnoreCase)
                If (htmlstartidx > 0) Then
                    isfiledrop = True
                    Dim htmlText As String = html.ToString().Substring(htmlstartidx)
                    ' DragOver uses isfiledrop to decide whether an HTML drag is accepted.
                    isfiledrop = GetHtmlImages(htmlText)
                End If

            ElseIf e.Data.GetDataPresent(DataFormats.Text) Then
                e.Effect = DragDropEffects.Move
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Scrolls the grid automatically near its edges, highlights the target row for file drags, and
    ''' refuses HTML drags that DragEnter found unusable.
    ''' </summary>
    Private Sub dgvUsers_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) _
        Handles dgvUsers.DragOver, dgvFilterUsers.DragOver
        Try

            frmMain.DisableActiveTabBrowserControls(False)

            Dim objDgv As DataGridView

            ' The grid is chosen by comparing the sender's name, so both grids share one handler.
            If sender.name.Equals(dgvUsers.Name) Then
                objDgv = dgvUsers
            Else
                objDgv = dgvFilterUsers
            End If

            ' e.Y is in screen coordinates, so the grid's corners are converted to screen
            ' coordinates too. A pointer within 40 pixels of the top scrolls up one row, and
            ' within 10 pixels of the bottom scrolls down one row. The empty Catch absorbs the
            ' exception DataGridView throws when the first displayed row would move past the first
            ' or last row.
            Try
                If e.Y <= PointToScreen(New Point(objDgv.Location.X, objDgv.Location.Y)).Y + 40 Then
                    objDgv.FirstDisplayedScrollingRowIndex -= 1
                End If

                If e.Y >= PointToScreen( _
                    New Point(objDgv.Location.X + objDgv.Width, _
                              objDgv.Location.Y + objDgv.Height)).Y - 10 Then
                    objDgv.FirstDisplayedScrollingRowIndex += 1
                End If
            Catch ex As Exception

            End Try


            If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
                Dim p As Point = CType(sender.PointToClient(New Point(e.X, e.Y)), Point)
                ' When the pointer is not over a row the hit test gives -1, and the handler
                ' returns without changing the effect or selection.
                Dim index As Int16 = CType(objDgv.HitTest(p.X, p.Y).RowIndex, Short)
                If index = -1 Then
                    Exit Sub
                End If
                e.Effect = DragDropEffects.Move
                ' Selecting the first cell of the hovered row shows the user which row the file
                ' will be dropped on.
                sender(0, index).Selected = True
                sender.Refresh()


            ElseIf e.Data.GetDataPresent(DataFormats.Html) Then

                ' The HTML case depends entirely on the flag set in DragEnter.
                If Not isfiledrop Then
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
    ''' Clears the paging state shared by the two log search methods and empties the filter grid.
    ''' After this, the next search starts again from the newest month table with no carried-over
    ''' rows.
    ''' </summary>
    Public Sub ResetLogSearch()
        Try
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



    ''' <summary>
    ''' Loads one page of log entries for guser, walking month tables from newest to oldest. It
    ''' stops once 15 rows have been added, and it keeps its position in the shared fields so the
    ''' next call continues from there.
    ''' </summary>
    Public Sub Filterlogbyusername(guser As LUser, ByVal searchText As String, displayname As String)
        Try
            Dim lastMsgid As String
            Dim CntMsg As Integer = 0
            Dim stopLoad As Boolean = False

            Dim m_StartMonthSearch As DateTime = Now

            ' The tables come newest first, so monthCnt, which survives across calls, is an index
            ' into this order. If there are no tables, the search exits before USER_LOG_SELECTED
            ' is set.
            Dim tableMLst As List(Of TableLog) = OMLOGDB.GetAllMonthTablesDescendingOrder()

            If tableMLst Is Nothing OrElse tableMLst.Count = 0 Then Exit Sub

            USER_LOG_SELECTED = True

            Dim iccekt As Integer
            While monthCnt < tableMLst.Count
                Dim TableName As String
                Dim m_StartSearch As DateTime
                Dim m_EndSearch As DateTime

                If tableMLst.Count > 0 AndAlso monthCnt < tableMLst.Count Then
                    ' The name with "M" removed is read as four year digits and then two month
                    ' digits. The search covers day 1 of that month through
                    ' AddMonths(1).AddDays(-1), the month's last day.
                    TableName = tableMLst(monthCnt).MonthTableName.Replace("M", "")
                    m_StartMonthSearch = ToDateTime(String.Format("{0}-{1}-1", TableName.Substring(0, 4), TableName.Substring(4, 2)))

                    'this start search is first day of month
                    m_StartSearch = m_StartMonthSearch
                    'Find last date of that month
                    m_EndSearch = m_StartMonthSearch.AddMonths(1).AddDays(-1)
                End If
                If displayname Is Nothing Then displayname = String.Empty

                Dim userLogLst As List(Of UserViewLog) = OMLOGDB.GetLogAnnforDate(tableMLst(monthCnt).MonthTableName, m_StartSearch, m_EndSearch, searchText, UserID(guser.Key), displayname)
                If userLogLst IsNot Nothing Then

                    ' The list is reversed before rows are added to the grid. Edited entries with
                    ' an empty message are then dropped.
                    userLogLst.Reverse()
                    userLogLst = (From m1 In userLogLst
                                  Where Not (m1.IsEdit AndAlso
                                        String.IsNullOrEmpty(m1.Message))).ToList()

                    If prevuserLogLst IsNot Nothing Then
                        ' Rows held back from earlier thin months are counted together with this
                        ' month's rows to decide whether a page can be filled.
                        iccekt = prevuserLogLst.Count + userLogLst.Count
                    Else
                        iccekt = (userLogLst.Count)
                    End If

                    ' Example: with 6 held-back rows and 10 new rows the total is 16, so the
                    ' held-back rows are put at the front and the combined list is written out.
                    ' With a total of 14, the rows are only held back and the next month is read.
                    If iccekt >= 15 Then
                        If USER_LOG_SELECTED = False Then
                            dgvFilterUsers.Rows.Clear()
                        End If

                        If prevuserLogLst IsNot Nothing AndAlso prevuserLogLst.Count > 0 Then
                            userLogLst.InsertRange(0, prevuserLogLst)
                            prevuserLogLst.Clear()
                        End If

                        For Each user As UserViewLog In userLogLst
                            ' On the first page, or in a table other than the last one paged,
                            ' every row is added. In the same table, rows are skipped until the
                            ' stored last message ID is seen, and stopLoad then lets the rows
                            ' after it through.
                            If stopLoad OrElse SearchLastMessageId.Equals("") OrElse
                                Not tableMLst(monthCnt).MonthTableName.Equals(prevtablename) Then
                                CntMsg += 1
                                AddFilterLogToGrid(guser, user)
                                lastMsgid = user.MessageID
                                If CntMsg >= 15 Then
                                    Exit For
                                End If
                            Else
                                If SearchLastMessageId.Equals(user.MessageID) Then
                                    stopLoad = True
                                End If
                            End If
                        Next
                        ' The last added message and its table are saved so the next call can
                        ' resume right after it.
                        If CntMsg > 0 Then
                            SearchLastMessageId = lastMsgid
                            prevtablename = tableMLst(monthCnt).MonthTableName
                        End If

                        ' A full page ends the call without incrementing monthCnt, so the next
                        ' call reads the same table again and skips up to SearchLastMessageId.
                        If CntMsg < 15 Then
                        Else
                            Exit Sub
                        End If

                    Else
                        ' If there are too few rows for a page, they are held in prevuserLogLst
                        ' and added to the front of a later month's rows.
                        If prevuserLogLst IsNot Nothing Then
                            prevuserLogLst.AddRange(userLogLst)
                        Else
                            prevuserLogLst = userLogLst
                        End If

                    End If
                End If

                monthCnt += 1
            End While

            ' When every table has been read, any rows still held back are added, even if that
            ' makes fewer than 15.
            If prevuserLogLst IsNot Nothing AndAlso prevuserLogLst.Count > 0 Then
                For Each user As UserViewLog In prevuserLogLst
                    CntMsg += 1
                    AddFilterLogToGrid(guser, user)
                    lastMsgid = user.MessageID
                Next
                prevuserLogLst.Clear()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the main log search from the text in frmMain. It pages through month tables 15 rows at
    ''' a time, or loads a whole date range in one pass, and it updates the status label under the
    ''' grid.
    ''' </summary>
    Public Sub FilterlogbySearchtext(Optional scroll As Boolean = False)

        Try
            Dim lastMsgid As String
            Dim CntMsg As Integer = 0
            Dim stopLoad As Boolean = False
            Dim m_StartMonthSearch As DateTime = Now

            Dim tableMLst As List(Of TableLog)
            Dim userLogLst As List(Of UserViewLog)
            Dim tlguserId As Long
            Dim advanceSearch As String = frmMain.GetSearchText()

            Dim searchAttr As AdvancedSearchAttributes

            Dim searchText As String = String.Empty
            Dim displayname As String = String.Empty
            Dim Days As String
            Dim israngeQuery As Boolean
            Dim m_StartSearch As DateTime
            Dim m_EndSearch As DateTime
            Dim Userkey As String = String.Empty
            Dim tlguser As LUser
            Dim isfile As Boolean
            Dim isannouce As Boolean
            Dim isgroupchat As Boolean
            Dim searchtype As String = String.Empty
            Dim starredMsg As Boolean
            Dim isimage As Boolean
            Dim isWordExcelPdf As Boolean
            Dim isLink As Boolean
            Dim isAudioVideo As Boolean
            Dim isAllFile As Boolean
            Dim ispoll As Boolean
            Dim isEdit As Boolean

            ' Text starting with a double quote or "(" is parsed by the light parser, which only
            ' supplies message text. Any other text is parsed into a full set of filters.
            If advanceSearch.StartsWith(Chr(34)) OrElse advanceSearch.StartsWith("(") Then
                searchAttr = GetAdvancedLightSearchAttributes(advanceSearch)

                If searchAttr IsNot Nothing AndAlso
                    Not String.IsNullOrEmpty(searchAttr.Message) Then
                    searchText = searchAttr.Message
                End If
            Else
                searchAttr = GetAdvancedSearchAttributes(advanceSearch, isChatSearch:=False)


                searchText = searchAttr.Message
                displayname = searchAttr.DisplayName

                Userkey = searchAttr.UserKey

                isfile = searchAttr.IsFile
                isannouce = searchAttr.IsAnnoucement
                isgroupchat = searchAttr.IsGroupChat
                starredMsg = searchAttr.IsStarredMsg
                isimage = searchAttr.IsImage
                isWordExcelPdf = searchAttr.IsWordexcelpdf
                isLink = searchAttr.IsLink
                isAudioVideo = searchAttr.IsAudioVideo
                isAllFile = searchAttr.IsAllFile
                ispoll = searchAttr.IsPoll
                ' The image, document and all-file filters also turn on the general file filter.
                ' The all-file filter turns on links as well.
                If isimage OrElse isWordExcelPdf OrElse isAllFile Then
                    isfile = True
                    If isAllFile Then
                        isLink = True
                    End If
                End If
                Days = searchAttr.Days
                searchtype = searchAttr.Type

                ' A Days value turns the search into a range query that loads everything at once.
                ' A scroll request then has nothing more to load, so it returns early.
                israngeQuery = Not String.IsNullOrEmpty(Days)
                If israngeQuery Then
                    If scroll Then
                        Exit Sub
                    End If
                    If Days.Contains("(") AndAlso Days.Contains(")") Then
                        GetCustomDateRange(Days, m_StartSearch, m_EndSearch)
                    Else
                        Dim intdays As Integer
                        ' Example: Days "7" gives 6, so the search runs from six days ago to
                        ' today. Days "1", or text that does not parse (which leaves 0), is raised
                        ' to 1, which covers yesterday and today.
                        Integer.TryParse(Days, intdays)
                        intdays -= 1 'for search 1 = 0 that is today
                        If intdays < 1 Then intdays = 1

                        m_StartSearch = (Date.Today.AddDays(-intdays))
                        m_EndSearch = (Date.Today)
                    End If

                End If
            End If

            ' If no user has that display name, tlguserId stays 0.
            tlguser = UserCollection.GetUserByName(displayname)
            If tlguser IsNot Nothing Then
                tlguserId = tlguser.UserId
            End If

            tableMLst = OMLOGDB.GetAllMonthTablesDescendingOrder()

            ' The first search after a reset shows the "S" label and marks a search as active. A
            ' later scroll call shows "B" instead.
            If USER_LOG_SELECTED = False Then
                USER_LOG_SELECTED = True
                PressEnterLabelSearchLog("S")
            ElseIf scroll Then
                PressEnterLabelSearchLog("B")
            End If
            If displayname Is Nothing Then displayname = String.Empty
            If tableMLst Is Nothing Then
                PressEnterLabelSearchLog("M")
                Exit Sub
            End If

            While monthCnt < tableMLst.Count

                Dim TableName As String

                'This start search is first day of month
                'Find last date of that month

                If Not israngeQuery AndAlso tableMLst.Count > 0 AndAlso monthCnt < tableMLst.Count Then
                    ' This is skipped for range queries so the dates computed from Days are kept.
                    ' Otherwise the range is the whole month of the current table.
                    TableName = tableMLst(monthCnt).MonthTableName.Replace("M", "")
                    m_StartMonthSearch = ToDateTime(String.Format("{0}-{1}-1", TableName.Substring(0, 4), TableName.Substring(4, 2)))
                    m_StartSearch = m_StartMonthSearch
                    m_EndSearch = m_StartMonthSearch.AddMonths(1).AddDays(-1)

                End If

                If israngeQuery Then
                    userLogLst = New List(Of UserViewLog)

                    ' The loop starts at the end date and moves back one month at a time while
                    ' that month is not earlier than the start month. Example: a range covering
                    ' parts of three months queries three tables, newest first, and adds each
                    ' one's results in reversed order.
                    Dim dtStart As Date = m_EndSearch
                    Dim dtEnd As Date = m_StartSearch

                    While DateDiff(DateInterval.Month, dtStart.Date, dtEnd.Date) <= 0

                        Dim tbname As String = OMLOGDB.CTableName(dtStart)

                        Dim userMonthLst As List(Of UserViewLog)
                        ' A user key containing "conference" sends the search through the room
                        ' query. Any other key goes through the query filtered by user ID and
                        ' display name.
                        If Userkey.Contains("conference") Then
                            userMonthLst = OMLOGDB.GetLogRoomforDate(tbname, m_StartSearch, m_EndSearch, searchText, Userkey, isfile,
                                                                     False, False, searchtype, starredMsg, isLink,
                                                                     isimage, isWordExcelPdf, isAudioVideo, ispoll, False)
                        Else
                            userMonthLst = OMLOGDB.GetLogAnnforDate(tbname, m_StartSearch, m_EndSearch, searchText, tlguserId,
                                                      displayname, isfile, isannouce, isgroupchat,
                                                      searchtype:=searchtype, istarredMsg:=starredMsg,
                                                      isimage:=isimage, isWordExcelPdf:=isWordExcelPdf, isLink:=isLink,
                                                      isaudiovideo:=isAudioVideo, ispoll:=ispoll)
                        End If

                        If userMonthLst IsNot Nothing AndAlso userMonthLst.Count > 0 Then
                            userMonthLst.Reverse()
                            userLogLst.AddRange(userMonthLst)
                        End If
                        dtStart = dtStart.AddMonths(-1)

                    End While

                Else
                    If Userkey.Contains("conference") Then
                        userLogLst = OMLOGDB.GetLogRoomforDate(tableMLst(monthCnt).MonthTableName, m_StartSearch, m_EndSearch,
                                                               searchText, Userkey, isfile, False, False, searchtype, starredMsg,
                                                               isLink, isimage, isWordExcelPdf, isAudioVideo,
                                                               ispoll, isEdit)
                    Else
                        userLogLst = OMLOGDB.GetLogAnnforDate(tableMLst(monthCnt).MonthTableName, m_StartSearch, m_EndSearch,
                                                          searchText, tlguserId, displayname, isfile, isannouce, isgroupchat,
                                                          searchtype:=searchtype, istarredMsg:=starredMsg,
                                                          isimage:=isimage, isWordExcelPdf:=isWordExcelPdf, isLink:=isLink,
                                                          isaudiovideo:=isAudioVideo, ispoll:=ispoll, isedit:=isEdit)
                    End If
                    ' Month-page results are reversed before display, the same as in the range
                    ' branch.
                    If userLogLst IsNot Nothing Then userLogLst.Reverse()
                End If


                If userLogLst IsNot Nothing Then
                    userLogLst = (From m1 In userLogLst
                                  Where Not (m1.IsEdit AndAlso
                                        String.IsNullOrEmpty(m1.Message))).ToList()

                    Dim iccek As Integer
                    If prevuserLogLst IsNot Nothing Then
                        iccek = prevuserLogLst.Count + userLogLst.Count
                    Else
                        iccek = (userLogLst.Count)
                    End If

                    ' Range results skip the 15-row threshold and are written out straight away.
                    If iccek >= 15 OrElse israngeQuery Then
                        If USER_LOG_SELECTED = False Then
                            dgvFilterUsers.Rows.Clear()
                        End If

                        If prevuserLogLst IsNot Nothing AndAlso prevuserLogLst.Count > 0 Then
                            userLogLst.InsertRange(0, prevuserLogLst)
                            prevuserLogLst.Clear()
                        End If

                        'Add user to list
                        For Each user As UserViewLog In userLogLst
                            If stopLoad OrElse SearchLastMessageId.Equals("") OrElse Not tableMLst(monthCnt).MonthTableName.Equals(prevtablename) Then
                                CntMsg += 1
                                AddFilterLogSearchToGrid(user)
                                lastMsgid = user.MessageID
                                ' Only month paging stops at 15 rows, and it also hides the status
                                ' label. Range queries add every row.
                                If Not israngeQuery AndAlso CntMsg >= 15 Then
                                    HidePressEnterLabelSearchLog(scroll)
                                    Exit For
                                End If
                            Else
                                If SearchLastMessageId.Equals(user.MessageID) Then
                                    stopLoad = True
                                End If
                            End If
                        Next
                        ' Range queries do not record a resume point, because they are not
                        ' continued by scrolling.
                        If israngeQuery Then
                        ElseIf CntMsg > 0 Then
                            SearchLastMessageId = lastMsgid
                            prevtablename = tableMLst(monthCnt).MonthTableName
                        End If


                        If israngeQuery OrElse CntMsg < 15 Then
                        Else
                            ' A full page leaves monthCnt at the current table so the next scroll
                            ' call resumes in it.
                            Exit While
                        End If

                    Else
                        If prevuserLogLst IsNot Nothing Then
                            prevuserLogLst.AddRange(userLogLst)
                        Else
                            prevuserLogLst = userLogLst
                        End If

                    End If
                End If

                ' A range query covers all its months in the inner loop, so the outer loop runs
                ' only once.
                If israngeQuery Then Exit While
                monthCnt += 1
            End While

            ' When every table is used up, held-back rows are added and the label is hidden. The
            ' "M" label is shown only if the grid ended up empty.
            If monthCnt >= tableMLst.Count Then
                'Add remaining message of user
                If prevuserLogLst IsNot Nothing AndAlso prevuserLogLst.Count > 0 Then
                    For Each user As UserViewLog In prevuserLogLst
                        CntMsg += 1
                        AddFilterLogSearchToGrid(user)
                        lastMsgid = user.MessageID
                    Next
                    prevuserLogLst.Clear()
                End If
                HidePressEnterLabelSearchLog(scroll)
                If dgvFilterUsers.Rows.Count = 0 Then PressEnterLabelSearchLog("M")
                Exit Sub
            End If


            ' If the grid is empty, the "M" label is shown. If rows exist but no scrollbar appears
            ' and tables remain, CheckRowsAndShowMoreLabel is called, unless the label already
            ' carries the "M" tag or this is a range query.
            If dgvFilterUsers.Rows.Count = 0 Then
                PressEnterLabelSearchLog("M")
            Else
                If lblNouser.Tag = "M" OrElse israngeQuery Then
                    HidePressEnterLabelSearchLog(scroll)
                Else
                    If monthCnt >= tableMLst.Count OrElse CheckScrollbarShowing(dgvFilterUsers) Then
                    Else
                        CheckRowsAndShowMoreLabel()
                    End If
                End If
            End If


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

End Class
