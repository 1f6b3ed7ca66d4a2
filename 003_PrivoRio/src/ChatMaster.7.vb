' Loads a chat tab's message history for a chosen time range and renders it as HTML in the tab's
' embedded browser. Each menu handler checks its pair of history menu items and calls a range
' method. The range method clears the tab's history message IDs, records the range on the
' ExtendsChatArgs and passes a date span to GetChatLogforDate. AllLog instead walks the local
' monthly log tables from newest to oldest, inserting one month at a time with a "show previous"
' link. It asks the server for older messages through LoadUserLogsFromServer when local tables are
' missing, run out or saving is off. HistoryFromDate, HistoryFirstMessageID and
' HistoryFirstMessageDate on the args carry the loading position from one call to the next.
Imports OM
Imports OM.Packet.protocol.client
Imports OM.Client
Imports OM.Plugin
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.File
Imports OM.Common.Modcommon

Imports System.Text
Imports System.Linq


Partial Public Class ChatMaster
    Inherits Details

    ''' <summary>
    ''' Looks up the tab's args by chatKey and dispatches the numeric history type to the matching
    ''' handler; a value matching no case does nothing, and any exception is logged.
    ''' </summary>
    Public Sub ChatLog(chatKey As String, cHistryType As Int16, Optional isActivatedShowPreviousMessages As Boolean = True)
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, chatKey)
            ' Set before dispatch so the handlers see it; the All and Gallery cases overwrite it
            ' with False.
            xArg.ActivatedShowPreviousMessages = isActivatedShowPreviousMessages
            Select Case cHistryType
                Case ChatHistoryType.Today
                    OnTodayClick(xArg)
                Case ChatHistoryType.FromYesterday
                    OnYesterdayClick(xArg)
                Case ChatHistoryType.Last3Days
                    OnLast3DaysClick(xArg)
                Case ChatHistoryType.Last7Days
                    OnLast7DaysClick(xArg)
                Case ChatHistoryType.Last1Month
                    ' During a text search no reload happens for this range; only the
                    ' previous-messages loader anchored at the current first message ID is hidden.
                    If _isTextSearch Then
                        HidePrevMessageLoader(xArg, xArg.HistoryFirstMessageID, False)
                    Else
                        OnLast1MonthClick(xArg)
                    End If
                Case ChatHistoryType.Last3Months
                    OnLast3MonthsClick(xArg)
                Case ChatHistoryType.All
                    xArg.ActivatedShowPreviousMessages = False
                    OnAllLogClick(xArg)
                Case ChatHistoryType.Gallery
                    xArg.ActivatedShowPreviousMessages = False
                    HidePrevMessageLoader(xArg, xArg.HistoryFirstMessageID, False)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works out the first and last day of the month table at position monthCnt in the newest-first
    ''' table list (0 is the newest) and hands that span to GetGalleryLogforDate.
    ''' </summary>
    Public Sub GalleryLog(chatKey As String, cHistryType As Int16, monthCnt As Integer, Optional isActivatedShowPreviousMessages As Boolean = True)
        Try
            Dim chaStartDate As DateTime = Now
            Dim chaEndDate As Date
            Dim chaFromDate As Date
            Dim xArg As ExtendsChatArgs
            Dim tblLogList As List(Of TableLog)

            xArg = ICHAT_TABS.GetExtendsArg(Me, chatKey)
            ' Below is Download yet, so we directly get it from OMLOGDB
            tblLogList = OMLOGDB.GetAllMonthTablesDescendingOrder()

            If tblLogList IsNot Nothing Then
                Dim tableNmae As String
                Dim [cDate] As DateTime

                ' A monthCnt past the end of the table list ends the call without loading
                ' anything.
                If monthCnt > tblLogList.Count Then
                    Return
                End If

                If tblLogList.Count > 0 AndAlso monthCnt < tblLogList.Count Then
                    ' Removing "M" leaves the year and month digits; a table named "M202403" gives
                    ' "202403", so the first four characters are the year and the next two the
                    ' month.
                    tableNmae = tblLogList(monthCnt).MonthTableName.Replace("M", "")
                    [cDate] = ToDateTime(String.Format("{0}-{1}-1", tableNmae.Substring(0, 4), tableNmae.Substring(4, 2)))
                    chaEndDate = [cDate]
                    ' Moving forward one month and back one day gives the month's last day: March
                    ' 1 2024 becomes April 1 and then March 31, while February 1 2024 gives
                    ' February 29.
                    chaFromDate = [cDate].AddMonths(1).AddDays(-1)
                End If
            End If

            GetGalleryLogforDate(xArg, xArg.Key, chaEndDate, chaFromDate, monthCnt)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Loads the full history from local month tables, indexed newest-first by monthCnt;
    ''' firstMessageID is the message the previous-messages link and loader are anchored to.
    ''' </summary>
    Public Sub AllLog(chatKey As String, Optional monthCnt As Int16 = 0, Optional firstMessageID As String = "")
        Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, chatKey)
        Dim lastMessageID As String = String.Empty
        Dim htmlMessageText As String = String.Empty
        Dim tblName As String
        Dim uLog As List(Of UserLog)
        Dim tblLogList As List(Of TableLog)
        Dim sb As New StringBuilder
        Dim tableStartDay As Date
        Dim tableEndDay As Date
        Dim tableInfo As String
        Dim isFirstTimeLoad As Boolean
        ' Keeps the anchor passed in (or the scroll anchor) for the loader and the final scroll,
        ' while firstMessageID moves on to the oldest message loaded.
        Dim firstMessageByMonth As String = firstMessageID
        Dim scrollByMonth As Boolean
        ' Captured before the type is overwritten, so the check below can tell a scroll within All
        ' mode from a fresh switch into it.
        Dim previousHistoryType As Modcommon.ChatHistoryType = xArg.ChatHistoryType

        Try
            Try

                xArg.ChatHistoryType = Modcommon.ChatHistoryType.All

                ' With local saving off there are no tables to read, so older messages are
                ' requested from the server starting at the current oldest message.
                If CHATLOG_SAVE = False Then
                    LoadUserLogsFromServer(xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID)
                    Return
                End If

                If monthCnt = 0 Then
                    ' Treated as a scroll continuation when All was already active,
                    ' HistoryFromDate has been set (its year is above 1900) and the page body has
                    ' content.
                    If previousHistoryType = Modcommon.ChatHistoryType.All AndAlso
                        xArg.HistoryFromDate.Year > 1900 AndAlso
                            _htmlDocument.body.innerHTML IsNot Nothing Then
                        'Load from sqllight db by scrolled
                        scrollByMonth = True

                        ' HistoryFromDate holds the first day of the last month read, so on day 1
                        ' the step goes back one month; from 2024-03-01 the range becomes
                        ' 2024-02-01 to 2024-02-29 in table "M202402".
                        Dim lastMonth As Date = xArg.HistoryFromDate
                        If xArg.HistoryFromDate.Day = 1 Then
                            lastMonth = lastMonth.AddMonths(-1)
                        End If

                        tableStartDay = New Date(lastMonth.Year, lastMonth.Month, 1)
                        tableEndDay = xArg.HistoryFromDate.AddDays(-1)
                        ' Invariant culture keeps the month as two digits so the name matches
                        ' table names of the "M" + year + month form.
                        tableInfo = String.Format("M{0}{1}", lastMonth.Year, lastMonth.ToString("MM", Globalization.CultureInfo.InvariantCulture))
                        firstMessageByMonth = xArg.HistoryFirstMessageID
                        firstMessageID = xArg.HistoryFirstMessageID
                    Else
                        'Load for at first time
                        isFirstTimeLoad = True

                        'clear previous data
                        _htmlDocument = TryCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2)
                        ' On a first load the body is cleared, a top loading image is shown and
                        ' previous data and history IDs are reset, so the newest month renders
                        ' into an empty view.
                        ICHAT_TABS.ClearBody(Me, xArg)
                        InsertTopLoadingImage(xArg)
                        ClearPrevData(xArg)
                        xArg.ClearHistoryMessageIDs()
                    End If
                End If

            Catch ex As Exception
                ' Setup errors are logged under "AllLog1" and loading still goes on.
                LogData("AllLog1", ex)
            End Try

            tblLogList = OMLOGDB.GetAllMonthTablesDescendingOrder()

            ' No local month tables at all, so the history is requested from the server instead.
            If tblLogList.Count = 0 Then
                LoadUserLogsFromServer(xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID)
                Return
            End If

            ' An index at or past the end skips loading and goes straight to scrolling.
            If monthCnt >= tblLogList.Count Then
                GoTo Lastx
            End If

