Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Text

Public Class ViewLog

    ''' <summary>
    ''' Accumulates the HTML fragments written by every Append method; GetLogList returns its
    ''' contents and ClearLog replaces it with an empty builder.
    ''' </summary>
    Private _logs As StringBuilder = New StringBuilder()
    ''' <summary>
    ''' _prevName holds the sender of the last rendered message, which IsLastUser compares against.
    ''' _newName holds the conversation partner of the current one-to-one block, and AppendChatLog
    ''' compares it against the next message to decide whether a new block with a header starts.
    ''' </summary>
    Private _prevName, _newName As String
    ''' <summary>
    ''' Time of the last rendered message. The year 1900 is a sentinel for "nothing rendered yet",
    ''' and the day-header checks and IsLastUser both depend on it.
    ''' </summary>
    Private _prevDate As DateTime
    ''' <summary>
    ''' When True, the next rendered message opens a new block with a header and a toggled
    ''' background, and IsLastUser returns False. Day changes, announcements and group-key changes
    ''' set it; the one-to-one and group message writers clear it.
    ''' </summary>
    Private _startChat As Boolean
    ''' <summary>
    ''' Alternates between "whitebk" and "greybk" each time a block opens. It is written as the div
    ''' id, so consecutive blocks alternate in colour, and it also picks the "white" style passed to
    ''' reply previews.
    ''' </summary>
    Private _clrbk As String = "whitebk"
    ''' <summary>
    ''' Key of the group chat last rendered, so AppendGroupChatLog writes a participant header only
    ''' when the key changes; the public Append methods reset it to empty.
    ''' </summary>
    Private _prevGroupchatKey As String
    ''' <summary>
    ''' Loaded in AppendLog and then used there and in AppendGroupChatLog to resolve user IDs to
    ''' display names and photos. AppendGroupChatLog is only called from AppendLog, so the list is
    ''' filled by then.
    ''' </summary>
    Private _aUsers() As OM.OMLSDB.DTO.User
    ''' <summary>
    ''' Root folder for stored files; when it is empty, file messages render as a name and icon
    ''' without links.
    ''' </summary>
    Private _fileLogPath As String = String.Empty
    Private _isFileLog As Boolean

    ''' <summary>
    ''' Reads the "SP" setting once. A non-empty value switches on file links and gives the root for
    ''' file and attachment paths; otherwise _isFileLog stays False.
    ''' </summary>
    Public Sub New()
        Dim objsettings = gLS.GetSettings(COMPANY_ID, "SP")
        If (objsettings IsNot Nothing) Then
            If (Not String.IsNullOrEmpty(objsettings.Value)) Then
                _isFileLog = True
                _fileLogPath = objsettings.Value
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the HTML is discarded; _clrbk, _newName and the other state carry over into the next
    ''' Append call.
    ''' </summary>
    Public Sub ClearLog()
        _logs.Clear()
        _logs = New StringBuilder()
    End Sub

    ''' <summary>
    ''' Returns the HTML accumulated since the last ClearLog; it has no declared return type, so the
    ''' string is returned as Object.
    ''' </summary>
    Public Function GetLogList()
        Return _logs.ToString
    End Function

    ''' <summary>
    ''' Renders the one-to-one history of userID between the two dates, read from CSV under the "LP"
    ''' setting's folder. At each new local day it writes a date header, then that day's group
    ''' chats, then continues with direct messages. It does nothing when "LP" is missing or ReadLog
    ''' returns Nothing, and an error in one row is logged and that row skipped.
    ''' </summary>
    Public Sub AppendLog(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal userID As Long, ByVal isFileOnly As Boolean)
        Try
            'LOG
            Dim logpath = gLS.GetSettings(COMPANY_ID, "LP")
            If logpath Is Nothing OrElse String.IsNullOrEmpty(logpath.Value) Then
                Exit Sub
            End If
            ' Example: an "LP" value of D:\logs, COMPANY_ID 1 and userID 42 give D:\logs\1\42.
            Dim userOfflineFolder = Path.Combine(logpath.Value, CStr(COMPANY_ID), CStr(userID))
            Dim csvFiles As List(Of CsvLogDetails)
            Dim uName As String = String.Empty
            _aUsers = gLS.GetUserListWithPhoto(COMPANY_ID)
            ' A userID of 0 or less leaves uName empty, which then feeds the sender-side checks in
            ' AppendChatLog.
            If userID > 0 Then
                uName = _aUsers.Where(Function(u) u.UserID = userID).Select(Function(u) u.DisplayName).FirstOrDefault()
            End If
            csvFiles = CsvLog.ReadLog(userOfflineFolder, startDate, endDate)
            If csvFiles Is Nothing Then
                Exit Sub
            End If
            ' The CSV flags are strings, and only the exact value "1" counts as set.
            If isFileOnly Then
                csvFiles = csvFiles.Where(Function(m) m.IsFile = "1").ToList()
            End If
            ' Group rows are collected once up front; in the main loop they only trigger day
            ' headers, and AppendGroupChatLog renders them day by day.
            Dim grpLogs = csvFiles.Where(Function(m) m.IsGroupChat = "1").ToList()
            _prevDate = New DateTime(1900, 1, 1)
            _prevGroupchatKey = String.Empty
            For Each m In csvFiles
                Try
                    ' CreatedTime is treated as UTC and converted to local time, so day boundaries
                    ' follow the local date, not the stored one.
                    Dim utcTime As DateTime = CDate(m.CreatedTime)
                    Dim localTime As DateTime = utcTime.ToLocalTime()
                    ' Example: a previous message at 23:50 and a current one at 00:10 the next
                    ' local day give a DateDiff of 1, so a new date header is written.
                    If _prevDate.Year = 1900 OrElse DateDiff(DateInterval.Day, _prevDate.Date, localTime.Date) <> 0 Then

                        _startChat = True
                        AppendChatLog("<div  class=""logdateorange"">" + localTime.ToString("dd/MM/yyyy") + "</div>" +
"<div class=""datebox"">" & " " & "<span class=""datefont"">" + localTime.ToString("dd") & "<br></span>" & "<span class=""monthfont"">" + localTime.ToString("MMM") & "</span>" + "</div><br><br>")
                        _prevName = String.Empty
                        ' Resetting _prevName and _prevDate stops the first message of the new day
                        ' from being merged with the last sender of the previous day.
                        _prevDate = New DateTime(1900, 1, 1)
                        ' Every group row whose local date matches this day is rendered here in
                        ' one batch, so a day's group chats appear before that day's direct
                        ' messages whatever their times.
                        Dim filteredGroups = grpLogs.Where(Function(g) System.DateTime.Compare(CDate(g.CreatedTime).ToLocalTime().Date, localTime.Date) = 0).ToList()
                        ' AppendGroupChatLog clears _startChat as soon as it renders a message.
                        ' After it, a header for the next direct message depends on the _newName
                        ' check in AppendChatLog.
                        AppendGroupChatLog(uName, filteredGroups)

                    End If
                    ' Group rows were already rendered in their day's batch, so only the
                    ' day-header step above applies to them.
                    If CBoolean(m.IsGroupChat) Then
                        Continue For
                    End If

                    Dim imgKey As String = String.Empty
                    Dim uImgKey As String = String.Empty
                    Dim fromName As String
                    Dim logToName As String
                    Dim toName As String = String.Empty
                    Dim msg As String = m.Message
                    ' API notification text has its URLs converted before newlines become <br> and
                    ' emoticons become images.
                    If CBoolean(m.IsApiNotify) Then
                        msg = StringHelper.ConvertUrl(msg)
                    End If
                    msg = StringHelper.ReplaceNewlineToBR(msg)
                    msg = Emotions.ReplaceEmotionSymbolToImage(msg)
                    ' Example: a UserID of "3;7" yields the display names of users 3 and 7 joined
                    ' with "; ", in _aUsers order; IDs with no matching user are dropped.
                    If m.UserID.Contains(";") Then
                        Dim uids() As String = m.UserID.Split(";"c)
                        toName = String.Join("; ", (From u In _aUsers
                                                    Where uids.Contains(CStr(u.UserID))
                                                    Select u.DisplayName).ToArray())
                    Else
                        ' A single UserID is parsed with CDbl; a non-numeric value throws, and the
                        ' per-row catch skips the row.
                        Dim idTo = _aUsers.Where(Function(u) u.UserID = CDbl(m.UserID)).Select(Function(u) u.DisplayName).FirstOrDefault()
                        toName = idTo
                    End If
                    ' Falls back to the DisplayName stored in the CSV when no user in _aUsers
                    ' matched.
                    If String.IsNullOrEmpty(toName) Then
                        toName = m.DisplayName
                    End If
                    If toName Is Nothing Then
                        toName = String.Empty
                    End If
                    If CBoolean(m.IsEdit) Then
                        msg = String.Format("@Edited: {0}", msg)
                    End If
                    ' This check runs after the edit check, so a deleted message shows "@Deleted"
                    ' even if it was also edited.
                    If CBoolean(m.IsDelete) Then
                        msg = String.Format("@Deleted")
                    End If

                    Dim userLogID As Long
                    ' Type "S" makes the viewed user the sender and the resolved name the
                    ' recipient. Any other type swaps the two sides, and the row's UserID is then
                    ' parsed as one Long, which picks the file folder.
                    If m.Type.Equals("S") Then
                        fromName = uName
                        logToName = toName
                        userLogID = userID
                    Else
                        fromName = toName
                        logToName = uName
                        userLogID = CLng(m.UserID)

                    End If

                    ' The photo is looked up only for a single recipient. With "3;7" where only
                    ' user 3 exists, toName has no ";" and user 3's photo is used.
                    If Not toName.Contains(";") Then
                        Dim id As Long
                        If m.UserID.Contains(";") Then
                            id = CLng(m.UserID.Split(";"c)(0))
                        Else
                            id = CLng(m.UserID)
                        End If
                        Dim photo = (From u In _aUsers
                                     Where u.UserID = id
                                     Select u.UserPhoto).FirstOrDefault()
                        If photo IsNot Nothing Then
                            uImgKey = photo.PhotoKey
                        End If
                    End If
                    ' File rows are rebuilt from the raw m.Message, so the "@Edited:" prefix and
                    ' emoticon processing do not apply to them; deleted file rows keep "@Deleted".
                    If CBoolean(m.IsFile) AndAlso Not CBoolean(m.IsDelete) Then
                        msg = GetFileLogHtml(CStr(userLogID), localTime, m.MessageID, m.Message)
                    End If
                    AppendChatLog(localTime, uName, fromName, logToName, msg, uImgKey,
                                      CBoolean(m.IsCustomMessage), m.MailType,
                                      m.FilesAttached, CBoolean(m.IsSecure), CBoolean(m.IsApiNotify), m.ApiColor, m.MailSubject,
                                      CBoolean(m.IsVoiceCall), m.MessageID, CStr(userID), m.UserID, m.ReplyMessageID
                                     )

                    ' Recording the sender and time lets IsLastUser collapse the next message from
                    ' the same sender in the same minute, and drives the day comparison above.
                    _prevName = fromName
                    _prevDate = localTime

                Catch ex As Exception
                    Func.AppendFile("AppendLog-For", ex)
                End Try

            Next

            ' Makes the first message of the next Append call open a fresh block.
            _startChat = True
        Catch ex As Exception
            Func.AppendFile("AppendLog", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Appends pre-built HTML as is; every other writer in this class goes through this overload.
    ''' </summary>
    Private Sub AppendChatLog(msg As String)
        _logs.Append(msg)
    End Sub

    ''' <summary>
    ''' Renders one one-to-one message. It first decides whether to open a new block, writing a
    ''' header with the partner's photo and name or an announcement/mail banner. It then writes the
    ''' body as an announcement or mail, a secure message, an API notification, a voice call or an
    ''' ordinary message.
    ''' </summary>
    Private Sub AppendChatLog(chattime As DateTime, currentDisplayname As String, fromName As String, toName As String, msg As String, photoKey As String,
                              isAnnouncement As Boolean, mailType As String, attachedFiles As String, isSecure As Boolean,
                              isApiNotify As Nullable(Of Boolean), apiColor As String, mailsubject As String, isVoiceCall As Nullable(Of Boolean),
                              messageID As String, fromID As String, uID As String, Optional ByVal replyMessageID As String = "")

        Dim uName As String
        Dim tempLogs As String = String.Empty
        ' ownMsg is true when the sender's name equals the viewed user's name; uName below is then
        ' the other side of the conversation.
        Dim ownMsg As Boolean = currentDisplayname.Equals(fromName)
        Dim isMsgRtl As Boolean = OM.OMCommon.Func.IsRTL(msg)
        Dim jsonMsg As JsonMessage = Nothing
        Dim replyMessagedContent = String.Empty
        Try
            Dim BulletImage As String = HtmlHelper.GetBulletImage("", "read")
            If currentDisplayname.Equals(fromName) Then
                uName = toName
            Else
                uName = fromName
            End If

            ' A new block starts when the conversation partner changes. Example: _newName "Bob"
            ' and a message with "Carol" opens a new block even without a day change.
            If Not _startChat AndAlso _newName <> currentDisplayname And _newName <> uName Then
                _startChat = True
            End If

            ' Every announcement or mail gets its own block and banner.
            If isAnnouncement Then
                _startChat = True
            End If

            ' Evaluated before _startChat is cleared, so the first message of a new block always
            ' shows its nickname line.
            Dim lastUser As Boolean = IsLastUser(fromName, chattime.ToString("hh:mm tt"))
            If _startChat Then
                _startChat = False
                _newName = uName

                If _clrbk = "whitebk" Then
                    _clrbk = "greybk"
                Else
                    _clrbk = "whitebk"
                End If

                If isAnnouncement Then
                    ' Clearing _newName makes the next ordinary message after an announcement
                    ' compare unequal and open its own block.
                    _newName = String.Empty
                    Dim announcement As String
                    ' mailType "A" gives an announcement banner with its icon; any other value is
                    ' rendered as mail.
                    If mailType.Equals("A") Then
                        If ownMsg Then
                            announcement = "Announcement To: " + toName
                        Else
                            announcement = "Announcement From: " + fromName
                        End If
                        AppendChatLog("<div id=" & """" & _clrbk & """>" & "<div  class=" & """" & "logfromname" & """" & ">" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.announcement, "ac1.png", "", "bottom") & "   " + announcement + "</div></div><br>")
                    Else
                        If ownMsg Then
                            announcement = "Mail To: " + toName
                        Else
                            announcement = "Mail From: " + fromName
                        End If
                        AppendChatLog("<div id=" & """" & _clrbk & """>" & "<div  class=" & """" & "logfromname" & """" & ">" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.emaill, "ac3.png", "", "bottom") & "   " + announcement + "</div></div><br>")
                    End If
                Else
                    AppendChatLog("<div id=" & """" & _clrbk & """>" & "<div  class=""logfromname " & """" & ">" & HtmlHelper.GetUserImage(photoKey, "middle") & "   " + uName + "</div></div><br>")
                End If
            End If

            ' When the message replies to another, GetReplyMessage builds the quoted preview; if
            ' it hands back jsonMsg, that object's Message replaces the raw text.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                replyMessagedContent = HtmlHelper.GetReplyMessage(jsonMsg, msg, CLng(fromID), "", replyMessageID, Nothing, IIf(_clrbk = "greybk", "white", ""))
                If Not jsonMsg Is Nothing Then
                    msg = jsonMsg.Message
                End If
            End If

            If isAnnouncement Then
                Dim tempHtml As String = String.Empty
                Dim tempFileHtml As String = String.Empty

                If Not String.IsNullOrEmpty(mailsubject) Then
                    tempHtml = "<div id=" & """" & _clrbk & """" & " class=" & """" & "msg_body" & """" & ">" & " Subject : " & mailsubject & "</div>"
                End If
                If Not String.IsNullOrEmpty(attachedFiles) Then
                    Dim sb As New StringBuilder()
                    ' Attachments of the viewed user's own messages live under fromID, the viewed
                    ' user's ID; others live under the row's UserID.
                    Dim fileUserID As String = IIf(ownMsg, fromID, uID)
                    For Each attachment In attachedFiles.Split(";"c)
                        If Not String.IsNullOrEmpty(attachment) Then
                            ' The path is the "SP" root, then company, then the message month as
                            ' yyyyMM, then the user, then the file; messageID "m1" and attachment
                            ' "a.pdf" give the file name m1_a.pdf.
                            Dim annFilePath As String = Path.Combine(_fileLogPath, CStr(COMPANY_ID), chattime.ToString("yyyyMM"), fileUserID, $"{messageID}_{attachment}")
                            If File.Exists(annFilePath) Then
                                annFilePath = New Uri(annFilePath).AbsoluteUri
                                ' Attachments found on disk become clickable file URIs opened
                                ' through window.external.OpenURL; missing ones are listed as
                                ' plain names.
                                sb.AppendFormat("<span class='file_link' onclick=""window.external.OpenURL('{1}')"" >{0}</span>; ", attachment, annFilePath)
                            Else
                                sb.Append(attachment).Append("; ")
                            End If
                        End If
                    Next
                    ' Drops the trailing "; ", so "a; b; " becomes "a; b".
                    If sb.Length > 0 Then
                        sb.Remove(sb.Length - 2, 2)
                        attachedFiles = sb.ToString()
                    End If
                    tempFileHtml = "<div id=" & """" & _clrbk & """" & " class=" & """" & "msg_body" & """" & ">" & " Files Attached : " & attachedFiles & "</div>"
                End If
                ' API notifications are rendered through ApiNotification alone, so the subject and
                ' attachment HTML built above are not written for them.
                If isApiNotify = True Then
                    tempLogs = tempLogs & ApiNotification.GetNotificationMessage(fromName, chattime, msg, apiColor, "", True)
                    fromName = String.Empty
                    AppendChatLog(tempLogs)
                Else
                    AppendChatLog(tempHtml + tempFileHtml +
                                   "<div id=" & """" & _clrbk & """" & ">" & " <span class=""bullet"">" & BulletImage &
                                                        "</span>" & "<span " & " class=""msg_body""" & ">" & msg & "</span>" & "<div class=""msg_time"">" & chattime.ToString("hh:mm tt") & "</div>" &
                                                        "<br />" & "<br />" & "<br>" & "</div>")
                End If
            Else
                ' Secure messages are wrapped in dashes and keep the nickname line unless the same
                ' sender wrote in the same minute.
                If isSecure Then
                    AppendChatLog("<div id=""" & _clrbk & """>" & IIf(lastUser = True, "", "<span class=""nickname"" >" & fromName & " Says: </span>" & "<div class=""msg_time"">" & chattime.ToString("hh:mm tt") & "</div>" & "<br />"))
                    msg = "-----" & msg & "-----"
                    AppendChatLog("<div class=""msg_leftgc"">" & msg & "</div>" &
                                  "<br />" & "</div>")
                Else
                    If isApiNotify = True Then
                        tempLogs = tempLogs & ApiNotification.GetNotificationMessage(fromName, chattime, msg, apiColor, "", True)
                        fromName = String.Empty
                        AppendChatLog(tempLogs)
                    Else
                        ' isVoiceCall is nullable; Nothing is treated as False in this If.
                        If isVoiceCall Then
                            AppendChatLog("<div class=" & """" & "msg_alertstatus_main" & """" & ">" & "<div class='radius_box'>" + GetCallImage(msg) + "<span class=""msg_alertstatus"">" & msg & "</span>" & "</div>" + "<div id=""newmsg""  class=""msg_time"">" & chattime.ToShortTimeString & "</div>" & "</div>")
                        Else
                            ' The body div gets the id c_ plus the messageID and dir='rtl' when
                            ' the text is right-to-left; any reply preview is placed before the
                            ' message text.
                            AppendChatLog("<div id=""" & _clrbk & """>" & IIf(lastUser = True, "", "<span class=""nickname"">" & fromName & " Says: </span>" & "<div class=""msg_time"">" & chattime.ToString("hh:mm tt") & "</div>" & "<br />") &
                                          "<div  class=""bullet"">" & BulletImage &
                                          "</div>" & "<div  class=""msg_body"" id='c_" & messageID & "' " & IIf(isMsgRtl, "dir='rtl'", "") & ">" & replyMessagedContent & msg & "</div>" & "<br />" & "</div>")
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            Func.AppendFile("AppendChatLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders a chat room's history from CSV under the "LP" folder, or OFFLINE_PATH if it is
    ''' unset, then company and room key. It can filter to one sender's exact display name and to
    ''' file rows. Each local day gets a header, and the first day is followed by a banner with the
    ''' room name and its members.
    ''' </summary>
    Public Sub AppendChatRoomLog(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal roomKey As String, roomName As String, ByVal userDisplayName As String, ByVal isFileOnly As Boolean)
        Try
            Dim logpath = gLS.GetSettings(COMPANY_ID, "LP")
            Dim strofflinepath As String
            ' Unlike AppendLog, a missing "LP" setting falls back to OFFLINE_PATH instead of
            ' ending the call.
            If logpath Is Nothing OrElse String.IsNullOrEmpty(logpath.Value) Then
                strofflinepath = OFFLINE_PATH
            Else
                strofflinepath = logpath.Value
            End If
            Dim roomOfflineFolder = Path.Combine(strofflinepath, CStr(COMPANY_ID), roomKey)
            Dim csvFiles As List(Of CsvLogDetails)
            csvFiles = CsvLog.ReadLog(roomOfflineFolder, startDate, endDate)
            If csvFiles Is Nothing Then
                Exit Sub
            End If
            'LOG
            If Not String.IsNullOrEmpty(userDisplayName.Trim) Then
                csvFiles = csvFiles.Where(Function(u) u.DisplayName = userDisplayName).ToList()
            End If
            If isFileOnly Then
                csvFiles = csvFiles.Where(Function(m) m.IsFile = "1").ToList()
            End If
            Dim userChatRoom As List(Of OM.OMLSDB.DTO.ChatRoomUser) = gLS.GetChatRoomUserWithDisplayname(roomKey)
            ' Member display names are joined with ", " for the room banner.
            Dim uName = String.Join(", ", (From u In userChatRoom
                                           Select roomUserName = u.UserDisplayName).ToArray())
            _prevName = String.Empty
            _prevDate = New DateTime(1900, 1, 1)
            _prevGroupchatKey = String.Empty
            ' This loop has no per-row Try, so one bad row ends the room rendering through the
            ' outer catch; HTML already appended stays in _logs.
            For Each m In csvFiles
                Dim utcTime As DateTime = CDate(m.CreatedTime)
                Dim localTime As DateTime = utcTime.ToLocalTime()
                If _prevDate.Year = 1900 OrElse DateDiff(DateInterval.Day, _prevDate.Date, localTime.Date) <> 0 Then
                    _startChat = True
                    AppendChatLog("<div  class=""logdateorange"">" + localTime.ToString("dd/MM/yyyy") + "</div>" +
"<div class=""datebox"">" & " " & "<span class=""datefont"">" + localTime.ToString("dd") & "<br></span>" & "<span class=""monthfont"">" + localTime.ToString("MMM") & "</span>" + "</div><br><br>")
                    ' Toggled on each day header so each day's block alternates background.
                    If _clrbk = "whitebk" Then
                        _clrbk = "greybk"
                    Else
                        _clrbk = "whitebk"
                    End If
                    ' _prevDate is still the sentinel only for the first row, because the private
                    ' overload updates it afterwards, so the banner appears once. Example: "Team"
                    ' with members "A, B" gives "Team:  A, B".
                    If _prevDate.Year = 1900 Then
                        If Not String.IsNullOrEmpty(roomName) Then
                            roomName = roomName + ":  "
                        End If
                        AppendChatLog("<div id=" & """" & _clrbk & """>" & "<div  class=" & """" & "logfromName" & """" & ">" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.hash_dark_20, "hash_dark_20.png", "", "middle") & "   " + roomName + uName + "</div></div><br>")
                    End If
                End If
                ' Room files are looked up under the room key instead of a user ID.
                If CBoolean(m.IsFile) Then
                    m.Message = GetFileLogHtml(roomKey, localTime, m.MessageID, m.Message)
                End If
                AppendChatRoomLog(localTime, m.DisplayName, m.Message, m.MessageID, m.ReplyMessageID)

            Next
        Catch ex As Exception
            Func.AppendFile("AppendChatRoomLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders one room message. It writes no block header of its own and shows the sender name and
    ''' time unless the same sender wrote in the same minute.
    ''' </summary>
    Private Sub AppendChatRoomLog(chatTime As DateTime, ByVal FromName As String, ByVal msg As String, ByVal messageID As String, Optional ByVal replyMessageID As String = "")
        Dim BImage As String
        Dim GUserName As String = ""
        Dim LastUser As Boolean
        Dim isMsgRtl As Boolean
        Dim jsonMsg As JsonMessage = Nothing

        Try
            Dim BulletImage As String = HtmlHelper.GetBulletImage("", "read")
            ' In the room path nothing clears _startChat after a day header sets it, so IsLastUser
            ' returns False here and each message gets its nickname line.
            LastUser = IsLastUser(FromName, chatTime.ToString("hh:mm tt"))
            isMsgRtl = OM.OMCommon.Func.IsRTL(msg)

            Dim replyMessagedContent As String = String.Empty
            If Not String.IsNullOrEmpty(replyMessageID) Then
                ' Room replies pass 0 as the user ID to GetReplyMessage.
                replyMessagedContent = HtmlHelper.GetReplyMessage(jsonMsg, msg, 0, "", replyMessageID, Nothing, IIf(_clrbk = "greybk", "white", ""))
                If Not jsonMsg Is Nothing Then
                    msg = jsonMsg.Message
                End If
            End If
            ' Newlines become <br> before emoticons become images; BImage holds the final body
            ' HTML.
            msg = StringHelper.ReplaceNewlineToBR(msg)
            BImage = Emotions.ReplaceEmotionSymbolToImage(msg)

            AppendChatLog("<div id=""" & _clrbk & """>" & IIf(LastUser = True, "", "<span class=""nickname"" >" & FromName & " Says: </span>" & "<div class=""msg_time"">" & chatTime.ToString("hh:mm tt") & "</div>" & "<br />") & "<div  class=""bullet" & GUserName & """" & ">" & BulletImage &
                                                       "</div>" & "<div id='c_" & messageID & "' class=" & """" & "msg_body" & """ " & IIf(isMsgRtl, "dir='rtl'", "") & ">" & replyMessagedContent & BImage & "</div>" & "<br />" & "</div>")
            ' Recording the sender and time drives the day-header check in the public
            ' AppendChatRoomLog.
            _prevName = FromName
            _prevDate = chatTime
        Catch ex As Exception
            Func.AppendFile("AppendChatRoomLog2", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Renders one day's group messages. A change of GroupChatKey opens a block headed by the
    ''' participant list, the group's icon and its subject text. Subject rows only supply that
    ''' header and are not rendered as messages.
    ''' </summary>
    Private Sub AppendGroupChatLog(currentDisplayname As String, gChatMessages As List(Of CsvLogDetails))
        Try
            Dim uName As String
            Dim gUName As String = String.Empty

            Dim subjectUsers As String = String.Empty
            Dim subjectHtml As String = String.Empty
            Dim iamgefilename As String = String.Empty

            ' Forcing a new block and clearing the sender state keeps the first group message
            ' apart from whatever was rendered before it.
            _startChat = True
            _prevName = String.Empty
            _prevDate = New DateTime(1900, 1, 1)

            For Each m In gChatMessages
                ' Missing flags are given a False value before they are used.
                If m.IsGroupChatSubject Is Nothing Then
                    m.IsGroupChatSubject = False
                End If
                If m.IsRightsideNotify Is Nothing Then
                    m.IsRightsideNotify = False
                End If
                Dim utcTime As DateTime = CDate(m.CreatedTime)
                Dim localTime As DateTime = utcTime.ToLocalTime()
                ' A header is written on each key switch, so interleaved rows with keys A, B, A
                ' produce three headers.
                If Not _prevGroupchatKey.Equals(m.GroupChatKey) Then
                    _startChat = True
                    gUName = String.Empty
                    subjectHtml = String.Empty
                    iamgefilename = String.Empty

                    ' subjects holds the distinct UserIDs of this group's "R" rows; users holds
                    ' the distinct display names of "R" rows whose UserID is "0".
                    Dim subjects = gChatMessages.Where(Function(m1) m1.GroupChatKey = m.GroupChatKey And m1.Type = "R").[Select](Function(m2) m2.UserID).Distinct().ToArray()
                    Dim users = gChatMessages.Where(Function(m1) m1.GroupChatKey = m.GroupChatKey And m1.Type = "R" And m1.UserID = "0").[Select](Function(m2) m2.DisplayName).Distinct().ToArray()

                    ' Example: current user "Ann", matched users "Bob, Cy" and UserID-0 name "Dee"
                    ' give "Ann, Bob, Cy, Dee"; matched names follow _aUsers order.
                    gUName = String.Join(", ", (From u In _aUsers
                                                Where subjects.Contains(CStr(u.UserID))
                                                Select u.DisplayName).ToArray())
                    If Not String.IsNullOrEmpty(gUName) Then
                        gUName = $"{currentDisplayname}, {gUName}"
                    Else
                        gUName = currentDisplayname
                    End If
                    If Not users Is Nothing AndAlso users.Length > 0 Then
                        subjectUsers = String.Join(", ", users)
                        If Not String.IsNullOrEmpty(subjectUsers) Then
                            gUName = $"{gUName}, {subjectUsers}"
                        End If
                    End If

                    ' The first subject row for the key supplies the icon file name from its
                    ' PluginID and the subject text, with newlines converted.
                    Dim subjectLog As CsvLogDetails = gChatMessages.FirstOrDefault(Function(g) g.GroupChatKey = m.GroupChatKey And CBoolean(g.IsGroupChatSubject))
                    If subjectLog IsNot Nothing Then
                        iamgefilename = $"{subjectLog.PluginID}.png"
                        If Not String.IsNullOrEmpty(subjectLog.Message) Then
                            subjectHtml = $"<div id='subject'>{subjectLog.Message}</div>"
                            subjectHtml = StringHelper.ReplaceNewlineToBROnly(subjectHtml)
                        End If
                    End If
                End If
                ' Subject rows do not update _prevGroupchatKey, _prevName or _prevDate.
                If Not CBoolean(m.IsGroupChatSubject) Then
                    ' "S" rows are attributed to the current user; others are resolved from
                    ' _aUsers, falling back to the CSV DisplayName.
                    If m.Type.Equals("S") Then
                        uName = currentDisplayname
                    Else
                        uName = (From u In _aUsers
                                                 Where u.UserID = CDbl(m.UserID)
                                                 Select u.DisplayName).FirstOrDefault()
                        If String.IsNullOrEmpty(uName) Then
                            uName = m.DisplayName
                        End If
                    End If
                    ' Group files are looked up under the group key.
                    If CBoolean(m.IsFile) Then
                        m.Message = GetFileLogHtml(m.GroupChatKey, localTime, m.MessageID, m.Message)
                    End If
                    AppendGroupChatLog(localTime, uName, m.Message, gUName, subjectHtml, iamgefilename, CBoolean(m.IsRightsideNotify), CBoolean(m.IsVoiceCall), CBoolean(m.IsPluginFile), m.MessageID, m.ReplyMessageID)
                    _prevGroupchatKey = m.GroupChatKey
                    _prevName = uName
                    _prevDate = localTime
                End If
            Next
        Catch ex As Exception
            Func.AppendFile("AppendGroupChatLog", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Renders one group message. When _startChat is set it first writes the participant header and
    ''' subject. The body is then written as a plugin file, a right-side notice, a voice call or an
    ''' ordinary message.
    ''' </summary>
    Private Sub AppendGroupChatLog(chatTime As DateTime, ByVal FromName As String, ByVal msg As String, ByVal gUsers As String, Optional ByVal subject As String = "", Optional ByVal filename As String = "", Optional ByVal isRightsideNotify As Boolean = False, Optional isVoiceCall As Boolean = False, Optional isPluginFile As Boolean = False, Optional ByVal messageID As String = "", Optional ByVal replyMessageID As String = "")
        Dim BImage As String
        Dim GUserName As String = ""
        Dim LastUser As Boolean
        Dim isMsgRtl As Boolean
        Dim jsonMsg As JsonMessage = Nothing
        Try
            Dim bulletImg = HtmlHelper.GetBulletImage("", "read")
            LastUser = IsLastUser(FromName, chatTime.ToString("hh:mm tt"))
            isMsgRtl = OM.OMCommon.Func.IsRTL(msg)
            Dim replyMessagedContent As String = String.Empty
            If _startChat Then
                _startChat = False
                If _clrbk = "whitebk" Then
                    _clrbk = "greybk"
                Else
                    _clrbk = "whitebk"
                End If

                ' Starts with the default group icon and switches to the named icon in TEMP_PATH
                ' only if that file exists, sized by GetAvgSize from a 24x24 start.
                Dim gImage As String = HtmlHelper.EmbedImageToHtmlImage(My.Resources.GC1, "gc1.png", "", "middle")
                If Not String.IsNullOrEmpty(filename) Then
                    Dim fNameFullPath As String = Path.Combine(TEMP_PATH, filename)


                    If File.Exists(fNameFullPath) Then
                        Dim iHeight As Short = 24, iWidth As Short = 24
                        ImageHandler.GetAvgSize(fNameFullPath, iWidth, iHeight)
                        gImage = HtmlHelper.EmbedImageToHtmlImage(fNameFullPath, "", "middle", iWidth, iHeight)
                    End If

                End If


                AppendChatLog("<div id=""" & _clrbk & """>" & "<div  class=" & """" & "logfromName" & """" & ">" & gImage & "   " + gUsers + "</div></div><br>")

                ' The subject HTML follows the header once per block.
                If Not String.IsNullOrEmpty(subject) Then
                    AppendChatLog(subject)
                End If
            End If

            If Not String.IsNullOrEmpty(replyMessageID) Then
                replyMessagedContent = HtmlHelper.GetReplyMessage(jsonMsg, msg, 0, "", replyMessageID, Nothing, IIf(_clrbk = "greybk", "white", ""))
                If Not jsonMsg Is Nothing Then
                    msg = jsonMsg.Message
                End If
            End If

            ' Plugin file messages are rendered by GetPluginFileHTML and skip newline and emoticon
            ' processing.
            If isPluginFile Then
                BImage = HtmlHelper.GetPluginFileHTML(msg)
            Else
                msg = StringHelper.ReplaceNewlineToBR(msg)
                BImage = Emotions.ReplaceEmotionSymbolToImage(msg)
            End If

            ' Right-side notices are written between separators without a sender line or time.
            If isRightsideNotify Then
                AppendChatLog("<div class='sep'></div>" & "<div id=""" & _clrbk & """ class=" & """" & "msg_leftgc" & """" & " >" & BImage & "</div><div class='sep'></div>")
            Else
                ' The call icon depends on whether the text contains "duration".
                If isVoiceCall Then
                    AppendChatLog("<div id=""" & _clrbk & """ class=" & """" & "msg_alertstatus_main" & """" & ">" & "<div class='radius_box'>" + GetCallImage(BImage) + "<span class=""msg_alertstatus"">" & BImage & "</span>" & "</div>" + "<div id=""newmsg""  class=""msg_time"">" & chatTime.ToShortTimeString & "</div>" & "</div>")
                Else
                    AppendChatLog("<div id=""" & _clrbk & """>" & IIf(LastUser = True, "", "<span class=""nickname"" >" & FromName & " Says: </span>" & "<div class=""msg_time"">" & chatTime.ToString("hh:mm tt") & "</div>" & "<br />") & "<div  class=""bullet" & GUserName & """" & ">" & bulletImg &
                                                               "</div>" & "<div id='c_" & messageID & "' class=""msg_body"" " & IIf(isMsgRtl, "dir='rtl'", "") & ">" & replyMessagedContent & BImage & "</div>" & "<br />" & "</div>")
                End If
            End If

        Catch ex As Exception
            Func.AppendFile("AppendGroupChatLog2", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the HTML for a file message: an icon or thumbnail plus the file name. Both become
    ''' clickable when the file exists at the "SP" root, then company, then yyyyMM, then key, then
    ''' fileKey_filename. On an exception it returns just the encoded file name.
    ''' </summary>
    Private Function GetFileLogHtml(ByVal key As String, ByVal fileDate As DateTime, ByVal fileKey As String, ByVal filename As String) As String
        Dim strBuilder As New StringBuilder
        Dim fpath As String
        Dim imgUrl As String = String.Empty
        Dim linkUrl As String = String.Empty
        Dim isUrlRelative As Boolean = False
        Dim isImage As Boolean = False
        Dim img_ext As String = String.Empty
        Dim iHeight As Integer = 200
        Dim iWidth As Integer = 200
        Try
            ' The incoming value is reduced to a file name by StringHelper before it is used in
            ' the path and the label.
            filename = StringHelper.FileName(filename)

            'Bullet icon
            fpath = ImageHandler.GetExtensionImgString(filename)
            Path.GetFileName(fpath)

            If _isFileLog Then
                'C:\lsp_data\1\1\b91e82fe9a61af7fab0d82ec09303e8d_1.jpg
                imgUrl = Path.Combine(_fileLogPath, CStr(COMPANY_ID), fileDate.ToString("yyyyMM"), key, $"{fileKey}_{filename}")
                linkUrl = imgUrl
                ' Only an existing file gets a file URI link and, for image extensions, a
                ' thumbnail whose size GetAvgSize adjusts from the 200x200 start.
                If File.Exists(imgUrl) Then
                    linkUrl = New Uri(imgUrl).AbsoluteUri
                    isUrlRelative = True
                    isImage = ImageHandler.IsValidImageExtension(filename)
                    If isImage Then
                        ImageHandler.GetAvgSize(imgUrl, iWidth, iHeight)
                    End If
                End If
            End If

            '-----------To Handle single quote in file name -----------------
            If (imgUrl.Contains("'") OrElse imgUrl.Contains("%E2%80%99") OrElse imgUrl.Contains("’")) Then
                imgUrl = imgUrl.Replace("'", "&#39;")
                imgUrl = imgUrl.Replace("’", "&#8217;")
                imgUrl = imgUrl.Replace("%E2%80%99", "&#8217;")
            End If
            ' Turning ' into %27 keeps the link from ending the single-quoted OpenURL argument; it
            ' is then HTML-encoded for the attribute.
            linkUrl = System.Net.WebUtility.HtmlEncode(linkUrl.Replace("'", "%27"))
            Dim safeName As String = System.Net.WebUtility.HtmlEncode(filename)

            With strBuilder
                .Append("<div class='single_inline'>").Append(vbCrLf)
                ' Images show a clickable thumbnail, other existing files a clickable icon, and
                ' missing files a plain icon with the name as alt text.
                If isImage Then
                    .Append("<div class='small_file' style='display:inline;'><img src='" & imgUrl & "' onclick=""window.external.OpenURL('" & linkUrl & "')"" width='" & iWidth & "' height='" & iHeight & "' />").Append("</div>")
                ElseIf isUrlRelative Then
                    .Append("<div class='file_format'><img style='cursor: pointer;' src=" & """" & fpath & """" & " onclick=""window.external.OpenURL('" & linkUrl & "')""  /></div>")
                Else
                    .Append("<div class='file_format'><img src=" & """" & fpath & """" & " alt=""" & safeName & """" & " /></div>")
                End If
                .Append("<div class='filename s_file_block_size'>")
                ' Only existing files get a clickable name; otherwise the encoded name is written
                ' as plain text.
                If isUrlRelative Then
                    .Append("<span class='file_link' onclick=""window.external.OpenURL('" & linkUrl & "')""  >" & safeName & "</span>").Append(vbCrLf)
                Else
                    .Append(safeName).Append(vbCrLf)
                End If

                .Append("</div>").Append(vbCrLf)

                .Append("</div>")
            End With
            Return strBuilder.ToString
        Catch ex As Exception
            Func.AppendFile("GetFileLogHtml", ex)
            Return System.Net.WebUtility.HtmlEncode(filename)
        End Try
    End Function

    ''' <summary>
    ''' True when not at the start of a block, the sender matches the previous message's sender and
    ''' both times format to the same "hh:mm tt". Example: Bob at 10:05 AM twice gives True, which
    ''' hides the second nickname line.
    ''' </summary>
    Private Function IsLastUser(displayName As String, chatTime As String) As Boolean
        If _startChat Then
            Return False
        Else
            Return _prevName.Equals(displayName) AndAlso _prevDate.ToString("hh:mm tt").Equals(chatTime)
        End If
    End Function

    ''' <summary>
    ''' content is late-bound; text containing "duration" gets the 16x16 normal-call icon, and
    ''' anything else gets the missed-call icon.
    ''' </summary>
    Private Function GetCallImage(ByVal content) As String
        Try
            If (content.Contains("duration")) Then
                Return "<img src='" & HtmlHelper.GetNormalCallImage() & "' height='16' width='16' />"
            Else
                Return "<img src='" & HtmlHelper.GetMissedCallImage() & "' />"
            End If
        Catch ex As Exception
            Func.AppendFile("GetCallImage", ex)
        End Try
    End Function
    ''' <summary>
    ''' Only the exact string "1" is True; Nothing, empty, "0" or "true" are all False.
    ''' </summary>
    Private Function CBoolean(val As String) As Boolean
        If String.IsNullOrEmpty(val) Then
            Return False
        Else
            Return val.Equals("1")
        End If
    End Function

End Class
