' Builds and loads a chat's message history from three places: the local monthly log tables, the
' server, and the rendered HTML of a web-browser chat view. The menu handlers come in pairs, and
' each pair checks the matching two menu items and then calls a range loader. Each range loader
' resets the per-chat ExtendsChatArgs history state and passes a date window to GetChatLogforDate.
' AllLog pages backward through the month tables one month per call, and it keeps its position in
' HistoryFromDate, HistoryFirstMessageID and HistoryFirstMessageDate. When no local tables remain,
' or local saving is off, paging moves to LoadUserLogsFromServer.
Imports System.IO
Imports System.Text
Imports OM
Imports OM.OMDB.DTO
Imports OM.Common
Imports OM.Common.Common
Imports OM.Common.Func
Imports OM.Common.ImageHelper
Imports OM.Common.Modcommon
Imports OM.OMDB
Imports OM.OMDB.ORM
Imports System.Web
Imports System.Linq
Imports mshtml
Imports PrivoRio.OMSqlClient
Imports OM.Common.Crypto

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Returns the HTML for one history message in the gallery view and records it as the previous
    ''' message, which decides whether the next message shows a sender name. If an exception occurs,
    ''' it is swallowed and the function returns Nothing.
    ''' </summary>
    Private Function GalleryShowHistoryinChat(xArg As ExtendsChatArgs, chattime As Date, userID As Long, type As String, toName As String, fromName As String, Optional msg As String = "", Optional msgID As String = "", Optional filestr As String = "", Optional isUnread As Boolean = False, Optional isEdit As Boolean? = False, Optional isApiNotify As Boolean? = False, Optional apiColor As String = "", Optional apiTitle As String = "", Optional isDelivered As Boolean? = False, Optional isServerDelivered As Boolean? = False, Optional isVoicecall As Boolean? = False, Optional isGroupChatSubject As Boolean = False, Optional fileName As String = "", Optional isRightSideNotify As Boolean = False, Optional msgformat As String = "", Optional replyMessageID As String = "", Optional fileAttachedPath As String = "", Optional isAcknowledgement As Boolean? = False, Optional ackUsers As String = "", Optional ByVal isAcknowledged As Boolean? = False, Optional ByRef jMessage As JsonMessage = Nothing, Optional ByVal isPluginFile As Boolean = False, Optional ByVal fileDescription As String = "", Optional ByVal ishtml As Boolean = False, Optional ByVal remoteServerID As Long = 0, Optional ByVal votedUsers As String = "") As String
        Try
            ' The default font style is passed on as an empty format string, so the renderer only
            ' sees formats that differ from the default.
            If IsDefaultFontStyle(msgformat) Then
                msgformat = String.Empty
            End If
            xArg.GalleryChatTime = chattime

            ' This is computed from the gallery state left by the previous call, so it must run
            ' before GalleryPrevName and GalleryPrevDate are overwritten below.
            Dim showUserName As Boolean = IsGalleryLastUser(xArg, fromName, xArg.GalleryChatTime)
            ' Acknowledgement details apply only to one-to-one chats (not group chats or chat
            ' rooms) and only to messages of type "S". In every other case showAcknowledgement
            ' becomes False.
            Dim showAcknowledgement As Boolean? = isAcknowledgement AndAlso Not xArg.IsGroupChat
            showAcknowledgement = showAcknowledgement AndAlso Not xArg.IsChatRoom
            showAcknowledgement = If(type = "S", showAcknowledgement, False)

            ' Any ackUsers value passed in is replaced by a "name||date" pair. If toName is blank,
            ' it is filled from the user list by userID. For example, toName "Ann" with a chattime
            ' produces "Ann||" followed by the standard date string of that time.
            If showAcknowledgement Then
                If String.IsNullOrEmpty(toName) Then
                    Dim user = UserCollection.GetUser(CInt(userID))
                    If user IsNot Nothing Then
                        toName = user.Name
                    End If
                End If

                ackUsers = String.Format("{0}||{1}", toName, Modcommon.ToStandardDateString(chattime))
            End If

            ' The renderer receives isAcknowledgement as passed, not showAcknowledgement. Only
            ' ackUsers reflects the one-to-one and type "S" check.
            Dim returningString As String = ICHAT_DESIGN.GetGalleryHistoryChat(Me, xArg, showUserName, chattime, userID, type, toName, fromName, msg, msgID, filestr, isUnread,
                                                                               isEdit, isApiNotify, apiColor, apiTitle, isDelivered, isServerDelivered, isVoicecall, isGroupChatSubject, fileName, isRightSideNotify,
                                                                               msgformat, replyMessageID, fileAttachedPath, isAcknowledgement, ackUsers, isAcknowledged, jMessage, isPluginFile, fileDescription, ishtml, remoteServerID, votedUsers)
            xArg.LastMessage = msg

            ' A voice call clears the previous sender name, so the message after a call shows its
            ' sender's name again. An edit with no text leaves the previous sender unchanged.
            If isVoicecall Then
                xArg.GalleryPrevName = String.Empty
                xArg.GalleryPrevDate = chattime
            Else
                If Not (isEdit AndAlso String.IsNullOrEmpty(msg)) Then
                    xArg.GalleryPrevName = fromName
                    xArg.GalleryPrevDate = chattime
                End If
            End If
            Return returningString
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Passes all arguments to ICHAT_DESIGN.GetFileLogHtml. If that call throws, the exception is
    ''' swallowed and the function returns Nothing.
    ''' </summary>
    Public Function GetFileLogHtml(xArg As ExtendsChatArgs, createdTime As Date, fileName As String, filePath As String, fileMode As String, fromName As String, fileHash As String, Optional imageWidth As Long = 0, Optional imageHeight As Long = 0, Optional userID As Long = 0, Optional fileType As String = "", Optional messageID As String = "", Optional ByVal fileID As String = "", Optional ByVal parentKey As String = "", Optional ByVal alwaysFileDownload As Boolean = False, Optional errorMessage As String = "") As String
        Try
            Return ICHAT_DESIGN.GetFileLogHtml(Me, xArg, createdTime, fileName, filePath, fileMode, fromName, fileHash, imageWidth, imageHeight, userID, fileType, messageID, fileID, parentKey, alwaysFileDownload, errorMessage)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Sends a numeric history type for the chat identified by chatKey to the matching menu action.
    ''' The isActivatedShowPreviousMessages flag is stored on the chat arguments first, and the All
    ''' branch and value 7 then override it with False.
    ''' </summary>
    Public Sub ChatLog(chatKey As String, cHistryType As Short, Optional isActivatedShowPreviousMessages As Boolean = True)
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, chatKey)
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
                    ' While a text search is active, the one-month choice does not load anything;
                    ' it only hides the previous-message loader.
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
                ' Value 7 does not load any history. It only turns off previous-message loading
                ' and hides the loader.
                Case 7
                    xArg.ActivatedShowPreviousMessages = False
                    HidePrevMessageLoader(xArg, xArg.HistoryFirstMessageID, False)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads gallery history for the month at index monthCnt in the descending month-table list. A
    ''' table named "M202403" gives a range from 2024-03-01 to 2024-03-31.
    ''' </summary>
    Public Sub GalleryLog(chatKey As String, cHistryType As Short, monthCnt As Integer, Optional isActivatedShowPreviousMessages As Boolean = True)
        Try
            Dim fromDateTime, toDateValue, lastdate As Date
            fromDateTime = Now

            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, chatKey)
            Dim allMonths As List(Of TableLog) = OMLOGDB.GetAllMonthTablesDescendingOrder

            If allMonths IsNot Nothing Then
                ' An index past the end stops the load here. When the index equals the count, or
                ' the table list is Nothing, lastdate and toDateValue keep their default values
                ' when passed to GetGalleryLogforDate.
                If monthCnt > allMonths.Count Then
                    Exit Sub
                End If

                If allMonths.Count > 0 AndAlso monthCnt < allMonths.Count Then
                    ' Replace removes the "M" prefix. The first four characters are then read as
                    ' the year and the next two as the month.
                    Dim month As String = allMonths(monthCnt).MonthTableName.Replace("M", "")
                    fromDateTime = ToDateTime(String.Format("{0}-{1}-1", month.Substring(0, 4), month.Substring(4, 2)))
                    lastdate = fromDateTime
                    toDateValue = fromDateTime.AddMonths(1).AddDays(-1)
                End If
            End If

            GetGalleryLogforDate(xArg, xArg.Key, lastdate, toDateValue, monthCnt)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads history month by month from the local log tables, newest first (monthCnt 0 is the
    ''' newest table). Each call inserts at most one month that has messages, then adds a link for
    ''' the next older month. When the local tables are used up, loading continues from the server.
    ''' </summary>
    Public Sub AllLog(chatKey As String, Optional monthCnt As Short = 0, Optional firstMessageID As String = "")
        Dim isFirstLoad As Boolean
        Dim isLoadingPrevious As Boolean
        Dim fromDate As Date
        Dim toDate As Date
        Dim monthTableName As String = Nothing
        Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, chatKey)
        Dim tableName As String
        Dim logs As List(Of UserLog)
        Dim monthTables As List(Of TableLog)
        Dim html As New StringBuilder()
        ' scrollMessageID is the message the view scrolls back to after older HTML is inserted
        ' above it.
        Dim scrollMessageID As String = firstMessageID
        Dim previousHistoryType As ChatHistoryType = xArg.ChatHistoryType
        Try
            Try
                xArg.ChatHistoryType = ChatHistoryType.All
                ' With local chat saving turned off, all history comes from the server.
                If Not CHATLOG_SAVE Then
                    LoadUserLogsFromServer(xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID, GalleryType.None)
                    Exit Sub
                End If
                If monthCnt = 0 Then
                    ' A repeat call on an All view that already has content continues further back
                    ' from HistoryFromDate. Anything else counts as a first load and clears the
                    ' body. For example, HistoryFromDate 2024-03-01 steps back to table M202402
                    ' with the range 2024-02-01 to 2024-02-29. HistoryFromDate 2024-03-15 stays on
                    ' table M202403 with the range 2024-03-01 to 2024-03-14.
                    If previousHistoryType = ChatHistoryType.All AndAlso xArg.HistoryFromDate.Year > 1900 AndAlso _htmlDocument.body.innerHTML IsNot Nothing Then
                        isLoadingPrevious = True
                        Dim historyMonth As Date = xArg.HistoryFromDate
                        If xArg.HistoryFromDate.Day = 1 Then
                            historyMonth = historyMonth.AddMonths(-1)
                        End If
                        fromDate = New Date(historyMonth.Year, historyMonth.Month, 1)
                        toDate = xArg.HistoryFromDate.AddDays(-1)
                        monthTableName = String.Format("M{0}{1}", historyMonth.Year, historyMonth.ToString("MM", System.Globalization.CultureInfo.InvariantCulture))
                        scrollMessageID = xArg.HistoryFirstMessageID
                        firstMessageID = xArg.HistoryFirstMessageID
                    Else
                        ' On a first load, the document reference is refreshed, the body and
                        ' history IDs are cleared, and a top loading image is added before any
                        ' logs are inserted.
                        isFirstLoad = True
                        _htmlDocument = TryCast(webChat.Document.DomDocument, IHTMLDocument2)
                        ICHAT_TABS.ClearBody(Me, xArg)
                        InsertTopLoadingImage(xArg)
                        ClearPrevData(xArg)
                        xArg.ClearHistoryMessageIDs()
                    End If
                End If
            Catch ex As Exception
                ' A failure in the setup steps is logged, and loading still goes on to the month
                ' tables.
                LogData("AllLog1", ex)
            End Try

            monthTables = OMLOGDB.GetAllMonthTablesDescendingOrder()
            If monthTables.Count = 0 Then
                LoadUserLogsFromServer(xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID, GalleryType.None)
                Exit Sub
            End If

            ' Months with no logs produce no HTML, so the loop moves on to the next older table.
            ' It stops once a month has produced HTML.
            Do While monthCnt < monthTables.Count
                ShowPrevMessageLoader(xArg, scrollMessageID, False)
                If isLoadingPrevious Then
                    ' Finds the index of the requested month. If no table exists for it and it is
                    ' older than the oldest local table, the local logs are exhausted and loading
                    ' continues from the server. Otherwise the next older table is read whole.
                    Dim monthTable As TableLog = monthTables.Where(Function(t) t.MonthTableName = monthTableName).FirstOrDefault()
                    If monthTable IsNot Nothing Then
                        monthCnt = CShort(monthTables.IndexOf(monthTable))
                    Else
                        Dim requestedMonth As New Date(CInt(monthTableName.Substring(1, 4)), CInt(monthTableName.Substring(5, 2)), 1)
                        Dim lastTableName As String = monthTables(monthTables.Count - 1).MonthTableName
                        Dim lastMonth As New Date(CInt(lastTableName.Substring(1, 4)), CInt(lastTableName.Substring(5, 2)), 1)
                        If DateDiff(DateInterval.Month, lastMonth.Date, requestedMonth.Date) < 0 Then
                            LoadUserLogsFromServer(xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID, GalleryType.None)
                            Exit Sub
                        End If
                        ' The list is sorted newest first, so this finds the first table older
                        ' than the requested month. One must exist, because the requested month is
                        ' not older than the oldest table and has no table of its own.
                        monthCnt = CShort(monthTables.FindIndex(Function(t) String.CompareOrdinal(t.MonthTableName, monthTableName) < 0))
                        isLoadingPrevious = False
                    End If
                End If

                ' An index equal to the count is not caught here; only larger values reach this
                ' exit.
                If monthCnt > monthTables.Count Then
                    HidePrevMessageLoader(xArg, scrollMessageID, False)
                    Exit Sub
                End If

                tableName = monthTables(monthCnt).MonthTableName
                ' A continued month is read only within fromDate to toDate, which avoids repeating
                ' messages already shown from that month. Otherwise the whole table is read.
                If isLoadingPrevious Then
                    logs = OMLOGDB.GetLogofUserBetweenDates(tableName, fromDate, toDate, CInt(UserID(_sendKey)))
                Else
                    logs = OMLOGDB.GetLogofUser(tableName, CInt(UserID(xArg.Key)))
                End If

                ' The date header for the message currently at the top is shown before older logs
                ' are inserted above it. A year of 1900 or earlier means no first message date has
                ' been recorded yet.
                If logs IsNot Nothing AndAlso logs.Count > 0 AndAlso xArg.HistoryFirstMessageDate.Year > 1900 Then
                    DisplayDateHeader(chatKey, xArg.HistoryFirstMessageDate, True, False)
                End If

                html.Append(AppendChatLogs(xArg, logs, False, False))
                ' HistoryFromDate is set to day 1 of the table's month. On the next call, the Day
                ' = 1 rule above then moves on to the month before.
                xArg.HistoryFromDate = New Date(CInt(tableName.Substring(1, 4)), CInt(tableName.Substring(5, 2)), 1)

                ' The first returned log becomes the new top of the history, and later calls and
                ' the previous-message link continue from it.
                If logs IsNot Nothing AndAlso logs.Count > 0 Then
                    firstMessageID = logs(0).MessageID
                    xArg.HistoryFirstMessageID = firstMessageID
                    xArg.HistoryFirstMessageDate = ToDateTime(logs(0).CreatedTime)
                    logs.Clear()
                    logs = Nothing
                End If

                If html.Length > 0 Then
                    HidePrevMessageLoader(xArg, scrollMessageID, False)
                    ' The previous-message link, pointing at index monthCnt + 1, is added only
                    ' when an older table exists. After the oldest table, more history comes from
                    ' the server instead.
                    If monthCnt < monthTables.Count - 1 Then
                        html.Insert(0, GetShowPreviousMessageLink(xArg, CShort(monthCnt + 1), firstMessageID, False))
                    End If
                    InsertHtml(xArg.Key, html.ToString())
                End If

                ' If HTML was inserted, the loop exits and one month is loaded per call. If the
                ' month was empty, the index advances and the loop reads the next table.
                If monthCnt < monthTables.Count - 1 Then
                    monthCnt = CShort(monthCnt + 1)
                    isLoadingPrevious = False
                    If html.Length > 0 Then
                        html.Clear()
                        Exit Do
                    End If
                Else
                    ' All local tables have been read, so loading continues from the server,
                    ' starting at the oldest message shown.
                    monthCnt = 0
                    LoadUserLogsFromServer(xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID, GalleryType.None)
                    Exit Sub
                End If
            Loop

            ' A first load scrolls to the newest message. A backward load keeps the previous top
            ' message in view.
            If isFirstLoad Then
                ScrollToBottom(xArg, False, False)
            Else
                ScrollMessage(xArg, scrollMessageID)
                ScrollForSmoothLoad(xArg, 0)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a history request to the current chat partner and sends it to the server. The request
    ''' asks for up to _noOfMessage messages before lastMessageID and fromDate, optionally filtered
    ''' by gallery type.
    ''' </summary>
    Public Sub LoadUserLogsFromServer(fromDate As Date, lastMessageID As String, Optional galleryFilter As GalleryType = GalleryType.None)
        Try
            ' A year of 1900 marks an unset date, and in that case the request starts from the
            ' current time.
            If fromDate.Year = 1900 Then
                fromDate = Now
            End If
            Dim historyRequest As New OM.Packet.protocol.client.Message()
            historyRequest.Id = GetUniqueAlphaNumericID()
            historyRequest.Type = CType(4, OM.Packet.protocol.client.MessageType)
            historyRequest.From = ExClient.Client().MyJid
            historyRequest.To = _sendKey
            ' "mt", "mid", "dt", "tmsg" and the optional "filter_type" are the request attributes.
            ' The date is sent in UTC format.
            historyRequest.SetAttribute("mt", 15)
            historyRequest.SetAttribute("mid", lastMessageID)
            historyRequest.SetAttribute("dt", StringHelper.UTCFormatDate(fromDate))
            historyRequest.SetAttribute("tmsg", CInt(_noOfMessage))
            If galleryFilter <> GalleryType.None Then
                historyRequest.SetAttribute("filter_type", GalleryFilterToken(galleryFilter))
            End If
            LOADED_PREV_MESSAGE = False
            ToDoTask.Add(ExClient.Client(), historyRequest.Id, historyRequest, False, False, 0)
            ExClient.Client().Send(historyRequest)
        Catch ex As Exception
            LogData("LoadUserLogsFromServer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each range loader clears the stored history message IDs, records the history type, and loads
    ''' a window that ends today. The last argument is the month count given to GetChatLogforDate: 3
    ''' here, and 1 for the one-month, seven-day, three-day, yesterday and today ranges.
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
    ''' TodayLogClick is True only while GetChatLogforDate runs for today's range.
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
    ''' Both menu items of the pair share this handler, which acts on the current chat's arguments.
    ''' </summary>
    Private Sub mnuAllLog_Click(sender As Object, e As EventArgs) Handles mnuAllLog.Click, mnuAllHistory.Click
        OnAllLogClick(GetExtendsArg())
    End Sub

    ''' <summary>
    ''' Unlike the other range handlers, this one has no already-checked guard, so every call
    ''' reaches AllLog. Exceptions are swallowed without logging.
    ''' </summary>
    Private Sub OnAllLogClick(xArg As ExtendsChatArgs)
        Try
            xArg.ClearHistoryMessageIDs()

            ' Mnu and Mnutop hold the selected item of each menu pair. The old Mnutop is unchecked
            ' before it is replaced, and then both new items are checked.
            Mnu = mnuAllLog

            If Mnutop IsNot Nothing Then
                Mnutop.Checked = False
            End If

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
            OnLast1MonthClick(GetExtendsArg())

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each range handler pairs two menu items and does nothing if the range is already checked, so
    ''' choosing the current range again does not reload history.
    ''' </summary>
    Private Sub OnLast1MonthClick(xArg As ExtendsChatArgs)
        Try
            If mnuLast1Month.Checked Then Return
            Mnu = mnuLast1Month
            If Mnutop IsNot Nothing Then
                Mnutop.Checked = False
            End If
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
            OnLast3DaysClick(GetExtendsArg())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLast3DaysClick(xArg As ExtendsChatArgs)
        Try
            If mnuLast3Days.Checked Then Return
            Mnu = mnuLast3Days
            If Mnutop IsNot Nothing Then
                Mnutop.Checked = False
            End If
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
            OnLast3MonthsClick(GetExtendsArg())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLast3MonthsClick(xArg As ExtendsChatArgs)
        Try
            If mnuLast3Months.Checked Then Return
            Mnu = mnuLast3Months
            If Mnutop IsNot Nothing Then
                Mnutop.Checked = False
            End If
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
            OnLast7DaysClick(GetExtendsArg())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLast7DaysClick(xArg As ExtendsChatArgs)
        Try
            If mnuLast7Days.Checked Then Return
            Mnu = mnuLast7Days
            If Mnutop IsNot Nothing Then
                Mnutop.Checked = False
            End If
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
            OnTodayClick(GetExtendsArg())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' TodayLogClick is set here and again inside TodayLog. Both set it back to False afterwards,
    ''' so it stays True for the whole menu update and load.
    ''' </summary>
    Private Sub OnTodayClick(xArg As ExtendsChatArgs)
        Try
            If mnuToday.Checked Then Return
            Mnu = mnuToday
            If Mnutop IsNot Nothing Then
                Mnutop.Checked = False
            End If
            Mnutop = mnuToday1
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
            OnYesterdayClick(GetExtendsArg())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnYesterdayClick(xArg As ExtendsChatArgs)
        Try
            If mnuYesterday.Checked Then Return
            Mnu = mnuYesterday
            If Mnutop IsNot Nothing Then
                Mnutop.Checked = False
            End If
            Mnutop = mnuYesterday1
            UnCheckHistoryMenu()
            mnuYesterday.Checked = True
            mnuYesterday1.Checked = True
            YesterdayLog(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