' Loop head: control comes back here through the GoTo below when a month produced no HTML, so the
' next older table is tried.
LoadPrevios:
            ShowPrevMessageLoader(xArg, firstMessageByMonth, False)

            ' A scroll targets one month; if its table is missing, the nearest older table is
            ' chosen, or the server is asked when the month is older than the oldest local table.
            If scrollByMonth Then
                Dim lToday As TableLog = (From tbl As TableLog In tblLogList
                                          Where tbl.MonthTableName = tableInfo).FirstOrDefault()

                If lToday IsNot Nothing Then
                    monthCnt = CShort(tblLogList.IndexOf(lToday))
                Else

                    Dim strDt As New Date(CInt(tableInfo.Substring(1, 4)), CInt(tableInfo.Substring(5, 2)), 1)

                    ' The list is newest-first, so the last entry is the oldest local month.
                    Dim lastTable As String = tblLogList(tblLogList.Count - 1).MonthTableName
                    Dim endDt As New Date(CInt(lastTable.Substring(1, 4)), CInt(lastTable.Substring(5, 2)), 1)

                    ' DateDiff is negative when the wanted month is earlier than the oldest table,
                    ' meaning no local table can hold it.
                    If DateDiff(DateInterval.Month, endDt.Date, strDt.Date) < 0 Then
                        LoadUserLogsFromServer(xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID)
                        Return
                    End If
                    ' Names share one fixed format, so ordinal order is date order; with tables
                    ' M202405, M202403, M202401 and a wanted M202404, index 1 (M202403) is picked
                    ' and read whole, since scrollByMonth is cleared.
                    monthCnt = CShort(tblLogList.FindIndex(Function(t) String.CompareOrdinal(t.MonthTableName, tableInfo) < 0))
                    scrollByMonth = False
                End If

            End If

            ' An index past the end hides the loader and ends the call without inserting anything.
            If monthCnt > tblLogList.Count Then
                HidePrevMessageLoader(xArg, firstMessageByMonth, False)
                Return
            End If

            tblName = tblLogList(monthCnt).MonthTableName

            ' A scroll reads only the rows between the computed start and end days for the user
            ' behind _sendKey; otherwise the whole table is read for the user behind the tab key.
            If scrollByMonth Then
                uLog = OMLOGDB.GetLogofUserBetweenDates(tblName, tableStartDay, tableEndDay, CInt(UserID(_sendKey)))
                scrollByMonth = False
            Else
                uLog = OMLOGDB.GetLogofUser(tblName, CInt(UserID(xArg.Key)))
            End If

            ' A date header is shown only when rows came back and the first message date has been
            ' set.
            If uLog IsNot Nothing AndAlso uLog.Count > 0 AndAlso xArg.HistoryFirstMessageDate.Year > 1900 Then
                DisplayDateHeader(chatKey, xArg.HistoryFirstMessageDate, True, False)
            End If

            sb.Append(AppendChatLogs(xArg, uLog, False, False))

            ' Records the first day of the month just read; the next scroll steps back from this
            ' date.
            xArg.HistoryFromDate = New Date(CInt(tblName.Substring(1, 4)), CInt(tblName.Substring(5, 2)), 1)

            ' The first row becomes the new anchor: its ID feeds the next previous-messages link
            ' and server fetch, and its time feeds the date header.
            If uLog IsNot Nothing AndAlso uLog.Count > 0 Then
                firstMessageID = uLog(0).MessageID
                xArg.HistoryFirstMessageID = firstMessageID
                xArg.HistoryFirstMessageDate = ToDateTime(uLog(0).CreatedTime)
                uLog.Clear()
                uLog = Nothing
            End If


            ' When HTML was built, the loader is hidden and, if an older table exists, a link that
            ' loads month monthCnt + 1 is put in front before inserting.
            If sb.Length > 0 Then
                HidePrevMessageLoader(xArg, firstMessageByMonth, False)

                If monthCnt < tblLogList.Count - 1 Then
                    sb.Insert(0, GetShowPreviousMessageLink(xArg, monthCnt + 1, firstMessageID, False))
                End If

                InsertHtml(xArg.Key, sb.ToString())
            End If

            ' After a month produced HTML the index moves on and control jumps to scrolling, so
            ' one call shows at most one non-empty month; an empty month loops to the next older
            ' table, and the oldest table falls back to the server.
            If monthCnt < tblLogList.Count - 1 Then
                monthCnt += 1
                If sb.Length > 0 Then
                    sb.Clear()
                    GoTo Lastx
                End If
            Else
                monthCnt = 0
                LoadUserLogsFromServer(xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID)
                Return
            End If

            If monthCnt >= tblLogList.Count Then
                GoTo Lastx
            End If
            GoTo LoadPrevios

