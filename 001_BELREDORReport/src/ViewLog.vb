Imports System.Net
Imports System.Text
Imports System.Windows.Forms
Imports OM.Common.ApplicationData
Imports OM.Common.Modcommon
Imports OM.Common.ImageHandler
Imports OM.User.UserServices
Imports OM.User
Imports OM.Common
Imports BELREDOR.Report.CsvLog

''' <summary>
''' Builds one HTML string of chat history in _logs from CSV log records returned by ReadLog. Output
''' is paged by day: at each day boundary, once _chatCount reaches _pageSize, it appends a "load
''' more" link and stops. _lastDate records where the page stopped, so the next call resumes from
''' that day. Reaction and vote records are not rendered; they are collected into ReactVoteLogs
''' instead.
''' </summary>
Public Class ViewLog
    ''' <summary>
    ''' Accumulates every HTML fragment that the AppendChatLog overloads write; GetLogList returns
    ''' it and ClearLog empties it.
    ''' </summary>
    Private _logs As New StringBuilder()
    ''' <summary>
    ''' _prevName and _prevDate hold the sender name and local time of the last rendered message;
    ''' IsLastUser compares against them to hide a repeated name and time.
    ''' </summary>
    Private _prevName As String
    ''' <summary>
    ''' _lastDate is set at each day boundary from the raw, non-local record time, so it matches the
    ''' raw-time filter that later calls apply.
    ''' </summary>
    Private _prevDate, _lastDate As Date
    ''' <summary>
    ''' Message ID of the last rendered message; it becomes part of the element id of the "load
    ''' more" link.
    ''' </summary>
    Private _lastMessageID As String
    ''' <summary>
    ''' Number of messages rendered since the last page break; it is reset to 0 whenever the page
    ''' limit is reached.
    ''' </summary>
    Private _chatCount As Integer
    ''' <summary>
    ''' Header name of the current one-to-one block; when a message's parties differ from it,
    ''' AppendChatLog opens a new block.
    ''' </summary>
    Private _newName As String
    ''' <summary>
    ''' When true, the next rendered message opens a new header block with the other background;
    ''' IsLastUser returns false while it is set.
    ''' </summary>
    Private _startChat As Boolean
    ''' <summary>
    ''' Alternates between "whitebk" and "greybk" each time a block or day section opens; it is
    ''' written as the id of the wrapping div and also selects the reply quote's background.
    ''' </summary>
    Private _clrbk As String = "whitebk"
    ''' <summary>
    ''' Group chat or room key rendered last; a change of key triggers a new participant header
    ''' (group chats) or a reload and room header (rooms).
    ''' </summary>
    Private _prevGroupchatKey As String
    ''' <summary>
    ''' User list from GetAllUsers, loaded lazily on the first AppendLog and dropped by ClearAll;
    ''' IDs are resolved to names through it.
    ''' </summary>
    Private _aUsers As List(Of UserInfo)
    Private _fileLogPath As String = String.Empty
    Private _isFileLog As Boolean
    ''' <summary>
    ''' Captured from the current culture when the object is created and used for the orange date
    ''' line of each day section.
    ''' </summary>
    Private _dateFormat As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
    ''' <summary>
    ''' Cached records from ReadLog; AppendLog reloads them only when empty or in all-user mode, and
    ''' AppendChatRoomLog reloads them when the room changes.
    ''' </summary>
    Private _chatLogs As List(Of CsvLogDetails)
    ''' <summary>
    ''' Reaction and vote records collected during rendering; for reactions, AddReactVoteLog keeps
    ''' one entry per message and user.
    ''' </summary>
    Private _reactVoteLogs As List(Of CsvLogDetails) = New List(Of CsvLogDetails)
    ''' <summary>
    ''' _logPath is passed to every ReadLog call; _isMyLog selects whether edit and delete rows are
    ''' merged into their originals and then trimmed.
    ''' </summary>
    Private _logPath As String
    Private _isMyLog As Boolean
    Public ReadOnly Property LastMessageID As String
        Get
            Return _lastMessageID
        End Get
    End Property
    Public ReadOnly Property ChatCount As Integer
        Get
            Return _chatCount
        End Get
    End Property

    ''' <summary>
    ''' Page threshold in rendered messages; it is only checked at day boundaries, so a page can
    ''' pass it by up to one day's messages.
    ''' </summary>
    Private _pageSize As Integer = 100
    Public ReadOnly Property PageSize As Integer
        Get
            Return _pageSize
        End Get
    End Property
    Public ReadOnly Property LastDate As Date
        Get
            Return _lastDate
        End Get
    End Property
    ''' <summary>
    ''' Set by the caller in all-user mode so that only the first user rendered for a day writes the
    ''' date header; AppendLog clears it after each day boundary.
    ''' </summary>
    Public IsNewDate As Boolean
    ''' <summary>
    ''' IDs of users added in all-user mode, each stored once; GetLogList and ClearAll empty it.
    ''' </summary>
    Private _displayedUsers As List(Of Long) = New List(Of Long)
    Public ReadOnly Property DisplayedUsers As List(Of Long)
        Get
            Return _displayedUsers
        End Get
    End Property
    ''' <summary>
    ''' Room keys rendered by AppendChatRoomLog, each stored once.
    ''' </summary>
    Private _displayedRooms As List(Of String) = New List(Of String)
    Public ReadOnly Property DisplayedRooms As List(Of String)
        Get
            Return _displayedRooms
        End Get
    End Property
    Public ReadOnly Property ReactVoteLogs As List(Of CsvLogDetails)
        Get
            Return _reactVoteLogs
        End Get
    End Property

    ''' <summary>
    ''' The optional flag defaults to treating the log as the viewer's own, which enables edit and
    ''' delete trimming.
    ''' </summary>
    Public Sub New(ByVal logPath As String, Optional ByVal isMyLog As Boolean = True)
        Try
            ' Starts the previous date at a fixed sentinel so that the first message processed
            ' opens a date section.
            _prevDate = New Date(Long.Parse("599266080000000000"))
            _logPath = logPath
            _isMyLog = isMyLog
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the builder and then replaces it, so the next page starts from empty output.
    ''' </summary>
    Public Sub ClearLog()
        Try
            _logs.Clear()
            _logs = New StringBuilder
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the HTML accumulated so far without clearing it, and resets the displayed user and
    ''' room lists and the mention cache as a side effect.
    ''' </summary>
    Public Function GetLogList() As Object
        ClearUsersAndRooms()
        ClearMentionUserCache()
        Return _logs.ToString()
    End Function

    ''' <summary>
    ''' Renders one-to-one log records for userID between the two dates. It returns False when the
    ''' page limit was hit and a "load more" link was appended, and True otherwise, including when
    ''' there are no records or an error was logged. childUser and searchUserID narrow the records
    ''' to one sender ID; isFileOnly keeps file records only.
    ''' </summary>
    Public Function AppendLog(ByVal startDate As Date, ByVal endDate As Date, ByVal userID As Long, ByVal isFileOnly As Boolean, Optional ByVal isAllUser As Boolean = False, Optional searchUserID As Long = 0, Optional childUser As Long = 0) As Boolean
        Dim selectUser As UserInfo = Nothing
        Dim IsEdited As Boolean = False
        Try
            Dim u As String = String.Empty
            Dim fromName As String = String.Empty

            ' Records are read, sorted and trimmed once and then reused across paged calls;
            ' all-user mode reloads them on every call and adds the user to DisplayedUsers once.
            If _chatLogs Is Nothing OrElse isAllUser Then
                If isAllUser Then
                    If _displayedUsers.Where(Function(id) id = userID).Count = 0 Then
                        _displayedUsers.Add(userID)
                    End If
                End If

                _chatLogs = ReadLog(_logPath, startDate, endDate)
                ' Nothing to render counts as a finished page, so the caller is not asked to load
                ' more.
                If _chatLogs Is Nothing OrElse _chatLogs.Count = 0 Then
                    Return True
                End If

                ' Sorting puts edit and delete rows next to their original; for the viewer's own
                ' log they are then folded into the original and removed.
                _chatLogs = SortEditDeleteMessages(_chatLogs)
                If (_isMyLog) Then
                    _chatLogs = TrimEditDeleteMessages(_chatLogs)
                End If
            End If

            If _aUsers Is Nothing Then
                _aUsers = GetAllUsers()
            End If

            If userID > 0 Then
                ' The user ID is compared numerically through CDbl; when no user matches, u stays
                ' empty and is used as the viewer's name in headers.
                selectUser = _aUsers.Where(Function(x) x.UserId = CDbl(userID.ToString())).FirstOrDefault
                If selectUser IsNot Nothing Then
                    u = selectUser.Name
                End If
            End If

            Dim dateList As List(Of CsvLogDetails) = _chatLogs
            ' Resumes after a page break: only records created before the day after _lastDate are
            ' kept. For example, a stop at 10 March keeps records before 11 March 00:00, so the
            ' unrendered 10 March section is shown first on the next call.
            If (_lastDate.Year > 1900) Then
                dateList = dateList.Where(Function(m) ConvertDateString(m.CreatedTime) < _lastDate.AddDays(1)).ToList
            End If

            ' Restricts the records to those whose UserID string equals childUser.
            If childUser > 0 Then
                dateList = dateList.Where(Function(m) (m.UserID = childUser.ToString())).ToList
            End If

            If (isFileOnly) Then dateList = dateList.Where(Function(m) m.IsFile = "1").ToList

            ' Group chat records are taken before the searchUserID filter below, so the day's
            ' group chats are not narrowed by it.
            Dim groupChats As List(Of CsvLogDetails) = dateList.Where(Function(m) m.IsGroupChat = "1").ToList
            ' Reset so that the first record of this call opens a date section and a group chat
            ' header.
            _prevDate = New Date(Long.Parse("599266080000000000"))
            _prevGroupchatKey = String.Empty

            If searchUserID > 0 Then
                dateList = dateList.Where(Function(log) log.UserID = searchUserID.ToString()).ToList
            End If

            Dim IsDeleted As Boolean = False
            For Each displayChat As CsvLogDetails In dateList
                Try
                    ' Reactions and votes are diverted to ReactVoteLogs rather than rendered; sent
                    ' ones ("S") are attributed to the viewing user first, so AddReactVoteLog
                    ' deduplicates them under that ID.
                    If CBoolean(displayChat.IsReactedMessage) OrElse CBoolean(displayChat.IsVotedMessage) Then
                        If displayChat.Type.Equals("S") Then displayChat.UserID = userID.ToString()
                        AddReactVoteLog(displayChat)
                        Continue For
                    End If

                    Dim fromChatTime As Date = ConvertDateString(displayChat.CreatedTime)
                    Dim chatTime As Date = fromChatTime.ToLocalTime()
                    ' Day change is detected on local dates; the sentinel previous date forces a
                    ' section on the first record.
                    If _prevDate.Year = 1900 OrElse DateDiff(DateInterval.Day, _prevDate.Date, chatTime.Date) <> 0 Then
                        _startChat = True
                        _lastDate = fromChatTime.Date
                        ' The page limit is checked before the new day is rendered, so the page
                        ' ends on a full day. In all-user mode the check moves after the loop.
                        ' When printing, there is no limit.
                        If Not isAllUser AndAlso _chatCount >= _pageSize AndAlso Not IsPrintLog Then
                            _chatCount = 0
                            DisplayShowPreviousMessageLink()
                            Return False
                        End If

                        ' In all-user mode the date header is written only when the caller set
                        ' IsNewDate, so several users share one header per day.
                        If Not isAllUser OrElse (isAllUser AndAlso IsNewDate) Then
                            AppendChatLog("<div class=""logdateorange"">" & chatTime.ToString(_dateFormat) & "</div><div class=""datebox""> <span class=""datefont"">" & chatTime.ToString("dd") & "<br></span><span class=""monthfont"">" & chatTime.ToDateHeaderFormat & "</span></div><br><br>")
                        End If
                        IsNewDate = False
                        If isAllUser Then
                            AppendChatLog("<div class='nameheader'>" & GetUserImage(selectUser, u, "middle") & "   " & WebUtility.HtmlEncode(u) & "</div>")
                        End If

                        ' Cleared before the group chats are rendered so their sender grouping
                        ' does not inherit the previous day's state.
                        _prevName = String.Empty
                        _prevDate = New Date(Long.Parse("599266080000000000"))

                        ' All group chats of this local day are rendered in one block at the start
                        ' of the day, before the day's one-to-one messages.
                        Dim dateGrpChats As List(Of CsvLogDetails) = groupChats.Where(Function(m) ConvertDateString(m.CreatedTime).ToLocalTime().Date = chatTime.Date).ToList
                        AppendGroupChatLog(u, dateGrpChats)
                        ' Set again after the group block, so the next one-to-one message opens
                        ' its own header and background.
                        _startChat = True
                    End If

                    ' Group records were already rendered in the day's group block above, so they
                    ' are skipped here.
                    If CBoolean(displayChat.IsGroupChat) Then Continue For

                    Dim strAttachedFiles As String = String.Empty
                    Dim displayName As String = String.Empty
                    Dim msg As String = displayChat.Message
                    ' API notifications get URL and name-to-link conversion before the common
                    ' markdown and line-break formatting.
                    If CBoolean(displayChat.IsApiNotify) Then
                        msg = ConvertUrl(msg)
                        msg = ConvertNameToLink(msg)
                    End If

                    Dim replyMessage As String = String.Empty
                    Dim replyMsg As JsonMessage = Nothing

                    msg = FormatWhatsAppMarkdown(msg)
                    msg = ReplaceNewlineToBR(msg)

                    ' GetReplyMessage returns the quoted message HTML and fills replyMsg; when
                    ' replyMsg is set, its text replaces the body. The white quote background is
                    ' chosen when the current block is grey.
                    If (Not String.IsNullOrEmpty(displayChat.ReplyMessageID)) Then
                        replyMessage = GetReplyMessage(displayChat.MessageID, replyMsg, msg, userID, "", displayChat.ReplyMessageID, Nothing, IIf(_clrbk = "greybk", "white", ""))
                        If replyMsg IsNot Nothing Then

                            If (IsEdited) Then
                                msg = ConvertToEditedMessage(replyMsg.Message)
                            Else
                                msg = replyMsg.Message
                            End If

                        Else
                            replyMessage = String.Empty
                        End If
                    End If

                    msg = PLUGIN_HOST.ConvertEmojiSymbolToImage(msg)

                    ' Several recipients are stored as IDs separated by ";"; they are resolved and
                    ' joined with "; ", and IDs with no matching user are dropped.
                    If displayChat.UserID.Contains(";") Then
                        Dim member As String() = displayChat.UserID.Split(";")
                        Const sep As String = "; "
                        displayName = String.Join(sep, (From u1 In _aUsers
                                                          Where member.Contains(u1.UserId)
                                                          Select u1.Name).ToArray)
                    Else
                        displayName = (From u1 As UserInfo In _aUsers
                                       Where u1.UserId = displayChat.UserID
                                       Select u1.Name).FirstOrDefault
                    End If


                    ' Falls back to the name stored in the record, then to an empty string, so the
                    ' Contains and Equals calls below do not fail on Nothing.
                    If String.IsNullOrEmpty(displayName) Then displayName = displayChat.DisplayName
                    If displayName Is Nothing Then displayName = String.Empty

                    Dim toName As String
                    Dim fileUserID As Long
                    ' Type "S" marks a message the viewer sent: the viewer is the sender and the
                    ' other party the recipient. Otherwise the roles swap, and the record's UserID
                    ' must parse as a Long for the file owner.
                    If displayChat.Type.Equals("S") Then
                        fromName = u
                        toName = displayName
                        fileUserID = userID
                    Else
                        fromName = displayName
                        toName = u
                        fileUserID = CLng(displayChat.UserID)
                    End If


                    If Not displayName.Contains(";") Then
                        If displayChat.UserID.Contains(";") Then
                            Dim members = displayChat.UserID.Split(";")
                            Dim _id = CLng(members(0))
                        Else
                            Dim _id = CLng(displayChat.UserID)
                        End If
                    End If



                    ' File records are rendered from the raw stored message, not from the
                    ' formatted text.
                    If CBoolean(displayChat.IsFile) Then
                        msg = GetFileLogHtml(CStr(fileUserID), chatTime, displayChat.MessageID, displayChat.Message)
                    End If
                    IsEdited = False
                    IsDeleted = False
                    If CBoolean(displayChat.IsEdit) Then
                        IsEdited = True
                        msg = ConvertToEditedMessage(msg)

                    End If

                    ' For deleted records the body becomes the "@Deleted" text, looked up among
                    ' the same filtered records.
                    If CBoolean(displayChat.IsDelete) Then
                        msg = ConvertToDeletedMessage(dateList, displayChat.MessageID)
                        IsDeleted = True
                    End If


                    ' The viewer's name u is passed as the current display name, so AppendChatLog
                    ' can tell sent messages from received ones by comparing names.
                    AppendChatLog(chatTime, u, fromName, toName, msg, strAttachedFiles, CBoolean(displayChat.IsCustomMessage), displayChat.MailType, displayChat.FilesAttached, CBoolean(displayChat.IsSecure), CBoolean(displayChat.IsApiNotify), displayChat.ApiColor, displayChat.MailSubject, CBoolean(displayChat.IsVoiceCall), displayChat.MessageID, CStr(userID), displayChat.UserID, replyMessage, IsEdited, IsDeleted, displayChat.ReplyMessageID)
                    _prevName = fromName
                    _prevDate = chatTime
                    _lastMessageID = displayChat.MessageID
                    _chatCount += 1
                Catch ex As Exception
                    LogData("AppendLog-For", ex)
                End Try
            Next


            ' In all-user mode the page limit is checked once per user after the whole range, so a
            ' user's days are not split across pages.
            If isAllUser AndAlso _chatCount >= _pageSize AndAlso Not IsPrintLog Then
                _chatCount = 0
                DisplayShowPreviousMessageLink()
                Return False
            End If

            ' Ensures the next rendering call starts with a fresh header block.
            _startChat = True
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Appends the "load more" element. Its id is built by GetPreviousMessageID from the last
    ''' rendered message, and clicking it calls ShowMorelog on the host through window.external.
    ''' </summary>
    Private Sub DisplayShowPreviousMessageLink()
        Try
            Dim load20 = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20, "load_20.gif")
            Dim onclick As String = "window.external.ShowMorelog()"
            Dim previousMessageID As String = GetPreviousMessageID(_lastMessageID)
            Dim tooltip As String = "Load More Messages"

            Dim msg As String = String.Format("<div id='{0}' class='previous_message'><img class='load' src=""{1}"" /><span class='info' onclick=""{2}"" title='{3}'>. . .</span></div><div class='sep'></div>", previousMessageID, load20, onclick, tooltip)
            AppendChatLog(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Public so that callers can build the same element id, for example "prevmsg_123" for message
    ''' ID "123".
    ''' </summary>
    Public Function GetPreviousMessageID(ByVal lastMessageId As String) As String
        Return String.Format("prevmsg_{0}", lastMessageId)
    End Function


    ''' <summary>
    ''' Returns the text unchanged; the edited state is shown only through the bullet state and the
    ''' edit_bullet class.
    ''' </summary>
    Private Function ConvertToEditedMessage(ByVal msg As String) As String
        Return msg
    End Function

    Private Function ConvertToDeletedMessage(ByVal chatLogs As List(Of CsvLogDetails), ByVal messageID As String) As String
        Try
            Dim deletedMsg As String = "@Deleted"
            If (chatLogs IsNot Nothing AndAlso Not String.IsNullOrEmpty(messageID)) Then
                Dim delMsg As CsvLogDetails = chatLogs.Where(Function(log) log.MessageID = messageID AndAlso log.IsDelete = "" AndAlso log.IsEdit = "").FirstOrDefault
                If delMsg IsNot Nothing Then
                    deletedMsg = String.Format("{0}: [[{1}]]", deletedMsg, WebUtility.HtmlEncode(delMsg.Message))
                End If
            End If
            Return deletedMsg
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Every fragment goes through this method, so _logs receives the output in call order.
    ''' </summary>
    Private Sub AppendChatLog(ByVal msg As String)
        _logs.Append(msg)
    End Sub

    ''' <summary>
    ''' For each edit or delete row whose unflagged original exists, the row takes the original's
    ''' SortNumber so it sorts beside it. For the viewer's own log, the original also takes the
    ''' message and flags of the last such row for that ID and is marked IsOriginal. The result is
    ''' ordered by month and day, newest first, then by SortNumber within a day; on error the input
    ''' is returned unsorted.
    ''' </summary>
    Private Function SortEditDeleteMessages(ByVal chatLogs As List(Of CsvLogDetails)) As List(Of CsvLogDetails)
        Try
            If chatLogs.Where(Function(log) log.IsEdit = "1" OrElse log.IsDelete = "1").Count > 0 Then
                Dim editMessages As List(Of CsvLogDetails) = chatLogs.Where(Function(log) log.IsEdit = "1" OrElse log.IsDelete = "1").ToList

                For Each editMsg As CsvLogDetails In editMessages
                    Dim currentRow As CsvLogDetails = chatLogs.Where(Function(log) log.MessageID = editMsg.MessageID AndAlso log.IsEdit = "" AndAlso log.IsDelete = "").FirstOrDefault
                    If currentRow IsNot Nothing Then

                        editMsg.SortNumber = currentRow.SortNumber

                        If (_isMyLog) Then
                            Dim latestRow As CsvLogDetails = editMessages.Where(Function(log) log.MessageID = editMsg.MessageID).LastOrDefault
                            If latestRow IsNot Nothing Then
                                currentRow.Message = latestRow.Message
                                currentRow.IsEdit = latestRow.IsEdit
                                currentRow.IsDelete = latestRow.IsDelete
                                currentRow.IsOriginal = True
                            End If
                        End If

                    End If
                Next

            End If

            chatLogs = chatLogs.OrderByDescending(Function(log) log.SortMonth).ThenByDescending(Function(log) log.CreatedDateOnly).ThenBy(Function(log) log.SortNumber).ToList

        Catch ex As Exception
            LogData(ex)
        End Try

        Return chatLogs
    End Function

    Private Function TrimEditDeleteMessages(ByVal chatLogs As List(Of CsvLogDetails)) As List(Of CsvLogDetails)
        Try
            ' Keeps unedited rows and originals that absorbed an edit, and drops every row flagged
            ' deleted. For example, an original edited twice leaves only the original row, now
            ' carrying the second edit's text; an original later deleted is removed entirely,
            ' because it took the delete flag during sorting.
            Return chatLogs.Where(Function(log) (log.IsEdit <> "1" OrElse log.IsOriginal) AndAlso log.IsDelete <> "1").ToList
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Renders one one-to-one message. A header with the other party's name (or an announcement or
    ''' mail line) and a background toggle are added when a block starts. Then, by record kind, it
    ''' renders an announcement or mail body, a secure message, an API notification, a voice call
    ''' status or a normal message body.
    ''' </summary>
    Private Sub AppendChatLog(ByVal chattime As Date, ByVal currentDisplayname As String, ByVal fromName As String, ByVal toName As String, ByVal msg As String, ByVal photoKey As String, ByVal isAnnouncement As Boolean, ByVal mailType As String, ByVal attachedFiles As String, ByVal isSecure As Boolean, ByVal isApiNotify As Nullable(Of Boolean), ByVal apiColor As String, ByVal mailsubject As String, ByVal isVoiceCall As Nullable(Of Boolean), ByVal messageID As String, ByVal fromID As String, ByVal uID As String, Optional ByVal replyMessage As String = "", Optional ByVal isEdited As Boolean = False, Optional ByVal isDeleted As Boolean = False, Optional ByVal replyMessageID As String = "")
        Dim strNotification As String = String.Empty
        ' Sent and received are decided by comparing display names, so two users with the same
        ' name are treated as the same party.
        Dim isFromMe As Boolean = currentDisplayname.Equals(fromName)
        Dim isMsgRTL As Boolean = IsRTL(msg)
        Dim userObj As UserInfo
        Dim showEditBullet As String = String.Empty
        Dim headerName As String
        Dim f As Object
        Try
            Dim bulletState As String = "read"
            ' The edit state takes precedence over delete when choosing the bullet image.
            If (isEdited) Then
                bulletState = "edit"
            ElseIf (isDeleted) Then
                bulletState = "delete"
            End If

            Dim readImg As String = GetBulletImage("", bulletState)
            If (isEdited OrElse isDeleted) Then showEditBullet = " edit_bullet"

            ' The header shows the other party: the recipient for the viewer's own messages and
            ' the sender otherwise.
            If currentDisplayname.Equals(fromName) Then
                headerName = toName
            Else
                headerName = fromName
            End If
            ' A message whose header name differs from the current block's name starts a new
            ' block, for example when the conversation partner changes.
            If Not _startChat Then
                If _newName <> currentDisplayname And _newName <> headerName Then
                    _startChat = True
                End If
            End If

            If isAnnouncement Then _startChat = True

            ' Computed before _startChat is cleared below, so the first message of a new block
            ' always shows its name and time.
            Dim IsLastUser As Boolean = Me.IsLastUser(fromName, chattime.ToString("hh:mm tt"))

            If _startChat = True Then
                _startChat = False
                _newName = headerName
                If _clrbk = "whitebk" Then
                    _clrbk = "greybk"
                Else
                    _clrbk = "whitebk"
                End If

                AppendChatLog("<div id=""" & _clrbk & """>")

                If isAnnouncement Then
                    _newName = String.Empty
                    Dim announcement As String
                    ' Mail type "A" is rendered as an announcement; any other type with the
                    ' announcement flag is rendered as mail.
                    If mailType.Equals("A") Then
                        If isFromMe Then
                            announcement = "Announcement To: " + WebUtility.HtmlEncode(toName)
                        Else
                            announcement = "Announcement From: " + WebUtility.HtmlEncode(fromName)
                        End If
                        AppendChatLog("<div  class=""logfromname"">" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.announcement, "ac1.png", "", "bottom") & "   " & announcement & "</div>")
                    Else
                        If isFromMe Then
                            announcement = "Mail To: " + WebUtility.HtmlEncode(toName)
                        Else
                            announcement = "Mail From: " + WebUtility.HtmlEncode(fromName)
                        End If
                        AppendChatLog("<div  class=""logfromname"">" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.emaill, "ac3.png", "", "bottom") & "   " & announcement & "</div>")
                    End If
                    AppendChatLog("<div class=""msg_time padding-top4"">" & chattime.ToFullDateTimeFormat & "</div>")
                Else
                    ' The header picture is found by matching the user's name, so the first user
                    ' with that name is used.
                    userObj = (From x In _aUsers Where x.Name = headerName).FirstOrDefault
                    AppendChatLog("<div  class=""logfromname "">" & GetUserImage(userObj, headerName, "middle") & "   " & WebUtility.HtmlEncode(headerName) & "</div>")
                End If

                AppendChatLog("</div><br>")
            End If

            Dim reactedEmojis As String = GetReactedEmojiHtml(messageID, Nothing, False)

            If isAnnouncement Then
                Dim att As String = String.Empty
                Dim sbject As String = String.Empty
                If Not String.IsNullOrEmpty(mailsubject) Then
                    sbject = "<div id=""" & _clrbk & """ class=""msg_body""> Subject : " & WebUtility.HtmlEncode(mailsubject) & "</div>"

                End If
                If Not String.IsNullOrEmpty(attachedFiles) Then
                    Dim sb As New Text.StringBuilder
                    ' Attachment paths are separated by ";". Paths that exist become links opened
                    ' through the host's OpenURL with a file URI; missing ones are shown as
                    ' encoded text.
                    For Each file As String In attachedFiles.Split(";"c)
                        If Not String.IsNullOrEmpty(file) Then
                            If IO.File.Exists(file) Then
                                f = New Uri(file).AbsoluteUri
                                sb.AppendFormat("<span class='file_link' onclick=""window.external.OpenURL('{1}')"" >{0}</span>; ", WebUtility.HtmlEncode(file), f)
                            Else
                                sb.Append(WebUtility.HtmlEncode(file)).Append("; ")
                            End If
                        End If
                    Next

                    ' Removes the trailing "; " (two characters) left by the last entry.
                    If sb.Length > 0 Then
                        sb.Remove(sb.Length - 2, 2)
                        attachedFiles = sb.ToString
                    End If


                    att = "<div id=""" & _clrbk & """ class=""msg_body""> Files Attached : " & attachedFiles & "</div>"
                End If

                ' API notifications bypass the subject and attachment lines and use the
                ' notification component's markup.
                If isApiNotify = True Then
                    strNotification += ApiNotification.GetNotificationMessage(fromName, chattime, msg, apiColor, "", True)
                    fromName = String.Empty
                    AppendChatLog(strNotification)
                Else
                    AppendChatLog(sbject & att & "<div id=""" & _clrbk & """>" & GetBulletMessage(readImg, showEditBullet) & "<span  class=""msg_body"">" & msg & "</span><br />" & "<br /><br></div>")
                End If
            ElseIf isSecure Then
                ' Secure messages are shown between dashes inside a left-aligned box, with the
                ' name and time omitted when IsLastUser holds.
                AppendChatLog("<div id=""" & _clrbk & """>" & IIf(Not IsLastUser, "<span class=""nickname"" >" & WebUtility.HtmlEncode(fromName) & " </span><div class=""msg_time"">" & chattime.ToFullDateTimeFormat & "</div><br />", "") & "")
                msg = "-----" & msg & "-----"
                AppendChatLog("<div class=""msg_leftgc"">" & msg & "</div><br />" & "</div>")
            Else
                If isApiNotify = True Then
                    strNotification += ApiNotification.GetNotificationMessage(fromName, chattime, msg, apiColor, "", True)
                    fromName = String.Empty
                    AppendChatLog(strNotification)
                ElseIf isVoiceCall = True Then
                    AppendChatLog("<div class=""msg_alertstatus_main""><div class='radius_box'>" & GetCallImage(msg) & "<span class=""msg_alertstatus"">" & msg & "</span></div><div id=""newmsg""  class=""msg_time"">" & chattime.ToFullDateTimeFormat & "</div></div>")

                Else
                    ' The body div gets the id "c_" plus the message ID, an extra class when
                    ' GetImportantCss applies, and right-to-left direction for RTL text; the
                    ' quoted reply is placed before the body and the reaction HTML after it.
                    AppendChatLog("<div id=""" & _clrbk + """>" & IIf(Not IsLastUser, "<span class=""nickname"">" & WebUtility.HtmlEncode(fromName) & " </span><div class=""msg_time"">" & chattime.ToFullDateTimeFormat & "</div><br />", "") & GetBulletMessage(readImg, showEditBullet) & "<div  class=""msg_body" & GetImportantCss(replyMessageID) & """ id='c_" & messageID & "' " & IIf(isMsgRTL, "dir='rtl'", "") & ">" & replyMessage & InjectImportantIcon(msg, replyMessageID) & "</div>" & reactedEmojis & "<br /></div>")
                End If
            End If
        Catch ex As Exception
            LogData("AppendChatLog", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Renders one room's log with the same day paging as AppendLog. It returns False only when the
    ''' page limit was reached and the "load more" link was appended. userDisplayName, when not
    ''' blank, keeps only messages with that exact display name.
    ''' </summary>
    Public Function AppendChatRoomLog(ByVal startDate As Date, ByVal endDate As Date, ByVal roomKey As String, ByVal roomName As String, ByVal userDisplayName As String, ByVal isFileOnly As Boolean) As Boolean
        Try
            ' Switching rooms resets paging and the page count and reloads the records; the room's
            ' member names are gathered for the header.
            Dim isNewRoom As Boolean = Not _prevGroupchatKey = roomKey
            Dim chatUsers As String = String.Empty
            If (_chatLogs Is Nothing OrElse isNewRoom) Then
                _lastDate = New Date(Long.Parse("599266080000000000"))
                _chatCount = 0
                _chatLogs = ReadLog(_logPath, startDate, endDate)
                Dim rUsers As List(Of ChatRoomUserInfo) = GetChatRoomFullUserList(roomKey)
                If Not rUsers Is Nothing Then
                    chatUsers = String.Join(", ", (From u1 In rUsers Select roomUserName = u1.UserDisplayName).ToArray)
                End If
            End If

            Dim chatList As List(Of CsvLogDetails) = _chatLogs
            If chatList Is Nothing Then Return True

            ' The resume filter applies only after a page has stopped at a day boundary and set
            ' _lastDate to that day.
            If (_lastDate.Year > 1900) Then
                chatList = chatList.Where(Function(m) ConvertDateString(m.CreatedTime) < _lastDate.AddDays(1)).ToList
            End If

            ' Sorting and trimming run on every call here, rather than only when the records are
            ' reloaded as in AppendLog.
            chatList = SortEditDeleteMessages(chatList)
            If (_isMyLog) Then
                chatList = TrimEditDeleteMessages(chatList)
            End If

            If Not String.IsNullOrEmpty(userDisplayName.Trim) Then
                chatList = chatList.Where(Function(log) log.DisplayName = userDisplayName).ToList
            End If

            If (isFileOnly) Then chatList = chatList.Where(Function(m) m.IsFile = "1").ToList

            Dim IsEdited As Boolean = False
            Dim IsDeleted As Boolean = False
            Dim replyMessage As String = String.Empty
            _prevName = String.Empty
            _prevDate = New Date(Long.Parse("599266080000000000"))
            _prevGroupchatKey = roomKey
            For Each displayChat As CsvLogDetails In chatList
                If CBoolean(displayChat.IsReactedMessage) OrElse CBoolean(displayChat.IsVotedMessage) Then
                    AddReactVoteLog(displayChat)
                    Continue For
                End If

                Dim rawdate As Date = ConvertDateString(displayChat.CreatedTime)
                Dim chatTime As Date = ConvertDateString(displayChat.CreatedTime).ToLocalTime()
                ' Each new local day writes a date header and toggles the background; the room
                ' header is written only on the first day after a room change.
                If _prevDate.Year = 1900 OrElse DateDiff(DateInterval.Day, _prevDate.Date, chatTime.Date) <> 0 Then
                    _startChat = True
                    _lastDate = rawdate.Date
                    ' The page limit applies here whatever the mode, unless printing.
                    If _chatCount >= _pageSize AndAlso Not IsPrintLog Then
                        _chatCount = 0
                        DisplayShowPreviousMessageLink()
                        Return False
                    End If

                    AppendChatLog("<div  class=""logdateorange"">" & chatTime.ToString(_dateFormat) & "</div><div class=""datebox""> <span class=""datefont"">" & chatTime.ToString("dd") & "<br></span><span class=""monthfont"">" & chatTime.ToDateHeaderFormat & "</span></div><br><br>")

                    If _clrbk = "whitebk" Then
                        _clrbk = "greybk"
                    Else
                        _clrbk = "whitebk"
                    End If

                    If isNewRoom Then
                        ' The room name, when present, gets a separator so the header reads "Name:
                        ' member1, member2".
                        If Not String.IsNullOrEmpty(roomName) Then roomName = roomName + ":  "
                        AppendChatLog("<div id=""" & _clrbk & """><div  class=""logfromName"">" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.hash_dark_20, "hash_dark_20.png", "", "middle") & "   " & WebUtility.HtmlEncode(roomName & chatUsers) & "</div></div><br>")
                        isNewRoom = False
                    End If
                End If

                replyMessage = String.Empty
                Dim replyMsg As JsonMessage = Nothing
                If (Not String.IsNullOrEmpty(displayChat.ReplyMessageID)) Then
                    ' The viewer ID passed is 0 in rooms, and the reply text replaces the stored
                    ' message when the quoted message is found.
                    replyMessage = GetReplyMessage(displayChat.MessageID, replyMsg, displayChat.Message, 0, "", displayChat.ReplyMessageID, Nothing, IIf(_clrbk = "greybk", "white", ""))
                    If replyMsg IsNot Nothing Then

                        If (IsEdited) Then
                            displayChat.Message = ConvertToEditedMessage(replyMsg.Message)
                        Else
                            displayChat.Message = replyMsg.Message
                        End If
                    Else
                        replyMessage = String.Empty
                    End If
                End If

                IsEdited = False
                IsDeleted = False
                ' Delete takes precedence over the file flag, and the file flag over edit, so a
                ' deleted file shows the deleted text.
                If CBoolean(displayChat.IsDelete) Then
                    displayChat.Message = ConvertToDeletedMessage(chatList, displayChat.MessageID)
                    IsDeleted = True
                ElseIf CBoolean(displayChat.IsFile) Then
                    displayChat.Message = GetFileLogHtml(roomKey, chatTime, displayChat.MessageID, displayChat.Message)
                ElseIf CBoolean(displayChat.IsEdit) Then
                    IsEdited = True
                    displayChat.Message = ConvertToEditedMessage(displayChat.Message)
                End If

                AppendChatRoomLog(chatTime, displayChat.DisplayName, displayChat.Message, displayChat.MessageID, replyMessage, IsEdited, IsDeleted, displayChat.ReplyMessageID)
                _lastMessageID = displayChat.MessageID
                _chatCount += 1
            Next

            ' The room is listed once, even across several paged calls.
            If _displayedRooms.Where(Function(key) key = roomKey).Count = 0 Then
                _displayedRooms.Add(roomKey)
            End If

        Catch ex As Exception
            LogData("AppendChatRoomLog", ex)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Renders one room message: markdown, line breaks and emoji are applied here, then the body is
    ''' written with the current background. _prevName and _prevDate are updated for the
    ''' repeated-sender check.
    ''' </summary>
    Private Sub AppendChatRoomLog(ByVal chatTime As Date, ByVal FromName As String, ByVal msg As String, ByVal messageID As String, Optional ByVal replyMessage As String = "", Optional ByVal isEdited As Boolean = False, Optional ByVal isDeleted As Boolean = False, Optional ByVal replyMessageID As String = "")
        Dim strNotification As String = String.Empty
        Try
            Dim bulletState As String = "read"
            If (isEdited) Then
                bulletState = "edit"
            ElseIf (isDeleted) Then
                bulletState = "delete"
            End If

            Dim readImg As String = GetBulletImage("", bulletState)
            If (isEdited OrElse isDeleted) Then strNotification = " edit_bullet"

            Dim IsLastUser As Boolean = Me.IsLastUser(FromName, chatTime.ToString("hh:mm tt"))
            Dim isMsgRTL As Boolean = IsRTL(msg)
            msg = FormatWhatsAppMarkdown(msg)
            msg = ReplaceNewlineToBR(msg)
            Dim strMsg As String = PLUGIN_HOST.ConvertEmojiSymbolToImage(msg)
            Dim reactedEmojis As String = GetReactedEmojiHtml(messageID, Nothing, False)
            AppendChatLog("<div id=""" & _clrbk + """>" & IIf(Not IsLastUser, "<span class=""nickname"" >" & WebUtility.HtmlEncode(FromName) & " </span><div class=""msg_time"">" & chatTime.ToFullDateTimeFormat & "</div><br />", "") & GetBulletMessage(readImg, strNotification) & "<div id='c_" & messageID & "' class=""msg_body" & GetImportantCss(replyMessageID) & """ " & IIf(isMsgRTL, "dir='rtl'", "") & ">" & replyMessage & InjectImportantIcon(strMsg, replyMessageID) & "</div>" & reactedEmojis & "<br /></div>")
            _prevName = FromName
            _prevDate = chatTime
        Catch ex As Exception
            LogData("AppendChatRoomLog2", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders the group chat records of one day. When the group key changes, a participant list is
    ''' built: the viewer first, then local users resolved from received rows, then remote users
    ''' (UserID "0") by display name. The group's subject row, if any, supplies the icon file name
    ''' and a subject line.
    ''' </summary>
    Private Sub AppendGroupChatLog(ByVal currentDisplayname As String, ByVal gChatMessages As List(Of CsvLogDetails))
        Try

            Dim localUsers As String = String.Empty
            Dim remoteUsers As String = String.Empty
            Dim subject As String = String.Empty
            Dim pluginID As String = String.Empty
            Dim replyMessage As String = String.Empty
            Dim IsEdited As Boolean = False
            Dim IsDeleted As Boolean = False

            ' Each call opens a fresh block and clears the sender grouping.
            _startChat = True
            _prevName = String.Empty
            _prevDate = New Date(Long.Parse("599266080000000000"))

            For Each g As CsvLogDetails In gChatMessages

                If (CBoolean(g.IsReactedMessage) OrElse CBoolean(g.IsVotedMessage)) Then Continue For

                ' Nullable flags are defaulted to False so the CBoolean calls below receive a
                ' value.
                If g.IsGroupChatSubject Is Nothing Then g.IsGroupChatSubject = False
                If g.IsRightsideNotify Is Nothing Then g.IsRightsideNotify = False
                Dim chattime As Date = ConvertDateString(g.CreatedTime).ToLocalTime()
                Dim displayname As String

                If _prevGroupchatKey.Equals(g.GroupChatKey) = False Then
                    _startChat = True
                    localUsers = String.Empty
                    subject = String.Empty
                    pluginID = String.Empty
                    ' Only received rows ("R") contribute participants; sent rows are represented
                    ' by currentDisplayname.
                    Dim strLocal As String() = (From m In gChatMessages Where m.GroupChatKey = g.GroupChatKey And m.Type = "R" Select m.UserID).Distinct.ToArray
                    Dim strRemote As String() = (From m In gChatMessages Where m.GroupChatKey = g.GroupChatKey And m.Type = "R" And m.UserID = "0" Select remoteName = m.DisplayName).Distinct.ToArray

                    Const sep As String = ", "
                    localUsers = String.Join(sep, (From u In _aUsers Where strLocal.Contains(u.UserId) Select u.Name).ToArray)


                    If Not String.IsNullOrEmpty(localUsers) Then
                        localUsers = String.Format("{0}, {1}", currentDisplayname, localUsers)
                    Else
                        localUsers = currentDisplayname
                    End If

                    If (strRemote IsNot Nothing AndAlso strRemote.Length > 0) Then
                        remoteUsers = String.Join(", ", strRemote)

                        If Not String.IsNullOrEmpty(remoteUsers) Then
                            localUsers = String.Format("{0}, {1}", localUsers, remoteUsers)
                        End If

                    End If

                    Dim subjects As CsvLogDetails = gChatMessages.Where(Function(m) m.GroupChatKey = g.GroupChatKey And CBoolean(m.IsGroupChatSubject)).FirstOrDefault
                    If subjects IsNot Nothing Then
                        ' The icon file name is built from the subject row's PluginID, such as
                        ' "7.png" for PluginID 7, and is looked up in the temporary app data
                        ' folder when the header is written.
                        pluginID = String.Format("{0}.png", subjects.PluginID)
                        If Not String.IsNullOrEmpty(subjects.Message) Then
                            subject = String.Format("<div id='subject'>{0}</div>", WebUtility.HtmlEncode(subjects.Message))
                            subject = ReplaceNewlineToBROnly(subject)
                        End If
                    End If

                End If

                ' Subject rows only feed the header; they are not rendered as messages.
                If Not CBoolean(g.IsGroupChatSubject) Then
                    If g.Type.Equals("S") Then
                        displayname = currentDisplayname
                    Else
                        displayname = _aUsers.Where(Function(u) u.UserId = g.UserID).Select(Function(u) u.Name).FirstOrDefault
                        If String.IsNullOrEmpty(displayname) Then
                            displayname = g.DisplayName
                        End If
                    End If

                    replyMessage = String.Empty
                    Dim replyMsg As JsonMessage = Nothing
                    If (Not String.IsNullOrEmpty(g.ReplyMessageID)) Then
                        replyMessage = GetReplyMessage(g.MessageID, replyMsg, g.Message, 0, "", g.ReplyMessageID, Nothing, IIf(_clrbk = "greybk", "white", ""))
                        If replyMsg IsNot Nothing Then

                            If (IsEdited) Then
                                g.Message = ConvertToEditedMessage(replyMsg.Message)
                            Else
                                g.Message = replyMsg.Message
                            End If
                        Else
                            replyMessage = String.Empty
                        End If
                    End If

                    IsEdited = False
                    IsDeleted = False
                    If CBoolean(g.IsDelete) Then
                        g.Message = ConvertToDeletedMessage(gChatMessages, g.MessageID)
                        IsDeleted = True
                    ElseIf CBoolean(g.IsFile) Then
                        g.Message = GetFileLogHtml(g.GroupChatKey, chattime, g.MessageID, g.Message)
                    ElseIf CBoolean(g.IsEdit) Then
                        IsEdited = True
                        g.Message = ConvertToEditedMessage(g.Message)
                    End If

                    AppendGroupChatLog(chattime, displayname, g.Message, localUsers, subject, pluginID, CBoolean(g.IsRightsideNotify), CBoolean(g.IsVoiceCall), CBoolean(g.IsPluginFile), g.MessageID, replyMessage, IsEdited, IsDeleted, g.ReplyMessageID)
                    ' Recording the key prevents the participant header from being rebuilt for
                    ' following messages of the same group.
                    _prevGroupchatKey = g.GroupChatKey
                    _prevName = displayname
                    _prevDate = chattime
                End If
            Next
        Catch ex As Exception
            LogData("AppendGroupChatLog", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Renders one group chat message. An empty message is skipped without output. When a block
    ''' starts, it writes the group header and the subject first. The body is rendered as a
    ''' right-side notification, a voice call status, or a normal body with reply, importance and
    ''' reaction HTML.
    ''' </summary>
    Private Sub AppendGroupChatLog(ByVal chatTime As Date, ByVal FromName As String, ByVal msg As String, ByVal gUsers As String, Optional ByVal subject As String = "", Optional ByVal filename As String = "", Optional ByVal isRightsideNotify As Boolean = False, Optional ByVal isVoiceCall As Boolean = False, Optional ByVal isPluginFile As Boolean = False, Optional ByVal messageID As String = "", Optional ByVal replyMessage As String = "", Optional ByVal isEdited As Boolean = False, Optional ByVal isDeleted As Boolean = False, Optional ByVal replyMessageID As String = "")
        Dim strMsg As String
        Dim strNotification As String = String.Empty
        Try
            If String.IsNullOrEmpty(msg) Then Return
            Dim bulletState As String = "read"
            If (isEdited) Then
                bulletState = "edit"
            ElseIf (isDeleted) Then
                bulletState = "delete"
            End If

            Dim readImg As String = GetBulletImage("", bulletState)
            If (isEdited OrElse isDeleted) Then strNotification = " edit_bullet"
            Dim IsLastUser As Boolean = Me.IsLastUser(FromName, chatTime.ToString("hh:mm tt"))
            Dim isMsgRTL As Boolean = IsRTL(msg)
            If _startChat Then
                _startChat = False
                If _clrbk = "whitebk" Then
                    _clrbk = "greybk"
                Else
                    _clrbk = "whitebk"
                End If

                Dim groupImage As String = HtmlHelper.EmbedImageToHtmlImage(My.Resources.GC1, "gc1.png", "", "middle")

                ' The default group icon is replaced by the plugin image when that file exists; w
                ' and h start at 24 and are passed to GetAvgSize before the image is embedded.
                If Not String.IsNullOrEmpty(filename) Then
                    Dim file As String = IO.Path.Combine(ModCommon.TEMP_APPDATA_PATH, filename)
                    If IO.File.Exists(file) Then
                        Dim w As Short = 24
                        Dim h As Short = 24
                        GetAvgSize(file, w, h)
                        groupImage = HtmlHelper.EmbedImageToHtmlImage(file, "", "middle", w, h)
                    End If
                End If

                AppendChatLog("<div id=""" & _clrbk + """><div  class=""logfromName"">" & groupImage & "   " & WebUtility.HtmlEncode(gUsers) & "</div></div><br>")

                If Not String.IsNullOrEmpty(subject) Then AppendChatLog(subject)
            End If

            ' Plugin files use their own HTML builder and skip markdown and emoji conversion.
            If isPluginFile Then
                strMsg = GetPluginFileHTML(msg)
            Else
                msg = FormatWhatsAppMarkdown(msg)
                msg = ReplaceNewlineToBR(msg)
                strMsg = PLUGIN_HOST.ConvertEmojiSymbolToImage(msg)
            End If
            Dim reactedEmojis As String = GetReactedEmojiHtml(messageID, Nothing, False)
            If isRightsideNotify Then
                AppendChatLog("<div class='sep'></div><div id=""" + _clrbk + """ class=""msg_leftgc"" >" & strMsg & "</div><div class='sep'></div>")
            ElseIf isVoiceCall Then
                AppendChatLog("<div id=""" + _clrbk + """ class=""msg_alertstatus_main""><div class='radius_box'>" & GetCallImage(strMsg) & "<span class=""msg_alertstatus"">" & strMsg & "</span></div><div id=""newmsg""  class=""msg_time"">" & chatTime.ToFullDateTimeFormat & "</div></div>")
            Else
                AppendChatLog("<div id=""" + _clrbk + """>" & IIf(Not IsLastUser, "<span class=""nickname"" >" & WebUtility.HtmlEncode(FromName) & " </span><div class=""msg_time"">" & chatTime.ToFullDateTimeFormat & "</div><br />", "") & GetBulletMessage(readImg, strNotification) & "<div id='c_" & messageID & "' class=""msg_body" & GetImportantCss(replyMessageID) & """ " & IIf(isMsgRTL, "dir='rtl'", "") & ">" & replyMessage & InjectImportantIcon(strMsg, replyMessageID) & "</div>" & reactedEmojis & "<br /></div>")
            End If
        Catch ex As Exception
            LogData("AppendGroupChatLog2", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the HTML block for a file message from its file name. An image preview or a clickable
    ''' icon and name link is produced only when _isFileLog is set and filePath names an existing
    ''' file. Otherwise it shows the extension icon with the encoded name as alt text and plain
    ''' text. On error it falls back to the encoded name.
    ''' </summary>
    Private Function GetFileLogHtml(ByVal key As String, ByVal fileDate As Date, ByVal fileKey As String, ByVal attachment As String) As String
        Dim fileHtml As StringBuilder = New StringBuilder
        Dim fileSource As String
        Dim filePath As String = String.Empty
        Dim fileLink As String = String.Empty
        Dim isExist As Boolean = False
        Dim isImage As Boolean = False
        Dim width As Integer = 300
        Dim height As Integer = 300
        Try
            attachment = StringHelper.FileName(attachment)
            Dim attachmentText As String = WebUtility.HtmlEncode(attachment)

            ' Apostrophes are turned into HTML entities so they cannot end the single-quoted
            ' strings in the onclick and src attributes built below.
            If filePath.Contains("'") Or filePath.Contains("%E2%80%99") Or filePath.Contains("’") Then

                filePath = filePath.Replace("'", "&#39;")
                filePath = filePath.Replace("’", "&#8217;")
                filePath = filePath.Replace("%E2%80%99", "&#8217;")
            End If

            fileSource = GetExtensionImgString(attachment)
            IO.Path.GetFileName(fileSource)
            If (_isFileLog) Then
                fileLink = filePath
                If IO.File.Exists(filePath) Then
                    fileLink = New Uri(filePath).AbsoluteUri
                    isExist = True
                    isImage = IsValidImageExtension(attachment)
                    If isImage Then
                        ' Previews start at 300 by 300 and are passed to GetAvgSize with the file
                        ' path before being written.
                        GetAvgSize(filePath, width, height)

                    End If
                End If
            End If
            With fileHtml
                .Append("<div class='single_inline'>").Append(vbCrLf)
                If isImage Then
                    .Append("<div class='small_file' style='display:inline;'><img src='" + filePath + "'" + " onclick=""window.external.OpenURL('" + fileLink + "')""" + " width='" + width.ToString() + "' height='" + height.ToString() + "' />").Append("</div>")
                Else
                    If isExist Then
                        .Append("<div class='file_format'><img style='cursor: pointer;' src=""" + fileSource + """" + " onclick=""window.external.OpenURL('" + fileLink + "')""" + "  /></div>")
                    Else

                        .Append("<div class='file_format'><img src=""" + fileSource + """" + " alt=""" + attachmentText + """ /></div>")
                    End If
                End If
                .Append("<div class='filename s_file_block_size'>")
                If isExist Then
                    .Append("<span class='file_link' onclick=""window.external.OpenURL('" + fileLink + "')""" + "  >" + attachmentText + "</span>").Append(vbCrLf)
                Else
                    .Append(attachmentText).Append(vbCrLf)
                End If
                .Append("</div>").Append(vbCrLf)
                .Append("</div>")

            End With
            Return fileHtml.ToString
        Catch ex As Exception
            LogData("GetFileLogHtml", ex)
            Return WebUtility.HtmlEncode(attachment)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the bullet image in a span whose class gains the suffix, giving "bullet edit_bullet"
    ''' for edited or deleted messages and "bullet" otherwise.
    ''' </summary>
    Private Function GetBulletMessage(ByVal readImg As String, Optional ByVal editBullet As String = "")
        Try
            Return String.Format("<span class='bullet{1}'>{0}</span>", readImg, editBullet)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' True only inside a block when the sender name matches the previous message and both times
    ''' format to the same "hh:mm tt"; for example, two messages at 09:15 AM collapse, while 09:15
    ''' and 09:16 do not. The date is not compared.
    ''' </summary>
    Private Function IsLastUser(ByVal displayName As String, ByVal chatTime As String) As Boolean
        If (_startChat) Then Return False
        Return _prevName.Equals(displayName) AndAlso _prevDate.ToString("hh:mm tt").Equals(chatTime)
    End Function

    Private Function GetCallImage(ByVal content) As String
        Try
            ' Text that contains "duration" is treated as a completed call and gets the 16 by 16
            ' normal call icon; any other text gets the missed call icon.
            If content.Contains("duration") Then
                Return "<img src='" & GetNormalCallImage() & "' height='16' width='16' />"
            End If

            Return "<img src='" & GetMissedCallImage() & "' />"
        Catch ex As Exception
            LogData("GetCallImage", ex)
        End Try
    End Function

    ''' <summary>
    ''' For reactions, an earlier entry for the same message by the same user (matched by UserID or
    ''' by display name) is removed first, so the last one processed wins. Vote records are always
    ''' appended.
    ''' </summary>
    Private Sub AddReactVoteLog(ByVal cLog As CsvLogDetails)
        Try
            If cLog.IsReactedMessage = "1" AndAlso _reactVoteLogs.Where(Function(log) log.MessageID = cLog.MessageID AndAlso ((Not String.IsNullOrEmpty(cLog.UserID) AndAlso log.UserID = cLog.UserID) OrElse (Not String.IsNullOrEmpty(cLog.DisplayName) AndAlso log.DisplayName = cLog.DisplayName))).Count > 0 Then
                _reactVoteLogs.RemoveAll(Function(log) log.MessageID = cLog.MessageID AndAlso ((Not String.IsNullOrEmpty(cLog.UserID) AndAlso log.UserID = cLog.UserID) OrElse (Not String.IsNullOrEmpty(cLog.DisplayName) AndAlso log.DisplayName = cLog.DisplayName)))
            End If
            _reactVoteLogs.Add(cLog)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the exact string "1" counts as true; Nothing, empty, "0" and "true" are false.
    ''' </summary>
    Private Function CBoolean(ByVal val As String) As Boolean
        If String.IsNullOrEmpty(val) Then Return False
        Return val.Equals("1")
    End Function

    ''' <summary>
    ''' When set, the page limit is ignored so the whole date range is rendered in one pass;
    ''' ClearAll resets it.
    ''' </summary>
    Public IsPrintLog As Boolean

    ''' <summary>
    ''' Drops the HTML, the displayed lists, the cached records, the reaction and vote entries and
    ''' the user cache, so the next append reloads everything.
    ''' </summary>
    Public Function ClearAll()
        Try

            ClearLog()
            ClearUsersAndRooms()
            _chatLogs = Nothing
            _reactVoteLogs.Clear()
            _aUsers = Nothing
            IsPrintLog = False

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Shared by GetLogList and ClearAll to empty both displayed lists.
    ''' </summary>
    Private Sub ClearUsersAndRooms()
        Try
            _displayedUsers.Clear()
            _displayedRooms.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Empties only DisplayedUsers; DisplayedRooms and the output are kept.
    ''' </summary>
    Public Function ClearDisplayedUsers()
        Try

            _displayedUsers.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class
