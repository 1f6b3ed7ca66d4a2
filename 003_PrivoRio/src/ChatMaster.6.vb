' Loads stored chat history into the embedded browser view. Gallery listings are loaded the same
' way, filtered by gallery type. When local log saving is off, both paths fetch from the server
' instead. Otherwise they read month-named log tables, build HTML with AppendChatLogs and insert
' it into the page through script calls. Each run records the earliest loaded message ID and date
' on the ExtendsChatArgs, so the next run can load older messages above that anchor. The gallery
' path also uses the shared userloglistcount and logArg.Months fields, which carry state between
' its recursive calls through GalleryLog.
Imports mshtml
Imports OM
Imports OM.Common
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.RD
Imports OM.ICSpider
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.User
Imports System.IO

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Reads chat rows month by month from StartDate to EndDate and renders them. Afterwards it
    ''' updates the history anchor, the "show previous" link and the unread-message follow-up work.
    ''' </summary>
    Private Sub GetChatLogforDate(ByVal xArg As ExtendsChatArgs, ByVal logArg As ChatLogArg)

        Try

            Dim groupedUserLogList As List(Of UserLog)

            If xArg.IsSearchMessage Then
                xArg.ClearSearchMessage()
            End If

            ' With local log saving off, history comes from the server, starting at the current
            ' top message, and nothing else in this method runs.
            If CHATLOG_SAVE = False Then
                LoadUserLogsFromServer(xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID, Modcommon.GalleryType.None)
                Return
            End If

            Dim StartDate As Date = logArg.StartDate
            Dim EndDate As Date = logArg.EndDate
            Dim Months As Integer = logArg.Months

            Dim tablename As String
            Dim chatTime As Date
            Dim firstHTMLTime As Date = xArg.HistoryFirstMessageDate
            Dim firstHTMLMSGID As String = xArg.HistoryFirstMessageID
            Dim isFirst As Boolean = False
            Dim firstmsgid As String = String.Empty
            Dim firstDate As Date = New Date(599266080000000000)


            Dim isScrollActivated As Boolean = xArg.ActivatedShowPreviousMessages
            Dim isLoadMorefunctionality As Boolean = xArg.IsLoadMoreMessagesIfNotExists

            ' Everything below needs the browser control, so a disposed browser ends the call
            ' before any argument flags are changed.
            If (IsWebBrowserDisposed(True)) Then
                Return
            End If

            SetPrevHighlightsLength()
            ' These flags are captured in isScrollActivated and isLoadMorefunctionality above and
            ' reset here, so later calls start clear. The captured copies decide the empty-result
            ' handling further down.
            xArg.ActivatedShowPreviousMessages = False
            xArg.IsLoadMoreMessagesIfNotExists = False

            Try


                If webChat.Document Is Nothing Then
                    BrowserControlDocumentWrite()
                    LoadStyleSheet()
                End If


                _htmlDocument = TryCast(webChat.Document.DomDocument, IHTMLDocument2)

                ' These reset the history position captured from xArg. The rendering below then
                ' treats the load as fresh: it appends and scrolls to the bottom. They keep their
                ' captured values only if an exception is thrown earlier in this Try.
                firstHTMLTime = New Date(599266080000000000)
                firstHTMLMSGID = String.Empty
                isFirst = True

                ClearPrevData(xArg)


            Catch ex As Exception
                OM.Common.Func.LogData("GetChatLogforDate1", ex)

            End Try

            Dim s As System.Text.StringBuilder = New Text.StringBuilder()

            ChatTime = StartDate

            ShowPrevMessageLoader(xArg, firstHTMLMSGID, False)

            Dim HTMLContent As String = String.Empty

            ' Visits one log table per month, Months + 1 times. ChatTime moves forward one month
            ' per pass from StartDate.
            For i = 1 To Months + 1
                ' A month past EndDate is skipped unless it is EndDate's own month. With EndDate
                ' on 15 March, a ChatTime of 20 March is still queried, but 1 April is skipped.
                If ChatTime > EndDate AndAlso ChatTime.Month.Equals(EndDate.Month) = False Then
                    ChatTime = ChatTime.AddMonths(1)
                    Continue For
                End If


                ' Each month has its own table, named from ChatTime. The query used depends on the
                ' chat kind: chat room, group chat, or one-to-one by user ID.
                tablename = Modcommon.OMLOGDB.CTableName(
                ChatTime)
                If xArg.IsChatRoom Then
                    groupedUserLogList = Modcommon.OMLOGDB.GetGroupChatLogbetweenDates(tablename, StartDate, EndDate, xArg.Key)
                ElseIf xArg.IsGroupChat Then
                    groupedUserLogList = Modcommon.OMLOGDB.GetGroupChatLog(tablename, xArg.Key)
                Else
                    groupedUserLogList = Modcommon.OMLOGDB.GetLogofUserBetweenDates(tablename, StartDate, EndDate, Modcommon.UserID(xArg.key))
                End If


                If (groupedUserLogList IsNot Nothing AndAlso groupedUserLogList.Count > 0) Then
                    ' Only the first month that returns rows sets the anchor, from that list's
                    ' first entry. For chat rooms, StartDate is also narrowed to that message's
                    ' day, so later month queries start from it.
                    If (String.IsNullOrEmpty(firstmsgid)) Then
                        firstmsgid = groupedUserLogList(0).MessageID
                        firstDate = groupedUserLogList(0).CreatedTime.ToDateTime()
                        If xArg.IsChatRoom Then
                            StartDate = firstDate.Date
                        End If

                    End If

                    s.Append(AppendChatLogs(xArg, groupedUserLogList, False, False))


                End If


                ChatTime = ChatTime.AddMonths(1)

            Next i

            ' Only the last month's list is still referenced here, so only that one is cleared.
            If groupedUserLogList IsNot Nothing AndAlso groupedUserLogList.Count > 0 Then
                groupedUserLogList.Clear()
                groupedUserLogList = Nothing
            End If


            ' The body is cleared and the top loader inserted, unless this load came from
            ' scrolling up. Today's history always clears.
            If (isFirst) Then

                'clear the chat body , inject top loading image.
                'Clear the existing content from the chatboxes
                If isScrollActivated = False OrElse xArg.ChatHistoryType = ChatHistoryType.Today Then
                    ICHAT_TABS.ClearBody(Me, xArg)
                    InsertTopLoadingImage(xArg)
                End If
            End If

            ' Rows were found, so the earliest message becomes the new history anchor for the next
            ' "previous" request.
            If s.Length > 0 Then

                xArg.HistoryFromDate = firstDate
                xArg.HistoryFirstMessageID = firstmsgid
                xArg.HistoryFirstMessageDate = firstDate

            Else
                ' With nothing found: Today's view resets the anchor to the fixed default date and
                ' clears stored IDs. A scroll or load-more request goes back through ChatLog,
                ' passing False for load-more and True for scroll. Any other case just shows the
                ' previous-messages link, one month fewer.
                If (xArg.ChatHistoryType = ChatHistoryType.Today) Then
                    xArg.HistoryFromDate = New Date(599266080000000000)
                    xArg.ClearHistoryMessageIDs()
                ElseIf isScrollActivated OrElse isLoadMorefunctionality Then
                    ChatLog(logArg.ChatKey, xArg.ChatHistoryType, IIf(isLoadMorefunctionality, False, True))
                Else
                    'Show Previous Message
                    DisplayShowPreviousMessageLink(xArg, Months - 1, firstHTMLMSGID, False)
                End If

                Return
            End If

            HidePrevMessageLoader(xArg, firstHTMLMSGID, False)

            ' With an anchor message, older HTML is inserted above it and the view scrolls back to
            ' it. Without one, the HTML is appended and the view jumps to the bottom.
            If Not String.IsNullOrEmpty(firstHTMLMSGID) Then
                ' The date header is drawn only when the anchor time's year is after 1900.
                If firstHTMLTime.Year > 1900 Then
                    DisplayDateHeader(xArg.Key, firstHTMLTime, True, False)
                End If

                InsertHtml(xArg.Key, s.ToString())
                ScrollMessage(xArg, firstHTMLMSGID)
            Else
                AppendHtml(xArg.Key, s.ToString(), "")
                ScrollToBottom(xArg, False, False)
            End If


            s.Clear()

            If (xArg.ChatHistoryType <> ChatHistoryType.Today) Then
                DisplayShowPreviousMessageLink(xArg, Months - 1, firstmsgid, False)
            End If

            ' Unread follow-up applies only to one-to-one messages with a known partner.
            If xArg.MessageType = MessageType.Message AndAlso xArg.ToUser IsNot Nothing Then

                If xArg.UnreadMessages IsNot Nothing AndAlso xArg.UnreadMessages.Count > 0 Then

                    ' An interval task, keyed per user as "UNREAD_" plus the ID, updates unread
                    ' state with an argument of 3. It is added only when the partner is Available,
                    ' Busy or Away.
                    Select Case xArg.ToUser.UserStatus
                        Case UserStatus.Available, UserStatus.Busy, UserStatus.Away
                            ToDoIntervalTask.Add("UNREAD_" & xArg.ToUser.UserId, AddressOf BeginInvokeUpdateUnreadMessage, 3)

                    End Select

                ElseIf xArg.AllUnreadMessages IsNot Nothing AndAlso xArg.AllUnreadMessages.Count > 0 Then


                    MoveAllUnReadMessageID(xArg)

                End If
            End If

            DownloadForwardAutoFiles()


            ' New messages are checked only when all three hold: the chat has unread entries, its
            ' tab is active, and the window is active.
            If UnreadMessageCollection.CheckUserExists(xArg.Key) AndAlso IsActiveChatTab(xArg.Key) AndAlso WinMod.IsActiveWindow(CType(Me.Handle, Long)) Then
                CheckNewMessageExists()
            End If


            SetScrollPosition(xArg)
        Catch ex As Exception

            OM.Common.Func.LogData("GetChatLogforDate", ex)

        End Try

    End Sub

    ''' <summary>
    ''' Toggles the gallery's "nothing found" message. If the page reports one exists, it is hidden
    ''' and nothing is added. Otherwise a localized notice is built in a div with ID "gallerynot-"
    ''' plus the key and passed to page script.
    ''' </summary>
    Private Sub InsertGalleryNotFoundMessage(ByVal xArg As ExtendsChatArgs)

        Try

            If CBool(webChat.Document.InvokeScript("checkgallerynotfoundmessage", New String() {xArg.Key})) Then
                webChat.Document.InvokeScript("hidegallerynotfoundmessage", New String() {xArg.Key})
                Return
            End If


            Dim galleryname As String = GetGalleryName(xArg.galleryview)

            Dim defaulttext As String = String.Format("<div id='gallerynot-{0}' class='msg_alertstatus_main' style='padding-top:20px' ><div class='radius_box'><span class='msg_alertstatus'>{1}</span></div></div><br />", xArg.Key, galleryname)

            webChat.Document.InvokeScript("showgallerynotfoundmessage", New String() {xArg.Key, defaulttext})

        Catch ex As Exception
            OM.Common.Func.LogData("GetChatLogforDate", ex)

        End Try

    End Sub

    ''' <summary>
    ''' Maps a gallery type to localized empty-state text. Types not listed keep the translated
    ''' "Images" default. If an exception is logged, the function reaches its end without a Return
    ''' and yields Nothing.
    ''' </summary>
    Private Function GetGalleryName(galleryview As Modcommon.GalleryType) As String

        Try
            Dim defaulttext As String = String.Empty

            defaulttext = ChangeLanguageForText("Images")
            Select Case galleryview
                Case Modcommon.GalleryType.AllFiles
                    defaulttext = ChangeLanguageForText("No file messages available")
                Case Modcommon.GalleryType.Images
                    defaulttext = ChangeLanguageForText("No image messages available")
                Case Modcommon.GalleryType.WordEXCELPDF
                    defaulttext = ChangeLanguageForText("No Word messages available")
                Case Modcommon.GalleryType.Poll
                    defaulttext = ChangeLanguageForText("No poll messages available")
                Case Modcommon.GalleryType.Links
                    defaulttext = ChangeLanguageForText("No link messages available")

                Case Modcommon.GalleryType.AudioVideos
                    defaulttext = ChangeLanguageForText("No AV messages available")
                Case Modcommon.GalleryType.Others
                    defaulttext = ChangeLanguageForText("No Other messages available")
                Case Modcommon.GalleryType.Starred
                    defaulttext = ChangeLanguageForText("No star messages available")

            End Select


            Return defaulttext
        Catch ex As Exception
            OM.Common.Func.LogData("GetGalleryName", ex)
        End Try
    End Function


    ''' <summary>
    ''' Loads one month table of gallery rows for the selected gallery type. It keeps calling
    ''' GalleryLog on the next older table until at least 10 rows have been gathered or the tables
    ''' run out.
    ''' </summary>
    Private Sub GetGalleryLogforDate(ByVal xArg As ExtendsChatArgs, ByVal logArg As ChatLogArg)

        Try

            Dim groupedUserLogList As List(Of UserLog)

            If CHATLOG_SAVE = False Then

                ' An unset gallery view of 0 falls back to AllFiles before the server request.
                If xArg.GalleryView = 0 Then
                    xArg.GalleryView = Modcommon.GalleryType.AllFiles
                End If

                ' Starred items are not requested from the server here. The loaders are cleared
                ' and the empty notice is shown instead.
                If xArg.GalleryView = Modcommon.GalleryType.Starred Then
                    HideGalleryPrevMessageLoader(xArg, xArg.GalleryHistoryFirstMessageID)
                    HideGalleryLoadingImage(xArg)
                    InsertGalleryNotFoundMessage(xArg)
                    Return
                End If


                ' The first page shows the full loading image. Later pages show the loader at the
                ' current top message.
                If String.IsNullOrEmpty(xArg.GalleryHistoryFirstMessageID) Then
                    ShowGalleryLoadingImage(xArg)

                Else
                    ShowGalleryPrevMessageLoader(xArg, xArg.GalleryHistoryFirstMessageID)
                End If

                ' A False result from the server load hides both loaders and shows the empty
                ' notice.
                If LoadChatRoomLogsFromServer(xArg, xArg.GalleryHistoryFirstMessageDate, xArg.GalleryHistoryFirstMessageID, xArg.GalleryView) = False Then
                    HideGalleryPrevMessageLoader(xArg, xArg.GalleryHistoryFirstMessageID)
                    HideGalleryLoadingImage(xArg)
                    InsertGalleryNotFoundMessage(xArg)
                End If


                Return
            End If

            Dim StartDate As Date = logArg.StartDate
            Dim EndDate As Date = logArg.EndDate
            Dim Months As Integer = logArg.Months

            Dim firstDate As Date = xArg.GalleryHistoryFirstMessageDate


            Dim tablename As String


            Dim firstmsgid As String = xArg.GalleryHistoryFirstMessageID
            Dim firstDate1 As String = String.Empty
            Dim firstDate2 As Date = New Date(599266080000000000)


            ' Month tables come newest first. logArg.Months indexes into this list across
            ' recursive calls.
            Dim logList As List(Of TableLog) = Modcommon.OMLOGDB.GetAllMonthTablesDescendingOrder()

            If (IsWebBrowserDisposed(True)) Then
                Return
            End If

            Try



                _htmlDocument = TryCast(webChat.Document.DomDocument, IHTMLDocument2)


                ClearGalleryPrevData(xArg)


            Catch ex As Exception
                OM.Common.Func.LogData("GetGalleryLogforDate", ex)

            End Try


            Dim s As System.Text.StringBuilder = New Text.StringBuilder()

            ShowGalleryPrevMessageLoader(xArg, firstmsgid)

            ' Pending window messages, such as painting the loader, are processed before the
            ' database query runs.
            System.Windows.Forms.Application.DoEvents()


            Dim HTMLContent As String = String.Empty


            ' Only the table for EndDate's month is read on each call.
            tablename = Modcommon.OMLOGDB.CTableName(EndDate)
            If xArg.IsChatRoom Then
                groupedUserLogList = Modcommon.OMLOGDB.GetGalleryGroupChatLogbetweenDates(tablename, StartDate, EndDate, xArg.Key, xArg.GalleryView)
            ElseIf xArg.IsGroupChat Then
                groupedUserLogList = Modcommon.OMLOGDB.GetGalleryGroupChatLog(tablename, xArg.Key, xArg.GalleryView)
            Else
                groupedUserLogList = Modcommon.OMLOGDB.GetGalleryLogofUserBetweenDates(tablename, StartDate, EndDate, Modcommon.UserID(xArg.key), xArg.GalleryView)
            End If

            If (groupedUserLogList IsNot Nothing AndAlso groupedUserLogList.Count > 0) Then

                ' The list's last entry becomes the gallery anchor. firstDate1 holds its message
                ' ID and firstDate2 its time.
                If String.IsNullOrEmpty(groupedUserLogList(groupedUserLogList.Count - 1).MessageID) = False Then
                    firstDate1 = groupedUserLogList(groupedUserLogList.Count - 1).MessageID

                    firstDate2 = groupedUserLogList(groupedUserLogList.Count - 1).CreatedTime.ToDateTime()
                    If xArg.IsChatRoom Then
                        StartDate = firstDate2.Date
                    End If


                End If
                s.Append(AppendChatLogs(xArg, groupedUserLogList, False, True))

            End If


            If groupedUserLogList IsNot Nothing AndAlso groupedUserLogList.Count > 0 Then
                ' userloglistcount persists across calls and sums rows over successive months.
                userloglistcount = userloglistcount + groupedUserLogList.Count
                groupedUserLogList.Clear()
                groupedUserLogList = Nothing
            End If


            ' Once at least 10 rows are gathered, the count resets and the anchor advances. For
            ' example, 4 rows then 7 rows gives 11 on the second call.
            If s.Length > 0 AndAlso userloglistcount >= 10 Then
                userloglistcount = 0
                xArg.GalleryHistoryFirstMessageID = firstDate1
                xArg.GalleryHistoryFirstMessageDate = firstDate2

            Else

                ' Under 10 rows: what was found is inserted now, and the next older table is
                ' requested. When no tables remain, the anchor is kept if one was found. Because s
                ' was cleared after that insert, the rendering below adds no further rows.
                If s.Length > 0 Then
                    InsertGalleryHtml(xArg.Key, s.ToString())
                    s.Clear()
                End If


                logArg.Months += 1

                If logArg.Months < logList.Count Then
                    GalleryLog(logArg.ChatKey, xArg.GalleryChatHistoryType, logArg.Months, True)
                    Return
                Else


                    If Not String.IsNullOrEmpty(firstDate1) Then
                        xArg.GalleryHistoryFirstMessageID = firstDate1
                        xArg.GalleryHistoryFirstMessageDate = firstDate2
                    End If

                    GalleryScrollMessage(xArg, firstmsgid)

                End If

            End If

            HideGalleryPrevMessageLoader(xArg, firstmsgid)


            If Not String.IsNullOrEmpty(firstmsgid) Then

                webChat.Document.InvokeScript("hidegallerynotfoundmessage", New String() {xArg.Key})

                InsertGalleryHtml(xArg.Key, s.ToString())

                GalleryScrollMessage(xArg, firstmsgid)

            Else

                webChat.Document.InvokeScript("hidegallerynotfoundmessage", New String() {xArg.Key})
                AppendGalleryHtml(xArg.Key, s.ToString(), "")
                webChat.Document.InvokeScript("galleryscrolltotop", New String() {"galleryinfo_" & xArg.Key})

            End If

            s.Clear()

            ' Months is the value from entry, before the increments above. A previous-messages
            ' link is offered while older tables remain. Otherwise the empty notice appears if the
            ' page reports no gallery content.
            If Months < (logList.Count - 1) Then
                logArg.Months += 1
                DisplayGalleryShowPreviousMessageLink(xArg, logArg.Months, firstDate1)
            Else
                If CBitToBoolean(webChat.Document.InvokeScript("havegallerycontent", New String() {xArg.Key})) = False Then

                    InsertGalleryNotFoundMessage(xArg)
                End If
            End If


        Catch ex As Exception

            OM.Common.Func.LogData("GetChatLogforDate", ex)

        End Try

    End Sub


End Class