' A first load scrolls to the newest message; later loads keep the view on the anchor message so
' content added above does not move it.
Lastx:
            If isFirstTimeLoad Then
                ScrollToBottom(xArg, False, False)
            Else
                ScrollMessage(xArg, firstMessageByMonth)
                ScrollForSmoothLoad(xArg, 0)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub LoadUserLogsFromServer(fromDate As DateTime, lastMessageID As String, Optional galleryFilter As GalleryType = GalleryType.None)
        Try
            ' A year of 1900 is treated as an unset date and replaced by the current time.
            If fromDate.Year = 1900 Then
                fromDate = Now
            End If

            Dim message As New Message()
            message.ID = GetUniqueAlphaNumericID()
            message.Type = MessageType.Fetch_Chat_Log
            message.From = ExClient.Client().MyJid
            message.To = _sendKey
            message.SetAttribute("mt", Packet.MessageModeType.old_chat_log)
            message.SetAttribute("mid", lastMessageID)
            message.SetAttribute("dt", StringHelper.UTCFormatDate(fromDate))
            message.SetAttribute("tmsg", CInt(_noOfMessage))

            If galleryFilter <> GalleryType.None Then
                message.SetAttribute("filter_type", GalleryFilterToken(galleryFilter))
            End If

            ' Cleared just before the request goes out.
            LOADED_PREV_MESSAGE = False
            ToDoTask.Add(ExClient.Client(), message.ID, message, False, False, 0)
            ExClient.Client().Send(message)

        Catch ex As Exception
            LogData("LoadUserLogsFromServer", ex)
        End Try

    End Sub

    ''' <summary>
    ''' The range methods below share one pattern: clear history IDs, record the range type, then
    ''' request a span ending today; Today starts and ends on the same date.
    ''' </summary>
    Public Sub Last3MonthLog(xArg As ExtendsChatArgs)
        Try
            xArg.ClearHistoryMessageIDs()
            xArg.ChatHistoryType = ChatHistoryType.Last3Months
            GetChatLogforDate(xArg, xArg.Key, Date.Today.AddMonths(-3), Date.Today, 3)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub Last1MonthLog(xArg As ExtendsChatArgs)
        Try
            xArg.ClearHistoryMessageIDs()
            xArg.ChatHistoryType = ChatHistoryType.Last1Month
            GetChatLogforDate(xArg, xArg.Key, Date.Today.AddMonths(-1), Date.Today, 1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub Last7DaysLog(xArg As ExtendsChatArgs)
        Try
            xArg.ClearHistoryMessageIDs()
            xArg.ChatHistoryType = ChatHistoryType.Last7Days
            GetChatLogforDate(xArg, xArg.Key, Date.Today.AddDays(-7), Date.Today, 1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub Last3DaysLog(xArg As ExtendsChatArgs)
        Try
            xArg.ClearHistoryMessageIDs()
            xArg.ChatHistoryType = ChatHistoryType.Last3Days
            GetChatLogforDate(xArg, xArg.Key, Date.Today.AddDays(-3), Date.Today, 1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub YesterdayLog(xArg As ExtendsChatArgs)
        Try
            xArg.ClearHistoryMessageIDs()
            xArg.ChatHistoryType = ChatHistoryType.FromYesterday
            GetChatLogforDate(xArg, xArg.Key, Date.Today.AddDays(-1), Date.Today, 1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' TodayLogClick is True only while GetChatLogforDate runs, so that call can tell a Today
    ''' request apart.
    ''' </summary>
    Public Sub TodayLog(xArg As ExtendsChatArgs)
        Try
            xArg.ClearHistoryMessageIDs()
            xArg.TodayLogClick = True
            xArg.ChatHistoryType = ChatHistoryType.Today
            GetChatLogforDate(xArg, xArg.Key, Date.Today, Date.Today, 1)
            xArg.TodayLogClick = False

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Both All menu items load the full history for the current tab's args.
    ''' </summary>
    Private Sub mnuAllLog_Click(sender As Object, e As EventArgs) Handles mnuAllLog.Click, mnuAllHistory.Click

        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        OnAllLogClick(xArg)

    End Sub

    ''' <summary>
    ''' Unlike the other range handlers it has no early return when already checked, so choosing All
    ''' again reloads from the newest month.
    ''' </summary>
    Private Sub OnAllLogClick(xArg As ExtendsChatArgs)
        Try
            xArg.ClearHistoryMessageIDs()

            ' Mnu and Mnutop hold the currently checked menu pair; the previous top item is
            ' unchecked before it is replaced.
            Mnu = mnuAllLog
            If Mnutop IsNot Nothing Then Mnutop.Checked = False
            Mnutop = mnuAllHistory

            UnCheckHistoryMenu()

            mnuAllLog.Checked = True
            mnuAllHistory.Checked = True

            AllLog(xArg.Key)

        Catch ex As Exception
        End Try


    End Sub

    Private Sub mnuLast1Month_Click(sender As Object, e As EventArgs) Handles mnuLast1Month.Click, mnuLast1Month1.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            OnLast1MonthClick(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLast1MonthClick(xArg As ExtendsChatArgs)
        Try

            ' Choosing the range that is already checked does nothing, which avoids reloading the
            ' same history.
            If mnuLast1Month.Checked Then Return

            Mnu = mnuLast1Month

            If Mnutop IsNot Nothing Then Mnutop.Checked = False
            Mnutop = mnuLast1Month1

            UnCheckHistoryMenu()

            mnuLast1Month.Checked = True
            mnuLast1Month1.Checked = True

            Last1MonthLog(xArg)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuLast3Days_Click(sender As Object, e As EventArgs) Handles mnuLast3Days.Click, mnuLast3Days1.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            OnLast3DaysClick(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLast3DaysClick(xArg As ExtendsChatArgs)
        Try
            If mnuLast3Days.Checked Then Return

            Mnu = mnuLast3Days

            If Mnutop IsNot Nothing Then Mnutop.Checked = False
            Mnutop = mnuLast3Days1

            UnCheckHistoryMenu()

            mnuLast3Days.Checked = True
            mnuLast3Days1.Checked = True

            Last3DaysLog(xArg)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuLast3Months_Click(sender As Object, e As EventArgs) Handles mnuLast3Months.Click, mnuLast3Months1.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            OnLast3MonthsClick(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLast3MonthsClick(xArg As ExtendsChatArgs)
        Try
            If mnuLast3Months.Checked Then Return

            Mnu = mnuLast3Months

            If Mnutop IsNot Nothing Then Mnutop.Checked = False
            Mnutop = mnuLast3Months1

            UnCheckHistoryMenu()

            mnuLast3Months.Checked = True
            mnuLast3Months1.Checked = True

            Last3MonthLog(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuLast7Days_Click(sender As Object, e As EventArgs) Handles mnuLast7Days.Click, mnuLast7Days1.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            OnLast7DaysClick(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLast7DaysClick(xArg As ExtendsChatArgs)
        Try
            If mnuLast7Days.Checked Then Return

            Mnu = mnuLast7Days

            If Mnutop IsNot Nothing Then Mnutop.Checked = False
            Mnutop = mnuLast7Days1

            UnCheckHistoryMenu()

            mnuLast7Days.Checked = True
            mnuLast7Days1.Checked = True

            Last7DaysLog(xArg)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuToday_Click(sender As Object, e As EventArgs) Handles mnuToday.Click, mnuToday1.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            OnTodayClick(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnTodayClick(xArg As ExtendsChatArgs)
        Try
            If mnuToday.Checked Then Return

            Mnu = mnuToday

            If Mnutop IsNot Nothing Then Mnutop.Checked = False
            Mnutop = mnuToday1
            ' Set here as well as inside TodayLog; both reset it after the load.
            xArg.TodayLogClick = True
            UnCheckHistoryMenu()

            mnuToday.Checked = True
            mnuToday1.Checked = True

            TodayLog(xArg)
            xArg.TodayLogClick = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuYesterday_Click(sender As Object, e As EventArgs) Handles mnuYesterday.Click, mnuYesterday1.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            OnYesterdayClick(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnYesterdayClick(xArg As ExtendsChatArgs)
        Try
            If mnuYesterday.Checked Then Return

            Mnu = mnuYesterday

            If Mnutop IsNot Nothing Then Mnutop.Checked = False
            Mnutop = mnuYesterday1

            UnCheckHistoryMenu()

            mnuYesterday.Checked = True
            mnuYesterday1.Checked = True

            YesterdayLog(xArg)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only while no history anchor exists; it checks up to the last ten entries for messages
    ''' already present in the page as "c_" + ID elements, and removes the first list entry whose ID
    ''' matched, so at most one entry leaves per call.
    ''' </summary>
    Private Sub RemoveServerLastMessage(xArg As ExtendsChatArgs, ByVal userLogLst As List(Of UserLog))
        Try
            If String.IsNullOrEmpty(xArg.HistoryFirstMessageID) AndAlso
                userLogLst IsNot Nothing AndAlso userLogLst.Count > 0 Then

                Dim lastMsgID As String = userLogLst(userLogLst.Count - 1).MessageID
                Dim ids As New List(Of String)
                Dim ul As UserLog
                ' With 25 entries the check covers indexes 15 to 24; with fewer than ten it starts
                ' at 0.
                Dim sIndex As Int16 = userLogLst.Count - 10

                If sIndex < 0 Then sIndex = 0

                For i As Int16 = sIndex To userLogLst.Count - 1
                    ul = userLogLst(i)
                    If webChat.Document.GetElementById(String.Format("c_{0}", ul.MessageID)) IsNot Nothing Then
                        ids.Add(ul.MessageID)
                    End If
                Next

                If ids.Count > 0 Then
                    userLogLst.Remove((From u In userLogLst
                                       Where ids.Contains(u.MessageID)).FirstOrDefault())
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
