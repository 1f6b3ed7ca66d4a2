' Turns the comma-separated log files sent by the server into UserLog and StarredMessages objects,
' and finds those files in an extracted folder. The parsers in the main class split each line on
' commas. LineToUserLog or LineToStarredMessageLog then maps the columns, passing text through
' ReadReplaceData to undo the escaping that keeps commas, line breaks and quotes out of the raw
' columns. GetLogFiles, GetActivityLogFiles and GetStarredMessageLogFiles pick files by how their
' names start and sort them in descending name order. UserIDsToNames uses UserCollection to turn
' user IDs into display names; every method is Shared and this part of the class holds no state.
Imports System.IO
Imports OM.Common
Imports OM.Common.Modcommon
Imports OM.Packet
Imports System.Text.RegularExpressions
Imports System.Text
Imports OM.OMDB.DAL
Imports OM.OMDB.DTO
Imports OM.OMDB

Partial Public Class DownloadLogsHelper
    'Class for processing log file downloaded from the server
    Friend Enum CsvLogEnum
        CreatedTime = 0
        UserID = 1
        Type = 2
        DisplayName = 3
        MessageID = 4
        Message = 5
        IsUnread = 6
        GroupChatKey = 7
        IsGroupChat = 8
        IsFile = 9
        IsCustomMessage = 10
        MailType = 11
        MailSubject = 12
        FilesAttached = 13
        PluginID = 14
        FromServerKey = 15
        IsEdit = 16
        IsDelete = 17
        IsSecure = 18
        AutoClose = 19
        IsApiNotify = 20
        ApiColor = 21
        IsApiAlert = 22
        IsDelivered = 23
        IsGroupChatSubject = 24
        MailToUsers = 25
        MailCCUsers = 26
        IsRightsideNotify = 27
        IsVoiceCall = 28
        IsPluginFile = 29
        ReplyMessageID = 30
        IsAcknowledgementMessage = 31
        ApiTitle = 32
        FileDescription = 35
        IsHtml = 36
        MailToNames = 38
        MailCCNames = 39
        RemoteServerID = 40
        IsReactedMessage = 41
        TableName = 42
        IsVotedMessage = 43
        ToDisplayName = 44
    End Enum

    ''' <summary>Reads a date of the server's log text into result; result stays as it was when the text holds no date.</summary>
    Private Shared Sub ConvertDateTimeStringAndAssign(text As String, ByRef result As DateTime)
        Dim d As Date = ToDateTime(text)
        If d <> Date.MinValue Then result = d
    End Sub

    ''' <summary>
    ''' Parses a server timestamp and converts it with DateTime.ToLocalTime, which treats a value of
    ''' Unspecified or Utc kind as UTC. When the text holds no date, ndt keeps its default
    ''' Date.MinValue and that is what gets converted. If anything throws, the error is logged and
    ''' the function falls through to the VB default return, Date.MinValue.
    ''' </summary>
    Public Shared Function ConvertToLocalTime(ByVal dt As String) As DateTime
        Try
            Dim ndt As DateTime
            ConvertDateTimeStringAndAssign(dt, ndt)
            Return ndt.ToLocalTime
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps one split line of a message log to a UserViewLog, returned as UserLog. Columns 0 to 5
    ''' must exist; each later column is read only when lineCount is greater than its index, so
    ''' shorter lines still parse with later fields left at their defaults. A single-column line
    ''' yields Nothing. Any exception, such as from a line of 2 to 5 columns, is logged and the
    ''' partly filled object is still returned.
    ''' </summary>
    Public Shared Function LineToUserLog(ByVal aLine As String(), ByVal curUserName As String) As UserLog
        Dim ul = New UserViewLog()
        Try
            Dim userID As Long
            Dim lineCount As Int16 = aLine.Length
            ' A single column means the line held no comma at all; ParseFile skips the Nothing
            ' result.
            If lineCount = 1 Then
                Return Nothing
            End If
            With ul
                '0. created time
                .CreatedTime = ToFullDate(ConvertToLocalTime(aLine(0)))
                .CreatedDateOnly = ToShortDate(ConvertDateString(.CreatedTime))
                '1. User ID
                Long.TryParse(aLine(1), userID)
                .UserID = userID
                '2. Received or sent (R, S)
                .Type = ReadReplaceData(aLine(2))
                '3. Display name
                .FromName = ReadReplaceData(aLine(3))
                ' Fills in whichever of sender name and direction is missing. An empty name on a
                ' sent line becomes the current user; on other lines it is looked up by a positive
                ' user ID and stays empty for an unknown user. When the name is present but the
                ' type is blank, the type is inferred: a name equal to curUserName gives S, any
                ' other gives R.
                If String.IsNullOrEmpty(.FromName) Then
                    If .Type = "S" Then
                        .FromName = curUserName
                    Else
                        If userID > 0 Then
                            Dim us = UserCollection.GetUser(userID)
                            If us IsNot Nothing Then
                                .FromName = us.Name
                            End If
                        End If
                    End If
                Else
                    If String.IsNullOrEmpty(.Type) Then
                        If .FromName = curUserName Then
                            .Type = "S"
                        Else
                            .Type = "R"
                        End If
                    End If
                End If

                '4. Message ID
                .MessageID = ReadReplaceData(aLine(4))
                '5. message
                .Message = ReadReplaceData(aLine(5))
                '6. Is unread
                .IsUnread = False
                ' Column 6 is never read: every parsed entry is stored as read, delivered and
                ' server-delivered.
                .IsServerDelivered = True
                .IsDelivered = True
                ' Each optional column is guarded by a lineCount test one higher than its index.
                ' Columns 6, 10, 15, 18, 19, 22, 23, 25, 33, 34 and 37 are skipped.
                If lineCount > 6 Then
                    If lineCount > 7 Then
                        '7. Chatgroup key
                        .GroupChatKey = ReadReplaceData(aLine(7))
                        If lineCount > 8 Then
                            '8. Is groupchat
                            .IsGroupChat = CBoolean(aLine(8))
                            If lineCount > 9 Then
                                '9. Is file
                                .IsFile = CBoolean(aLine(9))
                                ' Column 10 is never read, so the next field needs at least 12
                                ' columns.
                                If lineCount > 11 Then
                                    If lineCount > 11 Then
                                        '11. Mail type (if A, it means announcement)
                                        If aLine(11) = "A" Then
                                            ' Mail type A marks an announcement. For a sent one,
                                            ' column 1 is read again as a semicolon-separated list
                                            ' of user IDs, and their names become ToName.
                                            .IsAnnouncement = True

                                            If .Type = "S" Then
                                                .ToName = UserIDsToNames(aLine(1))
                                            End If
                                        End If
                                        '12. Mail subject
                                        If lineCount > 12 Then
                                            .Subject = ReadReplaceData(aLine(12))
                                            If lineCount > 13 Then
                                                '13. files
                                                .FilesAttached = ReadReplaceData(aLine(13))
                                                '14. plugin id
                                                If lineCount > 14 Then

                                                    ' A non-empty column 14 turns a non-announcement
                                                    ' into mail. Sent mail takes its recipients from
                                                    ' column 1, received mail defaults ToName to the
                                                    ' current user, and UserID is reset to 0. Example: a
                                                    ' received line with column 14 set, column 11 not A
                                                    ' and no ToName gives IsMail True, ToName
                                                    ' curUserName and UserID 0.
                                                    If Not String.IsNullOrEmpty(ReadReplaceData(aLine(14))) Then
                                                        If Not .IsAnnouncement.GetValueOrDefault() Then
                                                            .IsMail = True
                                                            If .Type = "S" Then
                                                                .ToName = UserIDsToNames(aLine(1))
                                                            Else
                                                                If String.IsNullOrEmpty(.ToName) Then
                                                                    .ToName = curUserName
                                                                End If
                                                            End If
                                                            .UserID = 0
                                                        End If
                                                    End If

                                                    If lineCount > 15 Then
                                                        '15. from server key
                                                        If lineCount > 16 Then
                                                            '16. Is edit
                                                            .IsEdit = CBoolean(aLine(16))
                                                            ' IsEdit ends up true when either the edit flag in
                                                            ' 16 or the delete flag in 17 is 1; no separate
                                                            ' delete field is set here.
                                                            If lineCount > 17 Then
                                                                '17. Is delete
                                                                If Not .IsEdit Then
                                                                    .IsEdit = CBoolean(aLine(17))
                                                                End If

                                                                If lineCount > 20 Then
                                                                    '18. Is secure
                                                                    '19. autoclose
                                                                    '20. api notify
                                                                    .IsApiNotify = CBoolean(aLine(20))
                                                                    If lineCount > 21 Then
                                                                        '21. ApiColor
                                                                        .ApiColor = ReadReplaceData(aLine(21))
                                                                        If lineCount > 24 Then
                                                                            '22. apialert, 23. is delivered
                                                                            '24. isgroupchatsubject
                                                                            .IsGroupchatSubject = CBoolean(ReadReplaceData(aLine(24)))
                                                                            ' Column 26 holds CC user IDs; it is read only for
                                                                            ' mail and converted to names.
                                                                            If lineCount > 26 Then
                                                                                '25. mailtousers
                                                                                If .IsMail Then
                                                                                    '26. mailccusers
                                                                                    .CCname = UserIDsToNames(ReadReplaceData(aLine(26)))
                                                                                End If
                                                                                If lineCount > 27 Then
                                                                                    .IsRightsideNotify = CBoolean(ReadReplaceData(aLine(27)))
                                                                                    If lineCount > 28 Then
                                                                                        .IsVoiceCall = CBoolean(ReadReplaceData(aLine(28)))
                                                                                        If lineCount > 29 Then
                                                                                            .IsPluginFile = CBoolean(ReadReplaceData(aLine(29)))
                                                                                            If lineCount > 30 Then
                                                                                                .ReplyMessageID = ReadReplaceData(aLine(30))
                                                                                                If lineCount > 31 Then
                                                                                                    .IsAcknowledgement = CBoolean(ReadReplaceData(aLine(31)))
                                                                                                    If lineCount > 32 Then
                                                                                                        .ApiTitle = ReadReplaceData(aLine(32))
                                                                                                        If lineCount > 35 Then
                                                                                                            .FileDescription = ReadReplaceData(aLine(35))
                                                                                                            If lineCount > 36 Then
                                                                                                                .IsHtml = CBoolean(ReadReplaceData(aLine(36)))
                                                                                                                ' Columns 38 and 39 carry names directly and replace
                                                                                                                ' the names built from IDs only when non-empty, so
                                                                                                                ' an empty column keeps the earlier value.
                                                                                                                If lineCount > 38 Then
                                                                                                                    Dim toUsers As String = ReadReplaceData(aLine(38))
                                                                                                                    If Not String.IsNullOrEmpty(toUsers) Then
                                                                                                                        .ToName = toUsers
                                                                                                                    End If
                                                                                                                    If lineCount > 39 Then
                                                                                                                        toUsers = ReadReplaceData(aLine(39))
                                                                                                                        If Not String.IsNullOrEmpty(toUsers) Then
                                                                                                                            .CCname = toUsers
                                                                                                                        End If
                                                                                                                        If lineCount > 40 Then
                                                                                                                            Dim readStr As String = ReadReplaceData(aLine(40))
                                                                                                                            ' TryParse writes 0 to RemoteServerID when column 40
                                                                                                                            ' is not a number.
                                                                                                                            Long.TryParse(readStr, .RemoteServerID)
                                                                                                                            If lineCount > 41 Then
                                                                                                                                .IsReactMessage = CBoolean(ReadReplaceData(aLine(41)))
                                                                                                                                If lineCount > 42 Then
                                                                                                                                    .TableName = ReadReplaceData(aLine(42))
                                                                                                                                    If lineCount > 43 Then
                                                                                                                                        .IsVoteMessage = CBoolean(ReadReplaceData(aLine(43)))
                                                                                                                                        If lineCount > 44 Then
                                                                                                                                            ' Column 44 is the last fallback for the recipient
                                                                                                                                            ' name, used only when no earlier step set ToName.
                                                                                                                                            If String.IsNullOrEmpty(.ToName) Then
                                                                                                                                                .ToName = ReadReplaceData(aLine(44))
                                                                                                                                            End If
                                                                                                                                        End If
                                                                                                                                    End If
                                                                                                                                End If
                                                                                                                            End If
                                                                                                                        End If
                                                                                                                    End If
                                                                                                                End If
                                                                                                            End If
                                                                                                        End If
                                                                                                    End If
                                                                                                End If
                                                                                            End If
                                                                                        End If
                                                                                    End If

                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Func.LogData("AssignCSVLogDetails", ex)
        End Try
        Return ul
    End Function

    ''' <summary>
    ''' Maps a fixed 11-column starred-message line; there are no optional columns, so a shorter
    ''' line throws, is logged and yields a partly filled object rather than Nothing. Columns 1 and
    ''' 3 are assigned raw, without ReadReplaceData, both timestamps are moved to local time, and
    ''' IsOffline is always set False.
    ''' </summary>
    Private Shared Function LineToStarredMessageLog(ByVal aLine As String()) As StarredMessages
        Dim sm = New StarredMessages
        Try
            sm.MessageID = ReadReplaceData(aLine(0))
            sm.UserID = aLine(1)
            sm.GroupchatKey = ReadReplaceData(aLine(2))
            sm.Type = aLine(3)
            sm.UpdatedTime = ConvertToLocalTime(aLine(4))
            sm.CreatedTime = ConvertToLocalTime(aLine(5))
            sm.FromName = ReadReplaceData(aLine(6))
            sm.Message = ReadReplaceData(aLine(7))
            sm.IsGroupchat = CBoolean(aLine(8))
            sm.IsChatroom = CBoolean(aLine(9))
            sm.IsFile = CBoolean(aLine(10))
            sm.IsOffline = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return sm
    End Function

    ''' <summary>
    ''' Turns a semicolon-separated list of user IDs into a semicolon-separated list of names. Empty
    ''' input gives an empty string, and the literal values All Users and All Departments pass
    ''' through unchanged. Blank and unknown IDs are dropped. Example: 3;;9 with only user 3 known
    ''' gives that user's name alone.
    ''' </summary>
    Private Shared Function UserIDsToNames(ByVal userIDs As String) As String
        Dim sb As New StringBuilder
        Try
            If String.IsNullOrEmpty(userIDs) Then
                Exit Try
            End If
            If userIDs = "All Users" OrElse userIDs = "All Departments" Then
                Return userIDs
            End If
            For Each strID In userIDs.Split(";")
                If Not String.IsNullOrEmpty(strID) Then
                    Dim u = UserCollection.GetUser(strID)
                    If u IsNot Nothing Then
                        sb.AppendFormat("{0};", u.Name)
                    End If
                End If
            Next
            ' Each name was appended with a trailing semicolon, so the last one is removed.
            If sb.Length > 0 Then
                sb.Remove(sb.Length - 1, 1)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Assigns and returns the value in one expression. This lets the readers' While loops store
    ''' each ReadLine result in line and test it for Nothing in the same condition.
    ''' </summary>
    Public Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Returns top-level files whose name starts with a digit, which the caller parses as message
    ''' logs. They are sorted by name in descending order, compared as text, so a name starting 2
    ''' precedes one starting 10.
    ''' </summary>
    Public Shared Function GetLogFiles(logPath As String) As FileInfo()
        Return Directory.GetFiles(logPath, "*", SearchOption.TopDirectoryOnly).Where(Function(f) System.Text.RegularExpressions.Regex.IsMatch(Path.GetFileName(f), "^\d")).Select(Function(f) New FileInfo(f)).OrderByDescending(Function(f) f.Name).ToArray()
    End Function

    ''' <summary>
    ''' Activity log files are those whose name begins with capital X, in the same descending name
    ''' order. ParseActivityLogFile depends on that order through the file index it receives.
    ''' </summary>
    Public Shared Function GetActivityLogFiles(logPath As String) As FileInfo()
        Return Directory.GetFiles(logPath, "*", SearchOption.TopDirectoryOnly).Where(Function(f) Path.GetFileName(f).StartsWith("X")).Select(Function(f) New FileInfo(f)).OrderByDescending(Function(f) f.Name).ToArray()
    End Function

    ''' <summary>
    ''' Starred-message files are recognised by the StarredMessages name prefix and sorted the same
    ''' way.
    ''' </summary>
    Public Shared Function GetStarredMessageLogFiles(logPath As String) As FileInfo()
        Return Directory.GetFiles(logPath, "*", SearchOption.TopDirectoryOnly).Where(Function(f) Path.GetFileName(f).StartsWith("StarredMessages")).Select(Function(f) New FileInfo(f)).OrderByDescending(Function(f) f.Name).ToArray()
    End Function

    ''' <summary>
    ''' Undoes the server's escaping of one column, and turns Nothing into an empty string. The
    ''' order matters: real double quotes are stripped before &gt;DOQS&gt; becomes a quote, so
    ''' escaped quotes survive. Example: "a&gt;C&gt;b&gt;DOQS&gt;" becomes a,b" .
    ''' </summary>
    Public Shared Function ReadReplaceData(ByVal msg As String) As String
        If msg Is Nothing Then
            Return ""
        Else
            Return msg.Replace(">C>", ",").Replace(">CRLF>", vbCrLf).Replace("""", "").Replace(">DOQS>", Chr(34))
        End If
    End Function

    ''' <summary>
    ''' Only the exact text 1 is true; 0, true, a padded or quoted 1 and an empty string are all
    ''' false, and Nothing would throw.
    ''' </summary>
    Private Shared Function CBoolean(ByVal val As String) As Boolean
        Return (val.Equals("1"))
    End Function
End Class
