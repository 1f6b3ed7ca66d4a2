' Builds two HTML buffers for a chat-history viewer from UserViewLog rows fetched through OMLOGDB.
' The first is a full rendering of personal, announcement, mail and group chat messages, grouped
' by day and by sender. The second is a flat list of search hits, capped at 300 rows unless
' IsUnlimited is set. AppendLogforDate fetches and pre-filters rows, then ChatLogList walks them:
' it emits day headers, hands each day's group chat rows to GroupLogList or
' GroupLogListforsearchtext, and renders personal rows through AppendChatLog or
' AppendMessageToWebFilterText. All renderers share running state (previous sender, time, user id
' and group key, a start-of-block flag and an alternating background class), so rows have to be
' fed in display order for the grouping to come out right. Callers read the results with
' GetLogList and GetSearchLogList.
Imports System.Globalization
Imports System.Text
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.Plugin
Imports System.IO
Imports System.Net
Imports OM.User

Public Class ViewLog
    Implements IDisposable

    ''' <summary>
    ''' Main rendered HTML, appended in display order by AppendChatLog and read back by GetLogList;
    ''' GroupLogListforsearchtext may rewrite it to strip date headers.
    ''' </summary>
    Private _logs As New StringBuilder
    ''' <summary>
    ''' Search-hit HTML; AppendSearchChatLog inserts at the front, so the row added last appears
    ''' first.
    ''' </summary>
    Private _searchLogs As New StringBuilder
    ''' <summary>
    ''' Sender name and timestamp of the last rendered row, compared by IsLastUser to merge
    ''' consecutive rows and by ChatLogList to decide when a new date header starts.
    ''' </summary>
    Private _prevName As String
    Private _prevDate As Date
    Private _currentDisplayname As String
    ''' <summary>
    ''' Signed-in user id given at construction; in central-log mode it supplies the file key for
    ''' rows of type "S".
    ''' </summary>
    Private _currentUserId As Long
    ''' <summary>
    ''' User id that opened the current personal block; starts at 0, and a row with a different id
    ''' forces a new block in AppendChatLog.
    ''' </summary>
    Private _prevUserId As Long
    ''' <summary>
    ''' When True, the next row opens a new block: IsLastUser returns False, the background class
    ''' flips and a name header is written; the renderers reset it to False after writing that
    ''' header.
    ''' </summary>
    Private _startChat As Boolean
    ''' <summary>
    ''' Background class of the current block, toggled between "whitebk" and "greybk" each time a
    ''' block opens so adjacent blocks alternate.
    ''' </summary>
    Private _clrbk As String = "whitebk"
    ''' <summary>
    ''' Key and yyyyMMdd date of the group chat whose header was last written; the key must not be
    ''' Nothing because .Equals is called on it, which is why the constructor sets it to an empty
    ''' string.
    ''' </summary>
    Private _prevGroupchatKey, _prevGroupchatdate As String
    Private _firstMessageID As String
    Private Gcolorarr As String() = New String(4) {}
    ''' <summary>
    ''' Cache of display name to color, filled by AddUserColor and passed to the design and reply
    ''' helpers; each name is stored once.
    ''' </summary>
    Private Gcolor As New Hashtable()
    Private _frmviewlog As frmViewLog
    ''' <summary>
    ''' Rows written to the search buffer across all calls; an Int16, so it can reach at most 32767,
    ''' and only the 300 limit in IsReachSearchMessageLimit bounds it unless IsUnlimited is set.
    ''' </summary>
    Private _searchMessageCount As Int16
    ''' <summary>
    ''' When True, sent file rows are keyed by the signed-in user instead of the row's own user id,
    ''' and the flag is forwarded to the reply helpers.
    ''' </summary>
    Private _isCentralLog As Boolean

    ''' <summary>
    ''' Running count of search rows; ClearLog does not reset it.
    ''' </summary>
    Public ReadOnly Property SearchMessageCount As Short
        Get
            Return _searchMessageCount
        End Get
    End Property

    ''' <summary>
    ''' Set by the caller to lift the 300-row search cap checked in IsReachSearchMessageLimit.
    ''' </summary>
    Public IsUnlimited As Boolean

    ''' <summary>
    ''' The form is kept so each search row can call its AddRowcount; isCentralLog defaults to False
    ''' for the ordinary per-user view.
    ''' </summary>
    Sub New(currentUserId As Long, currentDisplayName As String, frmview As frmViewLog, Optional isCentralLog As Boolean = False)
        _currentUserId = currentUserId
        _currentDisplayname = currentDisplayName
        _prevGroupchatKey = String.Empty
        _frmviewlog = frmview
        _isCentralLog = isCentralLog

        Gcolorarr(0) = "#868687"
        Gcolorarr(1) = "#993300"
        Gcolorarr(2) = "#3399ff"
        Gcolorarr(3) = "#000033"
        Gcolorarr(4) = "#996633"
    End Sub

    ''' <summary>
    ''' Only the main buffer is replaced; the search buffer, the search count and the previous-row
    ''' state keep their values.
    ''' </summary>
    Public Sub ClearLog()
        _logs = New StringBuilder
    End Sub

    Public Function GetLogList() As String
        ' _logs becomes Nothing only in Dispose, so after disposal this returns an empty string
        ' instead of throwing.
        If _logs Is Nothing Then
            Return ""
        Else
            Return _logs.ToString
        End If
    End Function

    Public Function GetSearchLogList() As String
        If _searchLogs Is Nothing Then
            Return ""
        Else
            Return _searchLogs.ToString
        End If
    End Function

    ''' <summary>
    ''' Worked example: with the count at 299 this returns False, one more search row makes it 300,
    ''' and from then on every check returns True, so renderers stop adding search rows.
    ''' </summary>
    Public Function IsReachSearchMessageLimit() As Boolean
        If IsUnlimited Then Return False
        If _searchMessageCount >= 300 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Set by ChatLogList for every row that is not a reaction or vote, before the file, type and
    ''' announcement filters run, so it ends as the id of the last such row in the list the loop
    ''' walked.
    ''' </summary>
    Public ReadOnly Property FirstMessageID
        Get
            Return _firstMessageID
        End Get
    End Property

    ''' <summary>
    ''' Fetches one date range of logs and renders it. An empty searchText renders the full view
    ''' into the main buffer; otherwise rows go to the search buffer. Nothing happens when showChat
    ''' is False. Any exception is logged and swallowed, leaving whatever was already appended in
    ''' place.
    ''' </summary>
    Public Sub AppendLogforDate(tableName As String, startDate As Date, endDate As Date, Optional userID As Integer = 0,
                                Optional showChat As Boolean = True, Optional showGroupChat As Boolean = False,
                                Optional searchText As String = "", Optional chatRoomKey As String = "",
                                Optional isFileSearch As Boolean = False, Optional isAnnouncementSearch As Boolean = False, Optional isGroupChatSearch As Boolean = False,
                                Optional msgType As String = "", Optional isStarSearch As Boolean = False, Optional IsImagesOnly As Boolean = False, Optional isLinkOnly As Boolean = False, Optional isWordexcelpdfOnly As Boolean = False,
                                Optional isVideoOnly As Boolean = False, Optional isPollOnly As Boolean = False, Optional isOthersOnly As Boolean = False, Optional displayName As String = "")
        Dim chatLogs As List(Of UserViewLog)
        Dim totalchatLogs As List(Of UserViewLog)

        Try

            If showChat Then
                ' A user filter applies only when userID is positive and the user is known; for an
                ' unknown id the caller's displayName and userID go to the query unchanged.
                Dim filterUser As LUser = Nothing
                If userID > 0 Then filterUser = UserCollection.GetUser(userID)
                If filterUser IsNot Nothing Then
                    displayName = filterUser.Name
                    ' Filtering on oneself is turned into a direction filter with no user: msgType
                    ' "S" becomes "R", and anything else, including "", becomes "S". The user id
                    ' and display name are cleared so the query does not also filter by user.
                    If userID = ExClient.Client.UserId Then
                        If msgType = "S" Then
                            msgType = "R"
                        Else
                            msgType = "S"
                        End If
                        displayName = String.Empty
                        userID = 0
                    End If
                End If


                ' With no chat room key the announcement/personal query is used; a room key
                ' switches to the room query, with the announcement and "others only" flags forced
                ' to False.
                If chatRoomKey.Equals("") Then
                    chatLogs = OMLOGDB.GetLogAnnforDate(tableName, startDate, endDate, searchText, userID, displayName, isFileSearch, isAnnouncementSearch, isGroupChatSearch, msgType, isStarSearch, isLinkOnly, IsImagesOnly, isWordexcelpdfOnly, isVideoOnly, isPollOnly, isOthersOnly)

                Else
                    chatLogs = OMLOGDB.GetLogRoomforDate(tableName, startDate, endDate, searchText, chatRoomKey, isFileSearch, False, isGroupChatSearch, msgType, isStarSearch, isLinkOnly, IsImagesOnly, isWordexcelpdfOnly, isVideoOnly, isPollOnly, False)
                End If

                ' Marks a new block so the first row rendered from this batch opens fresh rather
                ' than merging with whatever came before it.
                _startChat = True

                If chatLogs Is Nothing = False Then
                    ' Drops rows that are edits with empty text, so deleted-by-edit messages never
                    ' reach the renderers.
                    totalchatLogs = chatLogs.Where(Function(m) (m.IsEdit AndAlso String.IsNullOrEmpty(m.Message)) = False).ToList
                    If totalchatLogs.Count > 0 Then
                        ' No search text means the full chat view: ChatLogList sorts rows by date
                        ' and writes date headers and blocks into _logs.
                        If String.IsNullOrEmpty(searchText) Then
                            Dim isLinkFile As Boolean = False
                            ' isLinkFile is True only when both the link-only and file-search
                            ' flags are set; passed as isall, it switches off ChatLogList's
                            ' file-only filter so link rows are kept.
                            If isLinkOnly Then
                                If isFileSearch Then isLinkFile = True
                            End If
                            ChatLogList(totalchatLogs, msgtype:=msgType, fileclick:=isFileSearch, announcementclick:=isAnnouncementSearch, gcclick:=isGroupChatSearch, isall:=isLinkFile)
                        Else
                            ' Once the search cap is reached, further ranges add nothing to the
                            ' search buffer.
                            If IsReachSearchMessageLimit() Then Exit Sub
                            ChatLogList(totalchatLogs, True, True, isFileSearch, isAnnouncementSearch, isGroupChatSearch,
                                         msgType)
                        End If
                    End If

                    totalchatLogs.Clear()
                End If
            End If
        Catch ex As Exception
            ' Errors from the queries or rendering are logged here and not rethrown, so a failed
            ' range simply adds no rows.
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders one search hit as a compact row (sender, relative time, message and an avatar) and
    ''' prepends it to the search buffer. shortDate goes into the avatar's dt attribute. The avatar
    ''' depends on the row kind: chat room photo, group chat image, or the other party's user image.
    ''' </summary>
    Private Sub AppendMessageToWebFilterText(toName As String, cdatee As String, fromName As String, msg As String, msgId As String, userId As String, shortDate As String, Optional replyMessageID As String = "", Optional ByVal isGroupChat As Boolean = False, Optional ByVal isChatRoom As Boolean = False, Optional gcKey As String = "")

        Dim subjectfilePath, imagePath As String
        Try
            ' The count and the form's row counter are bumped before formatting, so a row whose
            ' formatting throws is still counted even though nothing is inserted.
            _searchMessageCount += 1
            _frmviewlog.AddRowcount()

            ' Day difference between the message date and today picks the time label. Example: a
            ' message from today at 14:05 shows "02:05 PM"; one from the previous day shows
            ' "Yesterday"; anything older, or a future date (negative difference), uses the
            ' current culture's short date pattern.
            Select Case DateDiff(DateInterval.Day, ToDateTime(cdatee).Date, Date.Now.Date)
                Case 0
                    cdatee = ToDateTime(cdatee).ToString("hh:mm tt", CultureInfo.InvariantCulture)
                Case 1
                    cdatee = "Yesterday"
                Case Else
                    cdatee = ToDateTime(cdatee).ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
            End Select
            ' A reply is rewritten into its child-reply form before being placed in the row.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                msg = HtmlHelper.GetChildReplyMessage(msg, replyMessageID, False, False, False)
            End If
            ' On systems other than Windows 10, emoji characters are replaced with codes before
            ' rendering.
            If Not Modcommon.IS_WINDOWS_10 Then msg = Emojicss.ReplaceEmojiToCode(msg)

            Dim htmlstring As New StringBuilder
            ' The message id is both the element id and the argument to the showlog script, so
            ' clicking a row can locate that message.
            htmlstring.AppendFormat("<div class='message-row' id='{0}' onclick='javascript:showlog(this,""{0}"")'>", msgId)
            htmlstring.Append("<div class='message-container'>")
            htmlstring.Append("<div class='message-header'>")
            ' Only the sender name is HTML-encoded here; msg is inserted as given, and the callers
            ' in this class strip HTML tags from it beforehand.
            htmlstring.AppendFormat("<span class='message-data-name'>{0}</span>", WebUtility.HtmlEncode(fromName))
            htmlstring.AppendFormat("<span class='message-data-time'>{0}</span>", cdatee)
            htmlstring.Append("</div>")
            htmlstring.AppendFormat("<div class='msg_body'>{0}</div>", msg)
            htmlstring.Append("</div>")
            htmlstring.Append("<div class='photo-container'>")
            ' rowid is the running search count, so the first hit gets 1; uid and dt carry the
            ' user id (the group key for chat room rows) and the yyyy-MM-dd date.
            htmlstring.AppendFormat("<div class='userphoto' dt='{2}' uid='{1}' rowid='{0}'>", _searchMessageCount, userId, shortDate)
            ' Chat rooms default to the embedded hash icon; the stored room photo replaces it when
            ' RoomProfileHelper reports that the profile exists.
            If isChatRoom Then
                Dim roomHtml As String = HtmlHelper.EmbedImageToHtmlImage(My.Resources.c_hash, "c_hash.png", "", "middle", "", True)
                Dim roomPhoto As String = OMDB.GetChatRoomPhoto(gcKey)
                If RoomProfileHelper.ProfileExists(roomPhoto) Then
                    roomHtml = HtmlHelper.GetChatRoomImage(Path.Combine(CHATROOM_PHOTO_SMALL_PATH, roomPhoto), "middle", "", "")
                End If

                htmlstring.Append(roomHtml)
            ElseIf isGroupChat Then
                Dim gcImage As String

                ' Obo chats point subjectfilePath at a fixed image under TEMP_AI_CHAT_PATH, and AI
                ' chats set imagePath directly.
                If Actions.IsOboGroupChat(gcKey) Then
                    subjectfilePath = Path.Combine(TEMP_AI_CHAT_PATH, String.Format("{0}.png", "Obo".ToLower))
                ElseIf Actions.IsAiChatGroupChat(gcKey) Then
                    imagePath = Actions.GetAiChatImagePath(gcKey, "")
                End If

                Dim dtSubject As UserLog = OMLOGDB.GetGroupChatSubject(gcKey)
                gcImage = HtmlHelper.EmbedImageToHtmlImage(My.Resources.c_gc, "c_gc.png", "", "middle", "", True)
                ' A stored group subject file name overrides the Obo path chosen above.
                If dtSubject IsNot Nothing AndAlso Not String.IsNullOrEmpty(dtSubject.FileName) Then
                    subjectfilePath = dtSubject.FileName
                End If
                If Not String.IsNullOrEmpty(subjectfilePath) OrElse Not String.IsNullOrEmpty(imagePath) Then
                    ' An AI chat's imagePath takes precedence; otherwise the subject file name is
                    ' resolved under TEMP_PATH. The embedded group icon stays when the file does
                    ' not exist.
                    If String.IsNullOrEmpty(imagePath) Then imagePath = Path.Combine(TEMP_PATH, subjectfilePath)
                    If File.Exists(imagePath) Then
                        ' Width and height start at 24 and are handed to ImageHelper.GetAvgSize
                        ' before the image is embedded.
                        Dim width, height As Short
                        width = 24
                        height = 24
                        ImageHelper.GetAvgSize(imagePath, width, height)
                        gcImage = HtmlHelper.EmbedImageToHtmlImage(imagePath, "", "middle", "", width, height)
                    End If
                End If
                htmlstring.Append(gcImage)
            Else
                ' When the current user was the recipient, the sender's picture is shown;
                ' otherwise the recipient's. A blank recipient name is looked up from userId, and
                ' no picture is added if none is found.
                If toName.Equals(UserServices.GetCurrentUser.Name) Then
                    htmlstring.Append(HtmlHelper.GetUserImage(UserCollection.GetUserByName(fromName), "middle", "", "", False))
                Else
                    If String.IsNullOrEmpty(toName.Trim) Then
                        Dim user As LUser = UserCollection.GetUser(userId)
                        If user IsNot Nothing Then toName = user.Name
                    End If
                    If Not String.IsNullOrEmpty(toName) Then htmlstring.Append(HtmlHelper.GetUserImage(UserCollection.GetUserByName(toName), "middle", "", "", False))
                End If
            End If
            htmlstring.Append("</div>")
            htmlstring.Append("</div>")
            htmlstring.Append("</div>")
            ' The finished row goes to the front of the search buffer.
            AppendSearchChatLog(htmlstring.ToString())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Example: appending rows A then B leaves the buffer as B followed by A.
    ''' </summary>
    Private Sub AppendSearchChatLog(msg As String)
        _searchLogs.Insert(0, msg)
    End Sub
    ''' <summary>
    ''' Core renderer for a batch of logs. In search mode it keeps the given order and writes flat
    ''' rows to the search buffer. Otherwise it sorts by date descending (ties by UserID) and writes
    ''' date headers, group chat sections and personal blocks into _logs. Group chat rows are
    ''' rendered once per date, through the group helpers, when their date header is reached; the
    ''' main loop then skips them. Each row has its own try, so one bad row is logged and the rest
    ''' still render.
    ''' </summary>
    Public Sub ChatLogList(userloglst As List(Of UserViewLog), Optional ByVal search As Boolean = False, Optional ByVal adddate As Boolean = True, Optional ByVal fileclick As Boolean = False, Optional ByVal announcementclick As Boolean = False, Optional gcclick As Boolean = False, Optional msgtype As String = "", Optional isall As Boolean = False)
        Dim dtcu As DateTime
        Dim fileHtml As String = String.Empty
        Try
            If userloglst Is Nothing OrElse userloglst.Count = 0 Then
                Exit Sub
            End If
            _startChat = True
            ' Resets the previous name and date so the first row starts a date header and never
            ' merges with a row from an earlier batch.
            ClearPrevData()

            Dim groupedList As List(Of UserViewLog)
            ' Group chat rows are pulled out and ordered by key (and by time outside search mode)
            ' so each group forms a contiguous run for the group renderers' header detection.
            If search Then
                groupedList = userloglst.Where(Function(g) g.IsGroupChat = True).OrderBy(Function(g) g.GroupChatKey).ToList
            Else
                userloglst = userloglst.OrderByDescending(Function(log) log.CreatedDateOnly).ThenBy(Function(log) log.UserID).ToList
                groupedList = userloglst.Where(Function(g) g.IsGroupChat = True).OrderBy(Function(g) g.GroupChatKey).ThenBy(Function(g) g.CreatedTime).ToList()
            End If

            For Each Log As UserViewLog In userloglst
                Try
                    ' Reactions and votes are never rendered as rows of their own.
                    If Log.IsReactMessage OrElse Log.IsVoteMessage Then
                        Continue For
                    End If
                    _firstMessageID = Log.MessageID
                    OMLOGDB.ReplaceUserLogNullValues(Log)

                    ' isall disables only the file-only filter; the announcement, group chat and
                    ' direction filters still apply.
                    If Not isall Then
                        If fileclick Then
                            If Log.IsFile = False Then Continue For
                        End If
                    End If
                    If announcementclick Then
                        If Log.IsAnnouncement = False Then Continue For
                    End If
                    If gcclick Then
                        If Log.IsGroupChat = False Then Continue For
                    End If
                    ' "R" and "S" keep only rows of that type; any other msgtype, including "",
                    ' keeps both.
                    If msgtype.Equals("R") Then
                        If Not Log.Type.Equals("R") Then Continue For
                    End If
                    If msgtype.Equals("S") Then
                        If Not Log.Type.Equals("S") Then Continue For
                    End If


                    dtcu = ToDateTime(Log.CreatedTime)

                    ' ClearPrevData sets _prevDate to year 1900, so the first row always opens a
                    ' date header. After that, a header opens only when the calendar date differs
                    ' from the previous row.
                    If _prevDate.Date <> dtcu.Date OrElse _prevDate.Year = 1900 Then
                        _prevName = String.Empty '2015.01.16 check 2
                        _startChat = True

                        ' Date headers appear only in the full view; search rows carry their own
                        ' time label instead.
                        If Not search Then AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogDateHeaderBox(dtcu))
                        'group chat
                        If groupedList IsNot Nothing AndAlso groupedList.Count > 0 Then
                            ' All group chat rows whose calendar date equals this row's date are
                            ' rendered right after the header, ahead of the day's personal rows.
                            Dim grouponlylst = groupedList.Where(Function(m) DateTime.Compare(ToDateTime(m.CreatedTime).Date, dtcu.Date) = 0).ToList()
                            If grouponlylst IsNot Nothing AndAlso grouponlylst.Count > 0 Then
                                ' Group chats are left out entirely when filtering for
                                ' announcements. After the group section, _prevName and _startChat
                                ' are reset so the next personal row opens a new block.
                                If Not search Then
                                    If Not announcementclick Then
                                        GroupLogList(grouponlylst, fileclick)
                                        _prevName = String.Empty '2015.01.16
                                        _startChat = True
                                    End If
                                Else
                                    If Not announcementclick Then
                                        If IsReachSearchMessageLimit() Then Exit Sub
                                        GroupLogListforsearchtext(grouponlylst)
                                        _prevName = String.Empty '2015.01.16
                                        _startChat = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Group chat rows were already rendered in the date section above, so they are
                    ' skipped here and do not update _prevName or _prevDate.
                    If Log.IsGroupChat Then
                        Continue For
                    End If

                    ' Nullable flags left unset are forced to False so the checks below and the
                    ' AppendChatLog arguments see a definite value.
                    If Log.IsVoiceCall Is Nothing Then Log.IsVoiceCall = False
                    If Log.IsHtml Is Nothing Then Log.IsHtml = False
                    If Log.IsChatRoom Is Nothing Then Log.IsChatRoom = False

                    'append personal file log
                    If Log.IsFile Then
                        ' Edited file rows with no text are dropped, matching the pre-filter in
                        ' AppendLogforDate.
                        If Log.IsEdit AndAlso String.IsNullOrEmpty(Log.Message) Then Continue For

                        If Log.FileMode Is Nothing Then Log.FileMode = String.Empty
                        If Log.FilePath Is Nothing Then Log.FilePath = String.Empty
                        If Log.FileDescription Is Nothing Then Log.FileDescription = String.Empty

                        ' A missing file name is extracted from the message text by
                        ' RegexHelper.FileName.
                        If String.IsNullOrEmpty(Log.FileName) Then
                            If Not String.IsNullOrEmpty(Log.Message) Then
                                Log.FileName = RegexHelper.FileName(Log.Message)
                            End If
                        End If

                        ' With no stored mode, direction decides the label: "R" becomes "file
                        ' received" and anything else "file sent".
                        If String.IsNullOrEmpty(Log.FileMode) Then
                            If Log.Type = "R" Then
                                Log.FileMode = "file received"
                            Else
                                Log.FileMode = "file sent"
                            End If
                        End If

                        If Log.FileMode IsNot Nothing Then
                            If Not Log.ImageWidth.HasValue Then Log.ImageWidth = 0
                            If Not Log.ImageHeight.HasValue Then Log.ImageHeight = 0

                            ' The file key is the sender's user key from ToUserKey; in central-log
                            ' mode a sent file uses the signed-in user's key instead.
                            Dim userKey As String = ToUserKey(Log.UserID)

                            If _isCentralLog AndAlso _currentUserId > 0 AndAlso Log.Type = "S" Then userKey = ToUserKey(_currentUserId)
                            fileHtml = GetFileLogHtml(userKey, dtcu, Log.FileName, Log.FilePath, Log.FileMode, Log.FromName, Log.MessageID, False, Log.ImageWidth.Value, Log.ImageHeight.Value, fileType:=Log.Type, errorMessage:=Log.Subject)

                            ' In search mode a file hit is shown as "[File: name - size]" with
                            ' only the name HTML-encoded, and the loop stops once the cap is
                            ' reached.
                            If search Then
                                If IsReachSearchMessageLimit() Then Exit For
                                AppendMessageToWebFilterText(Log.ToName, Log.CreatedTime, Log.FromName,
                                                       "[File: " & WebUtility.HtmlEncode(Log.FileName) & " - " & Log.FileSize & "]", Log.MessageID, Log.UserID, dtcu.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), Log.ReplyMessageID, Log.IsGroupChat, Log.IsChatRoom, Log.GroupChatKey)
                            Else
                                AppendChatLog(dtcu, Log.UserID, Log.Type, Log.ToName, Log.FromName,
                                         Log.Message, fileHtml, Log.IsUnread, Log.IsEdit, Log.IsAnnouncement, Log.IsMail,
                                                   Log.FilesAttached, Log.Subject, Log.CCname, Log.ToName, Log.MessageID, search, isDelivered:=Log.IsDelivered, isServerDelivered:=Log.IsServerDelivered, isVoiceCall:=Log.IsVoiceCall, msgformat:=Log.MsgFormat, replyMessageID:=Log.ReplyMessageID, fileDescription:=Log.FileDescription, isHtml:=Log.IsHtml, fileMode:=Log.FileMode, reactedUsers:=Log.ReactedUsers, votedUsers:=Log.VotedUsers)
                            End If
                        End If

                    Else 'append personal message log
                        ' A search hit for a message is flattened: line breaks become spaces and
                        ' HTML tags are stripped before it is added.
                        If search Then
                            If IsReachSearchMessageLimit() Then Exit For
                            AppendMessageToWebFilterText(Log.ToName, Log.CreatedTime, Log.FromName,
                                              RegexHelper.RemoveHTMLTag(Log.Message.Replace(vbNewLine, " "), True), Log.MessageID, Log.UserID, dtcu.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), Log.ReplyMessageID, Log.IsGroupChat, Log.IsChatRoom, Log.GroupChatKey)
                        Else
                            AppendChatLog(dtcu, Log.UserID, Log.Type, Log.ToName, Log.FromName, Log.Message, "", Log.IsUnread, Log.IsEdit, Log.IsAnnouncement, Log.IsMail,
                                          Log.FilesAttached, Log.Subject, Log.CCname, Log.ToName, Log.MessageID, search, Log.IsApiNotify, Log.ApiColor, Log.ApiTitle, Log.IsDelivered, Log.IsServerDelivered, Log.IsVoiceCall, Log.MsgFormat, Log.ReplyMessageID, Log.Files_Attached_Path, fileDescription:=Log.FileDescription, isHtml:=Log.IsHtml, reactedUsers:=Log.ReactedUsers, votedUsers:=Log.VotedUsers)
                        End If
                    End If

                    ' After a voice call _prevName is emptied, so the next row from the same
                    ' sender is never merged into the call row.
                    If Log.IsVoiceCall Then
                        _prevName = String.Empty
                    Else
                        _prevName = Log.FromName
                    End If
                    _prevDate = dtcu
                Catch ex As Exception
                    LogData(ex)
                End Try
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Search-mode counterpart of GroupLogList: writes each group chat row of one date as a flat
    ''' search hit and stops once the cap is reached. It tracks _prevGroupchatKey the same way, and
    ''' when no row passes the reaction/vote check it removes the date-header markup from the main
    ''' buffer.
    ''' </summary>
    Private Sub GroupLogListforsearchtext(gmsgLogLst As List(Of UserViewLog))
        Dim cchattime As DateTime
        Dim isdatarowexists As Boolean = False
        Dim gchatusers As String
        Dim gchatusers1 As List(Of GroupChatUser)
        Try
            isdatarowexists = False
            _startChat = True
            ClearPrevData()
            If IsReachSearchMessageLimit() Then Exit Sub

            For Each Log As UserViewLog In gmsgLogLst
                Try
                    If Log.IsReactMessage OrElse Log.IsVoteMessage Then Continue For
                    ' Member display names are fetched whenever the group key changes from the
                    ' previous row.
                    If Not _prevGroupchatKey.Equals(Log.GroupChatKey) Then
                        _startChat = True
                        gchatusers1 = OMLOGDB.GetGroupChatUsers(Log.GroupChatKey)
                        If gchatusers1 IsNot Nothing Then
                            gchatusers = String.Join(",", gchatusers1.Select(Function(u) u.DisplayName).ToArray)
                        End If
                    End If
                    _prevGroupchatKey = Log.GroupChatKey
                    ' Set as soon as any row passes the reaction/vote check, which keeps the
                    ' header cleanup at the end from running.
                    isdatarowexists = True

                    cchattime = ToDateTime(Log.CreatedTime)

                    'append file log in group chat
                    If Log.IsFile AndAlso Not String.IsNullOrEmpty(Log.FileName) Then
                        ' Edited file rows are skipped in search results.
                        If Log.IsEdit Then Continue For

                        If Log.FilePath Is Nothing Then Log.FilePath = String.Empty
                        If Log.FileMode IsNot Nothing Then
                            If Not String.IsNullOrEmpty(Log.Message) Then
                                ' A numeric message greater than 1 skips the row. Example: Message
                                ' "3" gives Val 3 and the row is skipped; "abc" gives 0 and the
                                ' row is kept.
                                If Val(Log.Message) > 1 Then Continue For
                            End If
                            If Not Log.ImageWidth.HasValue Then Log.ImageWidth = 0
                            If Not Log.ImageHeight.HasValue Then Log.ImageHeight = 0
                            GetFileLogHtml(Log.GroupChatKey, cchattime, Log.FileName, Log.FilePath, Log.FileMode, Log.FromName, Log.GroupChatKey, True, Log.ImageWidth.Value, Log.ImageHeight.Value, fileType:=Log.Type, errorMessage:=Log.Subject)

                            If IsReachSearchMessageLimit() Then Exit Sub
                            ' The date attribute comes from the list's first row, since the caller
                            ' passes rows that share one calendar date.
                            AppendMessageToWebFilterText(Log.ToName, Log.CreatedTime, Log.FromName,
                                                   RegexHelper.RemoveHTMLTag(Log.Message.Replace(vbNewLine, " "), True), Log.MessageID, Log.UserID, ToDateTime(gmsgLogLst(0).CreatedTime).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), Log.ReplyMessageID, Log.IsGroupChat, Log.IsChatRoom, Log.GroupChatKey)
                        End If
                    Else 'append message log in group chat
                        If IsReachSearchMessageLimit() Then Exit Sub
                        ' For chat rooms the group key is passed in the user id slot, so the row's
                        ' uid attribute carries the room key.
                        If Log.IsChatRoom Then
                            AppendMessageToWebFilterText(Log.ToName, Log.CreatedTime, Log.FromName,
                                                RegexHelper.RemoveHTMLTag(Log.Message.Replace(vbNewLine, " "), True), Log.MessageID, Log.GroupChatKey, ToDateTime(gmsgLogLst(0).CreatedTime).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), Log.ReplyMessageID, Log.IsGroupChat, Log.IsChatRoom, Log.GroupChatKey)
                        Else
                            AppendMessageToWebFilterText(Log.ToName, Log.CreatedTime, Log.FromName,
                                                RegexHelper.RemoveHTMLTag(Log.Message.Replace(vbNewLine, " "), True), Log.MessageID, Log.UserID, ToDateTime(gmsgLogLst(0).CreatedTime).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), Log.ReplyMessageID, Log.IsGroupChat, Log.IsChatRoom, Log.GroupChatKey)
                        End If

                    End If

                    _prevName = Log.FromName
                    _prevDate = cchattime
                Catch ex As Exception
                    LogData(ex)
                End Try
            Next

            ' These literals must match the header markup the design helper produced exactly,
            ' since String.Replace removes only exact matches; the last one rebuilds the dated
            ' header from the list's first row in dd/MM/yyyy form.
            If isdatarowexists = False Then
                Dim alllogs As String = _logs.ToString()
                alllogs = alllogs.Replace("<div class='sep'></div><div class=""todaydatebox""> <span class=""todaydatefont"">Today</span></div></div>", "")
                alllogs = alllogs.Replace("<div class=""yesterdaydatebox""> <span class=""todaydatefont"">Yesterday</span></div></div>", "")
                alllogs = alllogs.Replace("<div class=""logdateorange"">" & ToDateTime(gmsgLogLst(0).CreatedTime).ToString("dd/MM/yyyy") & "</div><div class=""logdate""><div class=""logdateheader""><div class=""datebox""><span class=""datefont"">" & ToDateTime(gmsgLogLst(0).CreatedTime).ToString("dd") & "<br></span><span class=""monthfont"">" & ToDateHeaderFormat(ToDateTime(gmsgLogLst(0).CreatedTime)) & "</span></div></div></div><div class='sep'></div>", "")
                _logs = New StringBuilder
                _logs.Append(alllogs)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders one date's group chat rows into _logs in the full view. A header block (name line,
    ''' image and optional subject) is written whenever the group key or the section date changes,
    ''' and the message rows follow through AppendGroupChatLog. fileclick keeps only file rows.
    ''' </summary>
    Private Sub GroupLogList(gmsgLogLst As List(Of UserViewLog), Optional ByVal fileclick As Boolean = False)
        Dim dtcu As DateTime
        Try
            _startChat = True
            ClearPrevData()
            ' Declared outside the loop so the names, subject and image worked out at a group's
            ' first row are reused for its later rows.
            Dim gchatusers As String
            Dim subject As String
            Dim gcImagePath As String
            ' Both header variants are built from the first row's date; the plain header is
            ' appended only when the search-style header for that date is not already in _logs.
            Dim data As String = Modcommon.ICHAT_DESIGN.GetViewLogDateHeaderBox(ToDateTime(gmsgLogLst(0).CreatedTime))

            Dim searchdata As String = Modcommon.ICHAT_DESIGN.GetViewLogSearchDateHeaderBox(ToDateTime(gmsgLogLst(0).CreatedTime))

            If CheckChatLog(searchdata) = False Then AppendChatLog(data)

            For Each Log As UserViewLog In gmsgLogLst
                Try
                    If Log.IsReactMessage OrElse Log.IsVoteMessage Then Continue For
                    If fileclick Then
                        If Log.IsFile = False Then Continue For
                    End If
                    If Log.IsGroupchatSubject Is Nothing Then Log.IsGroupchatSubject = False
                    dtcu = ToDateTime(Log.CreatedTime)
                    'headerindicators
                    If Not _prevGroupchatKey.Equals(Log.GroupChatKey) OrElse Not String.Equals(_prevGroupchatdate, ToDateTime(gmsgLogLst(0).CreatedTime).ToString("yyyyMMdd", CultureInfo.InvariantCulture)) Then
                        _startChat = True
                        gchatusers = String.Empty
                        subject = String.Empty
                        gcImagePath = String.Empty

                        _prevGroupchatKey = Log.GroupChatKey
                        _prevGroupchatdate = ToDateTime(gmsgLogLst(0).CreatedTime).ToString("yyyyMMdd", CultureInfo.InvariantCulture)
                        ' A chat room's header shows the room name; any lookup error is ignored
                        ' and the name stays empty.
                        If Log.IsChatRoom Then
                            Try
                                Dim objChatRoom As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(Log.GroupChatKey)
                                If objChatRoom IsNot Nothing Then gchatusers = objChatRoom.ChatRoomName
                            Catch ex As Exception
                            End Try
                        Else
                            Dim gchatusers1 As List(Of GroupChatUser) = OMLOGDB.GetGroupChatUsers(Log.GroupChatKey)
                            ' Obo chats use a fixed name and image; for both Obo and AI chats the
                            ' image path has the TEMP_PATH prefix removed, because
                            ' AppendGroupChatLog combines the file name with TEMP_PATH again.
                            If Actions.IsOboGroupChat(Log.GroupChatKey) Then
                                gchatusers = "Obo"
                                gcImagePath = Path.Combine(TEMP_AI_CHAT_PATH, String.Format("{0}.png", "Obo".ToLower)).Replace(TEMP_PATH & "\", "")
                            ElseIf Actions.IsAiChatGroupChat(Log.GroupChatKey) Then
                                gcImagePath = Actions.GetAiChatImagePath(Log.GroupChatKey, gchatusers).Replace(TEMP_PATH & "\", "")
                            Else
                                ' Members come from OMLOGDB; when that list exists but is empty,
                                ' the distinct non-empty sender names of this group's rows in the
                                ' batch are used instead.
                                If gchatusers1 IsNot Nothing Then
                                    If gchatusers1.Count > 0 Then
                                        gchatusers = String.Join(", ", gchatusers1.Select(Function(u) u.DisplayName).ToArray)
                                    Else
                                        gchatusers = String.Join(", ", gmsgLogLst.Where(Function(g) g.GroupChatKey = Log.GroupChatKey AndAlso Not String.IsNullOrEmpty(g.FromName)).Select(Function(g) g.FromName).Distinct.ToArray)
                                    End If
                                End If

                                ' The group's subject row supplies both the header image file name
                                ' and the subject text, converted to HTML with line breaks and
                                ' links.
                                Dim objSubjectUserLog As UserLog = gmsgLogLst.Where(Function(g) g.GroupChatKey = Log.GroupChatKey AndAlso g.IsGroupchatSubject = True).FirstOrDefault
                                If objSubjectUserLog IsNot Nothing AndAlso Not String.IsNullOrEmpty(objSubjectUserLog.Message) Then
                                    gcImagePath = objSubjectUserLog.FileName
                                    subject = String.Format("<div class='subject'>{0}</div>", objSubjectUserLog.Message)
                                    subject = StringHelper.ReplaceNewlineToBR(subject)
                                    subject = Pathing.ConvertUrl(subject)
                                End If
                            End If
                        End If

                    End If
                    If Log.IsHtml Is Nothing Then Log.IsHtml = False
                    If Log.IsVoiceCall Is Nothing Then Log.IsVoiceCall = False
                    ' Subject rows feed the header only and are never rendered as messages.
                    If Log.IsGroupchatSubject Then Continue For
                    If Log.IsChatRoom Is Nothing Then Log.IsChatRoom = False
                    If Log.IsRightsideNotify Is Nothing Then Log.IsRightsideNotify = False
                    If Log.IsPluginFile Is Nothing Then Log.IsPluginFile = False
                    If Log.IsFile Then
                        'file in group chat
                        If Log.IsEdit Then Continue For
                        If Log.FileMode Is Nothing Then Log.FileMode = String.Empty
                        If Log.FilePath Is Nothing Then Log.FilePath = String.Empty
                        If Log.FileDescription Is Nothing Then Log.FileDescription = String.Empty

                        If String.IsNullOrEmpty(Log.FileName) Then
                            If Not String.IsNullOrEmpty(Log.Message) Then
                                Log.FileName = RegexHelper.FileName(Log.Message)
                            End If
                        End If

                        If String.IsNullOrEmpty(Log.FileMode) Then
                            If Log.Type = "R" Then
                                Log.FileMode = "file received"
                            Else
                                Log.FileMode = "file sent"
                            End If
                        End If

                        If Log.FileMode IsNot Nothing Then
                            If Not Log.ImageWidth.HasValue Then Log.ImageWidth = 0
                            If Not Log.ImageHeight.HasValue Then Log.ImageHeight = 0

                            Dim fileHtml As String = GetFileLogHtml(Log.GroupChatKey, dtcu, Log.FileName, Log.FilePath, Log.FileMode, Log.FromName, Log.MessageID, True, Log.ImageWidth.Value, Log.ImageHeight.Value, fileType:=Log.Type, errorMessage:=Log.Subject)
                            ' remoteServerID is passed as 0, and the file branch fixes the
                            ' API-notify, right-side, voice and plugin flags to False.
                            AppendGroupChatLog(Log.GroupChatKey, dtcu, Log.FromName, Log.Message,
                                            gchatusers, fileHtml, Log.IsEdit, Log.MessageID, False, Log.IsChatRoom, False, "", "", Log.IsUnread, Log.Type, subject, gcImagePath, False, False, False, Log.MsgFormat, "", Log.FileDescription, Log.IsHtml, Log.IsServerDelivered, Log.FileMode, 0, Log.ReactedUsers, Log.VotedUsers)
                        End If

                    Else 'message in group chat
                        ' Edited messages whose text is empty are skipped, as in the personal
                        ' path.
                        If Log.IsEdit AndAlso String.IsNullOrEmpty(Log.Message) Then Continue For
                        AppendGroupChatLog(Log.GroupChatKey, dtcu, Log.FromName, Log.Message,
                                       gchatusers, "", Log.IsEdit, Log.MessageID, False, Log.IsChatRoom, Log.IsApiNotify, Log.ApiColor, Log.ApiTitle, Log.IsUnread, Log.Type, subject, gcImagePath, Log.IsRightsideNotify, Log.IsVoiceCall, Log.IsPluginFile, Log.MsgFormat, Log.ReplyMessageID, "", Log.IsHtml, Log.IsServerDelivered, "", 0, Log.ReactedUsers, Log.VotedUsers)
                    End If

                    _prevName = Log.FromName
                    _prevDate = dtcu
                Catch ex As Exception
                    LogData(ex)
                End Try
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Caches a color for each display name on first use; the color is looked up by user id, with 0
    ''' when the name matches no known user, and later calls with the same name leave the entry
    ''' unchanged.
    ''' </summary>
    Private Sub AddUserColor(name As String)
        Try
            If Not Gcolor.ContainsKey(name) Then
                Dim objUser As LUser = UserCollection.GetUserByName(name)
                Dim userid As Long
                If objUser IsNot Nothing Then userid = objUser.UserId
                Gcolor.Add(name, BrowserHelper.GetUserColor(userid, name))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Writes one group chat row to _logs. When _startChat is set it first writes the group header
    ''' with the room, subject, plugin or AI image. It then picks a bullet, resolves reply content,
    ''' converts the text and emits one of the API-notification, right-side, voice-call or normal
    ''' message layouts. Errors are logged and the row is dropped.
    ''' </summary>
    Private Sub AppendGroupChatLog(gchatKey As String, chattime As Date, FromName As String,
                                   msg As String, gusers As String, filehtml As String, isedit As Boolean,
                                   msgid As String, Optional searchtext As Boolean = False,
                                   Optional ischatroom As Boolean = False,
                                   Optional isApiNotify As Boolean? = False,
                                   Optional apiColor As String = "", Optional apiTitle As String = "",
                                   Optional isUnread As Boolean? = False,
                                   Optional ByVal messateType As String = "",
                                   Optional ByVal subject As String = "",
                                   Optional filename As String = "", Optional isRightSideNotify As Boolean = False, Optional isVoiceCall As Boolean = False, Optional isPluginFile As Boolean = False, Optional msgformat As String = "", Optional replyMessageID As String = "", Optional fileDescription As String = "", Optional isHtml As Boolean = False, Optional isServerDelivered As Boolean = False, Optional fileMode As String = "", Optional remoteServerID As Long = 0, Optional reactedUsers As String = "", Optional votedUsers As String = "")

        Dim ishtmlfiles As Boolean = False
        Dim filerror As Boolean = False
        Dim isProfileMessage As Boolean = False
        Dim jsonMsg As JsonMessage = Nothing
        Dim replyMessage As String = String.Empty
        Dim gChatBulletediv As String = String.Empty
        Dim bullet_marg As String = String.Empty
        Dim replyMessageImage As String = String.Empty
        Try
            ' Clears cached culture data so the time strings below follow the current system
            ' settings.
            Globalization.CultureInfo.CurrentCulture.ClearCachedData()
            If Not isUnread.HasValue Then isUnread = False
            ' A row with file HTML and mode "larger file size" gets the error bullet and an error
            ' style; any other row starts with the read bullet.
            If Not String.IsNullOrEmpty(filehtml) AndAlso (fileMode = "larger file size") Then
                filerror = True
            End If
            Dim message As String = HtmlHelper.GetBulletImage("", If(filerror, "error", "read"))
            ' A sent row that is unread and not server-delivered shows the non-delivered bullet;
            ' an edit overrides either choice with the edit bullet.
            If Not isServerDelivered AndAlso isUnread.GetValueOrDefault AndAlso messateType.Equals("S") Then
                message = HtmlHelper.GetBulletImage("", "non-delivered")
            End If
            If Not isApiNotify.HasValue Then isApiNotify = False

            If isedit = True Then
                message = HtmlHelper.GetBulletImage("", "edit")
                bullet_marg = " edit_bullet"
            End If

            ' isLastuser is True when the same sender wrote the previous row in the same hh:mm
            ' minute, letting the design helper merge the rows; the color is only added for rows
            ' that start a run.
            Dim isLastuser As Boolean = Me.IsLastUser(FromName, chattime.ToString("hh:mm tt", CultureInfo.InvariantCulture))
            If Not isLastuser Then AddUserColor(FromName)

            ' Opening a block flips the background class, so consecutive groups alternate white
            ' and grey.
            If _startChat Then
                _startChat = False
                If _clrbk = "whitebk" Then
                    _clrbk = "greybk"
                Else
                    _clrbk = "whitebk"
                End If
                If ischatroom Then
                    Dim roomPhoto As String = OMDB.GetChatRoomPhoto(gchatKey)
                    If RoomProfileHelper.ProfileExists(roomPhoto) Then
                        AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewlogGroupchatDisplayname(_clrbk, HtmlHelper.GetChatRoomImage(Path.Combine(CHATROOM_PHOTO_SMALL_PATH, roomPhoto), "middle", "", ""), gusers))
                    Else
                        AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewlogGroupchatDisplayname(_clrbk, HtmlHelper.EmbedImageToHtmlImage(My.Resources.c_hash, "c_hash.png", "", "middle", "", True), gusers))
                    End If
                Else
                    Dim gcImage As String = HtmlHelper.EmbedImageToHtmlImage(My.Resources.c_gc, "c_gc.png", "", "middle", "", True)
                    ' A header image file under TEMP_PATH replaces the generic group icon when it
                    ' exists; Obo and AI chats are drawn at 38 pixels instead of 24.
                    If Not String.IsNullOrEmpty(filename) Then
                        Dim imagelink As String = Path.Combine(TEMP_PATH, filename)
                        If File.Exists(imagelink) Then
                            Dim imgWidth, imgHeight As Short
                            imgWidth = 24
                            imgHeight = 24
                            If Actions.IsOboGroupChat(gchatKey) OrElse Actions.IsAiChatGroupChat(gchatKey) Then
                                imgWidth = 38
                                imgHeight = 38
                            End If
                            gcImage = ImageHandler.GetProfileImagePath(imagelink, imgWidth, imgHeight)
                        End If
                    ElseIf PluginServices.IsPluginGroupChat(gchatKey) Then
                        Dim pluginName As String = PluginServices.GetPluginNameFromKey(gchatKey)
                        Dim imagelink As String = Path.Combine(TEMP_PATH, String.Format("{0}.png", pluginName))
                        If File.Exists(imagelink) Then
                            gcImage = ImageHandler.GetProfileImagePath(imagelink, 38, 38)
                            Dim pluginTabInfo As PluginTabInfo = PluginServices.GetPluginTabInfo(pluginName, gchatKey, False)
                            If pluginTabInfo IsNot Nothing Then
                                If Not String.IsNullOrEmpty(pluginTabInfo.ChatTabName) OrElse Not String.IsNullOrEmpty(pluginTabInfo.ChatHeader) Then
                                    If pluginTabInfo.ChatTabName = pluginTabInfo.ChatHeader Then
                                        gusers = pluginTabInfo.ChatTabName
                                    Else
                                        gusers = String.Format("{0} - {1}", pluginTabInfo.ChatTabName, pluginTabInfo.ChatHeader)
                                    End If
                                End If
                            End If
                        End If
                    End If
                    AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewlogGroupchatDisplayname(_clrbk, gcImage, gusers))
                    If Not String.IsNullOrEmpty(subject) Then
                        AppendChatLog(String.Format("<div id='{0}'>{1}</div>", _clrbk, subject))
                    End If
                End If

            End If

            ' Reply codes "1" and "5" move the reply HTML into the image slot; codes "102" and
            ' "103" replace the message with it and mark the row as a profile message; if jsonMsg
            ' is set after the call, its Message replaces msg.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                replyMessage = HtmlHelper.GetReplyMessage(Nothing, jsonMsg, msg, 0, gchatKey, replyMessageID, Gcolor, If(_clrbk = "greybk", "white", ""), Nothing, Me, "", "", msgid, False, False, remoteServerID, FromName, "", votedUsers, _isCentralLog)
                Select Case replyMessageID
                    Case "1", "5"
                        replyMessageImage = replyMessage
                        replyMessage = String.Empty
                    Case "102", "103"
                        msg = replyMessage ' for profilemessage notification is under reply tag
                        jsonMsg = Nothing
                        replyMessage = String.Empty
                        isProfileMessage = True
                End Select
                If jsonMsg IsNot Nothing Then msg = jsonMsg.Message
            End If
            ' Text-only rows are converted here: API notifications get URL, local path and name
            ' links, and other rows except profile messages get ampersand and currency
            ' replacements.
            If String.IsNullOrEmpty(filehtml) Then
                If isApiNotify.GetValueOrDefault Then
                    msg = Pathing.ConvertUrl(msg)
                    msg = Pathing.ConvertLocalPath(msg)
                    msg = Pathing.ConvertNameToLink(msg)
                ElseIf String.IsNullOrEmpty(replyMessageID) OrElse (replyMessageID <> "102" AndAlso replyMessageID <> "103") Then
                    msg = StringHelper.ReplaceAMP(msg)
                    msg = StringHelper.ReplaceCurrencySign(msg)
                End If
                ' Plugin files get plugin HTML, voice calls and profile messages pass through raw,
                ' and plain text gets emoji images and <BR> line breaks.
                If isPluginFile Then
                    filehtml = HtmlHelper.GetPluginFileHTML(msg, False)
                ElseIf isVoiceCall = False AndAlso isProfileMessage = False Then
                    If Not isApiNotify Then msg = Modcommon.ReplaceEmojiSymbolToImage(msg)
                    filehtml = StringHelper.ReplaceNewlineToBR(msg)
                Else
                    filehtml = msg
                End If
                ' Plain text from a non-API row is rewrapped in PRE with the sender's text style
                ' at font size 10; ApplyTextStyle can set ishtmlfiles for right-to-left text.
                If Not isApiNotify Then
                    If Not isPluginFile AndAlso Not isVoiceCall AndAlso Not isProfileMessage Then
                        filehtml = StringHelper.ReplacePREToEmpty(filehtml)
                        filehtml = StringHelper.ReplaceToPRE(filehtml, ApplyTextStyle(msgformat, "10", ishtmlfiles), ishtmlfiles)
                        filehtml = StringHelper.ReplaceRegisteredSign(filehtml)
                    End If
                End If
            Else
                filehtml = filehtml
                ' Rows carrying file HTML keep it as is and get the file bullet class, plus the
                ' error class when the file was too large.
                gChatBulletediv = " filebullet"
                If filerror Then gChatBulletediv += " error_bullet"
            End If

            ' Layout priority is API notification, then right-side notice, then voice call, then
            ' the normal message with its starred flag.
            If isApiNotify.GetValueOrDefault Then
                If String.IsNullOrEmpty(apiTitle) Then apiTitle = FromName
                AppendChatLog(String.Format("<div id='{0}'>{1}</div>", _clrbk, ApiNotification.GetNotificationMessage(apiTitle, chattime, filehtml, apiColor, String.Format("c_{0}", msgid), True, msgid, "", "", reactedUsers, "", False)))
            ElseIf isRightSideNotify Then
                AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewlogGroupchatRightSideMessage(_clrbk, msg, FromName, chattime))
            ElseIf isVoiceCall Then
                AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogVoice(_clrbk, filehtml, chattime))
            Else
                Dim isStar As Boolean = False
                isStar = StarredMessagesHelper.CheckMessageExists(msgid)
                AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogGroupchatMessage(_clrbk, gchatKey, isLastuser, FromName, chattime, Gcolor, bullet_marg, gChatBulletediv, message, msgid, filehtml, replyMessage, replyMessageImage, isStar,
                            fileDescription, ischatroom, gchatKey, reactedUsers, replyMessageID))
            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Plain substring search over the whole main buffer, so its cost grows with the amount already
    ''' rendered.
    ''' </summary>
    Private Function CheckChatLog(msg As String) As Boolean
        Return _logs.ToString().Contains(msg)
    End Function

    Private Sub AppendChatLog(msg As String)
        _logs.Append(msg)
    End Sub

    ''' <summary>
    ''' Turns a pipe-separated format "family|size|color|flags" into inline CSS. Example:
    ''' "Arial|12|red|BR" gives the converted color, then " FONT-FAMILY: Arial; FONT-SIZE: 12pt;
    ''' FONT-WEIGHT: bold;", sets fontSize to "12" and sets isRTLLanguage. It returns Nothing for an
    ''' empty or default format.
    ''' </summary>
    Function ApplyTextStyle(textformat As String, ByRef fontSize As String, ByRef isRTLLanguage As Boolean) As String ' this is for font style

        If Not String.IsNullOrEmpty(textformat) AndAlso Not Modcommon.IsDefaultFontStyle(textformat) Then

            Dim result As String = String.Empty
            Dim totformat As String() = textformat.Split("|"c)
            Dim totformatlen As Int16 = CShort(totformat.Length)

            ' Color is written first even though it is the third field; with only one field, just
            ' the font family is emitted.
            If totformatlen > 2 Then
                totformat(2) = Template.ConvertTemplateDefaultForeColor(totformat(2))
                result += "COLOR: " + totformat(2) + ";"
            End If

            result += " FONT-FAMILY: " + totformat(0) + ";"

            If totformatlen > 1 Then
                result += " FONT-SIZE: " + totformat(1) + "pt;"
                fontSize = totformat(1)
            End If
            Try

                If totformatlen > 3 Then
                    If (totformat(3).Contains("B")) Then result += " FONT-WEIGHT: bold;"
                    If (totformat(3).Contains("I")) Then result += " FONT-STYLE: italic;"
                    If (totformat(3).Contains("U")) Then result += " TEXT-DECORATION: underline;"
                    If (totformat(3).Contains("R")) Then isRTLLanguage = True
                End If

            Catch ex As Exception
                LogData(ex)
            End Try

            Return result

        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes one personal, announcement or mail row to _logs. It picks the delivery or edit
    ''' bullet, opens a new block with a name, announcement or mail header when the sender changes,
    ''' resolves replies, converts the text and emits the matching layout. An edited row with empty
    ''' text writes nothing.
    ''' </summary>
    Private Sub AppendChatLog(chattime As Date, userID As Long,
                             Type As String, ToName As String, FromName As String,
                             msg As String, filehtml As String, isunread As Boolean, isedit As Boolean?, isannouncement As Boolean, ismail As Boolean,
                             filesattach As String, subject As String, ccname As String, mailtoname As String, msgid As String, Optional searchtext As Boolean = False,
                             Optional ByVal isApiNotify As Boolean? = False,
                             Optional apiColor As String = "", Optional apiTitle As String = "",
                             Optional ByVal isDelivered As Boolean? = False,
                             Optional ByVal isServerDelivered As Boolean? = False,
                             Optional ByVal isVoiceCall As Boolean? = False,
                             Optional msgformat As String = "",
                             Optional ByVal replyMessageID As String = "",
                             Optional fileAttachedFullPath As String = "", Optional fileDescription As String = "", Optional isHtml As Boolean? = False, Optional fileMode As String = "", Optional remoteServerID As Long = 0, Optional reactedUsers As String = "", Optional votedUsers As String = "")
        Dim filehtmls As String
        Dim bullet_marg As String = String.Empty 'this class for marketing message
        Dim filebullet As String = String.Empty
        Dim TXTHTML As String = String.Empty
        Dim bulletfile As String
        Dim ishtmlfiles As Boolean = False
        Dim replyMessage As String = String.Empty  'reply message appending in regular message
        Dim replyMessageImage As String = String.Empty
        Dim filerror As Boolean = False
        Dim jsonMsg As JsonMessage = Nothing
        Try
            ' Refreshes cached culture data before the hh:mm time strings below are built.
            Globalization.CultureInfo.CurrentCulture.ClearCachedData()

            If Not isDelivered.HasValue Then isDelivered = False
            If Not isServerDelivered.HasValue Then isServerDelivered = False
            If Not isApiNotify.HasValue Then isApiNotify = False

            If Not String.IsNullOrEmpty(filehtml) AndAlso (fileMode = "larger file size") Then
                filerror = True
            End If
            ' File rows over the size limit get the error bullet; the delivery and edit bullets
            ' below are chosen only when there is no such error.
            bulletfile = HtmlHelper.GetBulletImage("", If(filerror, "error", "read"))

            If Not isedit.HasValue Then isedit = False

            If filerror = False Then
                ' For sent, unread rows, the bullet reflects the furthest delivery state reached:
                ' delivered, then server-delivered, then non-delivered.
                If isunread And Type.Equals("S") Then
                    If isDelivered.GetValueOrDefault Then
                        bulletfile = HtmlHelper.GetBulletImage("", "delivered")
                    ElseIf isServerDelivered.GetValueOrDefault Then
                        bulletfile = HtmlHelper.GetBulletImage("", "server-delivered")
                    Else
                        bulletfile = HtmlHelper.GetBulletImage("", "non-delivered")
                    End If
                End If

                If isedit Then
                    ' An edit with empty text stops here before anything is appended, so
                    ' edited-away messages leave no trace in the log.
                    If String.IsNullOrEmpty(msg) Then Exit Sub
                    bulletfile = HtmlHelper.GetBulletImage("", "edit")
                    If isunread And Type.Equals("S") Then
                        If isDelivered.GetValueOrDefault Then
                            bulletfile = HtmlHelper.GetBulletImage("", "edit-delivered")
                        ElseIf isServerDelivered.GetValueOrDefault Then
                            bulletfile = HtmlHelper.GetBulletImage("", "edit-server-delivered")
                        Else
                            bulletfile = HtmlHelper.GetBulletImage("", "edit-non-delivered")
                        End If
                    End If
                    bullet_marg = " edit_bullet"
                End If
            End If

            ' A change of user id opens a new block; announcements and mail always open one.
            If Not _startChat AndAlso _prevUserId <> userID Then _startChat = True
            AddUserColor(FromName)

            If isannouncement OrElse ismail Then _startChat = True

            Dim isLastuser As Boolean = Me.IsLastUser(FromName, chattime.ToString("hh:mm tt", CultureInfo.InvariantCulture))

            ' The block header names the other party: the recipient for sent rows and the sender
            ' for received ones.
            If _startChat Then
                _startChat = False
                _prevUserId = userID

                If _clrbk = "whitebk" Then
                    _clrbk = "greybk"
                Else
                    _clrbk = "whitebk"
                End If

                Dim dsplayName As String
                If Type.Equals("S") Then dsplayName = ToName Else dsplayName = FromName

                If isannouncement Then
                    Dim apiColorCommon As String = String.Empty
                    ' Only API announcements get a color class. Example: apiColor "" becomes
                    ' "n_success", and "warn" becomes "n_warn".
                    If isApiNotify Then
                        apiColorCommon = apiColor
                        If String.IsNullOrEmpty(apiColorCommon) Then
                            apiColorCommon = "success"
                        End If
                        apiColorCommon = String.Format("n_{0}", apiColorCommon)
                    End If

                    If Type = "R" Then
                        AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogAnnouncementDisplayname(_clrbk, apiColorCommon, FromName, chattime, "R"))
                    Else
                        AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogAnnouncementDisplayname(_clrbk, apiColorCommon, mailtoname, chattime, "S"))
                    End If
                ElseIf ismail Then
                    If Type = "R" Then
                        AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogMailDisplayname(_clrbk, FromName, chattime, "", Type))
                    Else
                        ' Sent mail shows the recipients in the header, with the cc names when
                        ' they are not blank.
                        If Not ccname.Trim.Equals("") Then
                            AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogMailDisplayname(_clrbk, mailtoname, chattime, ccname, Type))
                        Else
                            AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogMailDisplayname(_clrbk, mailtoname, chattime, "", Type))
                        End If
                    End If
                Else
                    AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewlogDisplaynameHTML(_clrbk, userID, dsplayName))
                End If
            End If
            ' Failures in reply or text conversion are swallowed here, so the row is still
            ' appended with whatever was produced.
            Try
                If Not String.IsNullOrEmpty(replyMessageID) Then
                    ' Reply codes "1" and "5" move the reply HTML into the image slot; if jsonMsg
                    ' is set after the call, its Message replaces msg.
                    replyMessage = HtmlHelper.GetReplyMessage(Nothing, jsonMsg, msg, userID, "", replyMessageID, Nothing, If(_clrbk = "greybk", "white", ""), Nothing, Me, Type, fileAttachedFullPath, msgid, False, False, remoteServerID, FromName, ToName, votedUsers, _isCentralLog)
                    Select Case replyMessageID
                        Case "1", "5"
                            replyMessageImage = replyMessage
                            replyMessage = String.Empty
                    End Select
                    If jsonMsg IsNot Nothing Then msg = jsonMsg.Message
                End If

                ' Text rows are converted: API notifications get links, and other rows get
                ' ampersand, currency and emoji replacements.
                If filehtml.Equals("") Then

                    If isApiNotify.GetValueOrDefault Then
                        msg = Pathing.ConvertUrl(msg)
                        msg = Pathing.ConvertLocalPath(msg)
                        msg = Pathing.ConvertNameToLink(msg)
                    Else
                        msg = StringHelper.ReplaceAMP(msg)
                        msg = StringHelper.ReplaceCurrencySign(msg)
                        msg = Modcommon.ReplaceEmojiSymbolToImage(msg)
                    End If

                    filehtmls = msg
                    ' Text styling and PRE wrapping apply only when isVoiceCall is explicitly
                    ' False; voice call text is left as produced above.
                    If isVoiceCall IsNot Nothing AndAlso isVoiceCall = False Then
                        filehtmls = StringHelper.ReplaceToPRE(filehtmls, ApplyTextStyle(msgformat, fontSize:="10", isRTLLanguage:=ishtmlfiles), ishtmlfiles)
                        filehtmls = StringHelper.ReplaceRegisteredSign(filehtmls)
                    End If
                Else
                    ' File rows use the prepared file HTML unchanged, with the file bullet class
                    ' and a bottom separator.
                    filehtmls = filehtml
                    filebullet = " filebullet"
                    If filerror Then filebullet += " error_bullet"
                    TXTHTML = "<div class='bottom_sep'></div>"
                End If
            Catch ex As Exception

            End Try

            ' Announcement HTML is normalised (paragraph tags converted, double <BR> collapsed,
            ' <BR> before <LI> removed); API announcements without attachments use the
            ' notification layout instead.
            If isannouncement Then
                filehtmls = StringHelper.ReplaceParagraphTagInMail(filehtmls)
                filehtmls = filehtmls.Replace("<BR><BR>", "<BR>")
                filehtmls = filehtmls.Replace("<BR><LI>", "<LI>")
                If String.IsNullOrEmpty(filesattach) Then
                    If isApiNotify.GetValueOrDefault Then
                        If String.IsNullOrEmpty(apiTitle) Then apiTitle = FromName
                        AppendChatLog(String.Format("<div id='{0}'>{1}</div>", _clrbk, ApiNotification.GetNotificationMessage(apiTitle, chattime, filehtmls, apiColor, String.Format("c_{0}", msgid), False, msgid, "", "", reactedUsers, "", False)))
                    Else
                        AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogAnnouncement(_clrbk, bulletfile, msgid, filehtmls, ""))
                    End If
                Else
                    AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogAnnouncement(_clrbk, bulletfile, msgid, filehtmls, filesattach))
                End If
            ElseIf ismail Then
                ' Mail gets the same paragraph and list cleanup, without collapsing double <BR>,
                ' and is shown with its subject and attachments.
                filehtmls = StringHelper.ReplaceParagraphTagInMail(filehtmls)
                filehtmls = filehtmls.Replace("<BR><LI>", "<LI>")
                AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogMail(_clrbk, subject, bulletfile, msgid, filehtmls, filesattach))
            ElseIf isApiNotify.GetValueOrDefault Then
                If String.IsNullOrEmpty(apiTitle) Then apiTitle = FromName
                AppendChatLog(String.Format("<div id='{0}'>{1}</div>", _clrbk, ApiNotification.GetNotificationMessage(apiTitle, chattime, filehtmls, apiColor, String.Format("c_{0}", msgid), True, msgid, "", "", reactedUsers, "", False)))
            ElseIf isVoiceCall.GetValueOrDefault Then
                AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogVoice(_clrbk, filehtmls, chattime))
            Else
                Dim isStar As Boolean = False
                isStar = StarredMessagesHelper.CheckMessageExists(msgid)

                ' Gcolor(FromName) is present because AddUserColor ran for this sender earlier in
                ' the method.
                AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogMessage(_clrbk, userID, isLastuser, FromName, chattime, TXTHTML _
                    , bullet_marg, filebullet, bulletfile, msgid, filehtmls, replyMessage, replyMessageImage, isStar,
                            fileDescription, Gcolor(FromName), Type, reactedUsers, replyMessageID))
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)

        End Try
    End Sub

    ''' <summary>The chat key of a user id (the user's key, or the id on the signed-in server when the user is unknown).</summary>
    Private Shared Function ToUserKey(userID As Long) As String
        ' Example: a user whose Key is empty or who is unknown falls back to CreateJID of the id's
        ' decimal string, taking the bare form.
        Dim u = UserCollection.GetUser(userID)
        If u IsNot Nothing AndAlso Not String.IsNullOrEmpty(u.Key) Then Return u.Key
        Return Modcommon.CreateJID(CStr(userID)).Bare
    End Function

    ''' <summary>
    ''' Delegates entirely to the design helper; the calls in this class name only fileType and
    ''' errorMessage among the trailing optional arguments.
    ''' </summary>
    Public Function GetFileLogHtml(chatKey As String, createdTime As Date, filename As String, filepath As String, filemode As String, fromname As String, filehash As String, Optional isGroupFile As Boolean = False, Optional imageWidth As Long = 0, Optional imageHeight As Long = 0, Optional userID As Long = 0, Optional fileType As String = "", Optional messageID As String = "", Optional fileID As String = "", Optional parentKey As String = "", Optional errorMessage As String = "") As String
        Return Modcommon.ICHAT_DESIGN.GetViewFileLogHtml(chatKey, createdTime, filename, filepath, filemode, fromname, filehash, isGroupFile, imageWidth, imageHeight, userID, fileType, messageID, fileID, parentKey, errorMessage)
    End Function

    ''' <summary>
    ''' Always False at the start of a block. Otherwise only the name and the "hh:mm tt" string are
    ''' compared. Example: 10:05:10 AM and 10:05:50 AM from the same sender match, while 10:05 and
    ''' 10:06 do not.
    ''' </summary>
    Private Function IsLastUser(displayName As String, chatTime As String) As Boolean
        If _startChat Then Return False
        Return _prevName.Equals(displayName) AndAlso _prevDate.ToString("hh:mm tt", CultureInfo.InvariantCulture).Equals(chatTime)
    End Function

    ''' <summary>
    ''' The 1900 date is the marker ChatLogList checks to force a date header on the next row.
    ''' </summary>
    Private Sub ClearPrevData()
        _prevName = String.Empty
        _prevDate = New DateTime(1900, 1, 1)
    End Sub
#Region "IDisposable Support"

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the main buffer is released; the search buffer and other state are left as they
        ' are.
        If Not Me.disposedValue Then
            If disposing Then
                If _logs IsNot Nothing Then
                    _logs.Clear()
                    _logs = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Finalization is suppressed because all cleanup runs through Dispose(True).
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
