' Handles the request/response exchange for downloading a file that was shared in chat, plus
' helpers for presence, spell check and group-chat joins. A requester sends a download request
' with a hash, file name and date. ProcessDownloadFileRequest uses those to find the log entry in
' the dated log table and resolve a file on disk. If it finds one it starts an
' OM.File.FileTransfer back to the requester; otherwise SendDownloadFileResponse returns a status
' text that ProcessDownloadFileResponse writes into the chat page or the log viewer.
' AppendFileHtml renders and logs a file the current user sent, and ProcessTempGroupChat queues
' invitations and sends join presence for each group key it is given.
Imports OM
Imports OM.Packet
Imports OM.Common
Imports System.Globalization

Partial Friend NotInheritable Class Actions

    ''' <summary>
    ''' DownloadFileRequestPacket
    ''' </summary>
    Public Shared Sub SendDownloadFileRequest(ByVal from As OM.Packet.Jid, ByVal [to] As OM.Packet.Jid, createdTime As Date, ByVal hash As String, fileName As String,
                                              Optional chatroomKey As String = "", Optional sessionID As String = "", Optional messageID As String = "",
                                              Optional ByVal fileID As String = "", Optional ByVal parentKey As String = "", Optional isRemoteServer As Boolean = False, Optional sourceFrom As String = "")
        ' The request travels as attributes on an error-typed message with mt set to 5, the same
        ' shape RequestTempGroupChat uses below; only the optional values that are non-empty are
        ' added, so the receiver's HasAttribute checks treat the rest as absent.
        Try
            Dim m As New OM.Packet.protocol.client.Message
            m.Type = protocol.client.MessageType.error
            ' The receiver reads this ID as the log key for its plugin and rid lookups and echoes
            ' it back in a not-found response.
            If Not String.IsNullOrEmpty(messageID) Then
                m.Id = messageID
            End If
            m.From = from
            m.To = [to]
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", CommandType.DownloadFileRequest)
            If Not String.IsNullOrEmpty(hash) Then
                m.SetAttribute("hash", hash)
            End If
            m.SetAttribute("filename", fileName)
            ' The creation time is sent as a UTC string; the receiver parses dt to choose the
            ' dated log table through CTableName, and uses Now when dt is missing.
            m.SetAttribute("dt", StringHelper.UTCFormatDate(createdTime))
            If Not String.IsNullOrEmpty(sessionID) Then
                m.SetAttribute("sid", sessionID)
            End If
            If Not String.IsNullOrEmpty(chatroomKey) Then
                m.SetAttribute("chatroomkey", chatroomKey)
            End If
            ' A file ID always comes with rid set to "1". On the receiving side, rid switches the
            ' lookup from hash to message ID and skips the size comparison.
            If Not String.IsNullOrEmpty(fileID) Then
                m.SetAttribute("fileid", fileID)
                m.SetAttribute("rid", "1")
            End If
            If Not String.IsNullOrEmpty(parentKey) Then
                m.SetAttribute("pkey", parentKey)
            End If
            If isRemoteServer Then m.SetAttribute("remoteserver", 1)

            If Not String.IsNullOrEmpty(sourceFrom) Then m.SetAttribute("sourcefrom", sourceFrom)

            ' When the local log entry for this hash came through a remote server (RemoteServerID
            ' above 0), that server ID and the sender's display name are forwarded with the
            ' request.
            Dim log = OM.Common.Modcommon.OMLOGDB.GetLogMessage(OM.Common.Modcommon.OMLOGDB.CTableName(createdTime), 0, hash)
            If log IsNot Nothing AndAlso log.RemoteServerID > 0 Then
                m.SetAttribute("rsid", log.RemoteServerID.Value)
                If Not String.IsNullOrEmpty(log.FromName) Then
                    m.SetAttribute("dname", log.FromName)
                End If
            End If

            ExClient.Client().Send(m)


        Catch ex As Exception
            OM.Common.Func.LogData("*** Error in SendLateFileRequest:  ", ex)
        End Try
    End Sub


    ''' <summary>
    ''' DownloadFileResponsePacket
    ''' </summary>
    Public Shared Sub SendDownloadFileResponse(ByVal from As OM.Packet.Jid, ByVal [to] As OM.Packet.Jid, ByVal hash As String, ByVal message As String,
                                               Optional ByVal pluginID As String = "", Optional ByVal messageID As String = "",
                                               Optional ByVal filename As String = "", Optional createdDate As Date = #1/1/1900#, Optional mailType As String = "", Optional sessionID As String = "",
                                               Optional chatroomKey As String = "")
        Try
            Dim m As New OM.Packet.protocol.client.Message
            ' The status text travels in the body, and ProcessDownloadFileResponse passes it
            ' unchanged to the page script, together with the hash.
            m.Type = protocol.client.MessageType.error
            m.From = from
            m.To = [to]
            m.SetAttribute("cmd", CommandType.DownloadFileResponse)
            m.SetAttribute("hash", hash)

            ' Only plugin responses carry the message ID, file name, date and mail type. When the
            ' caller passes no date, the 1/1/1900 default is formatted and sent as it is.
            If Not String.IsNullOrEmpty(pluginID) Then
                m.SetAttribute("pluginid", pluginID)
                If Not String.IsNullOrEmpty(messageID) Then
                    m.Id = messageID
                End If
                If Not String.IsNullOrEmpty(filename) Then
                    m.SetAttribute("filename", filename)
                End If
                m.SetAttribute("dt", StringHelper.UTCFormatDate(createdDate))
                m.SetAttribute("mail", mailType)
            End If
            If Not String.IsNullOrEmpty(sessionID) Then
                m.SetAttribute("sid", sessionID)
            End If

            If Not String.IsNullOrEmpty(chatroomKey) Then
                m.SetAttribute("chatroomkey", chatroomKey)
            End If

            m.Body = message

            ExClient.Client().Send(m)


        Catch ex As Exception
            OM.Common.Func.LogData("*** Error in SendLateFileRequest: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Serves a peer's download request along one of three lookup paths: plugin mail (pluginid
    ''' present), message ID (rid present, with a reply-JSON fallback), or hash. Each path must
    ''' produce an existing file on disk, and the hash path must also pass a size check. On success
    ''' a FileTransfer is initialised toward the requester; otherwise a localized "File does not
    ''' exists!" response is sent back.
    ''' </summary>
    Private Shared Sub ProcessDownloadFileRequest(m As protocol.client.Message)
        Try
            Dim hash As String = m.GetAttribute("hash")
            Dim fileName As String = m.GetAttribute("filename")
            Dim chatroomKey As String = m.GetAttribute("chatroomkey")
            Dim result As String
            Dim canSend As Boolean = True
            Dim isBuzzChat As Boolean = String.IsNullOrEmpty(chatroomKey)

            ' The message ID doubles as the log key: it is the lookup value on the plugin and rid
            ' paths and is passed to FileTransfer and to the failure response.
            Dim body As String = m.Id
            Dim msg As OMDB.DTO.UserLog
            Dim dt As DateTime
            Dim isPlugin As Boolean = False
            Dim pluginID As String = String.Empty
            Dim mailtype As String = String.Empty
            Dim sessionID As String = String.Empty
            Dim attachedFile As String = String.Empty
            Dim isRidAttr = m.HasAttribute("rid")
            Dim postFix As String = String.Empty

            ' The dt value picks the log table. Without it, the current time is used, so only the
            ' current period's table is searched.
            If m.HasAttribute("dt") Then
                dt = StringHelper.UTCFormatDate(m.GetAttribute("dt"))
            Else
                dt = Now
            End If

            If m.HasAttribute("sid") Then
                sessionID = m.GetAttribute("sid")
            End If
            Dim folder As String = String.Empty
            If m.HasAttribute("folder") Then
                folder = m.GetAttribute("folder")
            End If


            ' Plugin path: mail type "M" searches sent items and any other value searches received
            ' items. Hash is cleared, so FileTransfer and any failure response carry an empty
            ' hash.
            If m.HasAttribute("pluginid") Then
                mailtype = m.GetAttribute("mail")
                isPlugin = True
                pluginID = m.GetAttribute("pluginid")
                Dim isSentItems As Boolean = mailtype.Equals("M")
                hash = String.Empty
                Dim senderID As Long = UserID(m.From)
                msg = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(dt), senderID, body, , Not isSentItems, isSentItems, True)
                If msg Is Nothing Then
                    canSend = False
                Else
                    canSend = IsValidAttachedFile(msg.Files_Attached_Path, fileName, attachedFile)
                    ' A long stem gets a postfix that is passed on to FileTransfer. For example, a
                    ' 51-character stem triggers it, but a 50-character one does not.
                    If IO.Path.GetFileNameWithoutExtension(fileName).Length > 50 Then
                        postFix = OM.Common.Func.GetPostAppendOfTrimFileName(fileName)
                    End If
                End If
            Else
                If isRidAttr Then
                    Dim senderID As Long = 0
                    ' Chatroom requests look up the message with sender 0, and one-to-one requests
                    ' use the requester's user ID.
                    If Not m.HasAttribute("chatroomkey") Then
                        senderID = UserID(m.From)
                    End If
                    msg = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(dt), senderID, body)

                    If msg Is Nothing Then
                        canSend = False
                    Else
                        Dim filesAttachedPath As String = msg.Files_Attached_Path
                        ' With no attached-file list on the entry, the message may be a reply
                        ' whose JSON names the original file's hash and date. The second lookup
                        ' then searches that date's table and takes FilePath instead of
                        ' Files_Attached_Path. Without JSON, the lookup simply repeats with the
                        ' same table and ID.
                        If String.IsNullOrEmpty(filesAttachedPath) Then
                            Dim jsonData = OM.Common.HtmlHelper.GetJsonReplyMessageDetails(msg.Message)
                            Dim msgid As String = body
                            Dim tblNameCTable = OM.Common.Modcommon.OMLOGDB.CTableName(dt)
                            If jsonData IsNot Nothing Then
                                msgid = jsonData.FileHash
                                tblNameCTable = OM.Common.Modcommon.OMLOGDB.CTableName(OM.Common.Modcommon.ConvertDateString(jsonData.Date))
                            End If

                            msg = OMLOGDB.GetLogMessage(tblNameCTable, senderID, msgid)

                            If msg IsNot Nothing Then
                                filesAttachedPath = msg.FilePath
                            End If
                        End If

                        ' If the fallback also finds nothing, filesAttachedPath stays empty and
                        ' IsValidAttachedFile returns False, so the requester gets the not-found
                        ' reply.
                        canSend = IsValidAttachedFile(filesAttachedPath, fileName, attachedFile)
                    End If
                Else
                    isPlugin = False
                    Dim senderID As Long
                    Long.TryParse(UserID(m.From), senderID)
                    ' Looks the entry up by hash alone, with sender 0. An entry that has no
                    ' FilePath ends processing here, and no response is sent.
                    msg = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(dt), 0, hash, String.Empty, , , True)
                    If msg Is Nothing Then
                        canSend = False
                    Else
                        attachedFile = msg.FilePath
                        If String.IsNullOrEmpty(attachedFile) Then
                            Exit Sub
                        End If
                    End If
                End If
            End If

            ' All three paths meet here, and the resolved path must exist on disk before anything
            ' is sent.
            If canSend AndAlso Not IO.File.Exists(attachedFile) Then canSend = False

            ' Only the hash path compares the disk file with the size recorded at send time. A
            ' file that is now smaller is answered as if it were missing.
            If canSend AndAlso Not isPlugin AndAlso Not isRidAttr Then
                If IsFileSmallerThanSent(attachedFile, msg.FileSize) Then
                    OM.Common.Func.LogData(String.Format("DownloadFile skipped, file is smaller than sent ({0}): {1}", msg.FileSize, attachedFile))
                    canSend = False
                End If
            End If

            If canSend Then
                Dim canCopy As Boolean = True
                Dim isGroupChatReply As Boolean = False
                Dim chatForm As ChatMaster = Nothing
                Dim messageTag As HtmlElement = Nothing
                Dim isSecureChat = False
                Dim chatArgs As ExtendsChatArgs = Nothing
                Dim senderID As Long

                ' For one-to-one requests with an open chat form, copying is turned off when the
                ' page already has an element with id c_<hash>. In that case a FileWorker is built
                ' over the form, its arguments and the controller after Init.
                If Not isPlugin Then
                    Long.TryParse(UserID(m.From), senderID)

                    If senderID > 0 Then
                        If ICHAT_TABS.IsChatFormExsits(m.From.Bare) Then
                            chatForm = ICHAT_TABS.GetChatForm(m.From.Bare)
                        End If

                        If chatForm IsNot Nothing Then
                            chatArgs = ICHAT_TABS.GetExtendsArg(chatForm, m.From.Bare)
                            isSecureChat = chatForm.IsSecureChat(chatArgs)

                            canCopy = False
                            messageTag = chatForm.webChat.Document.GetElementById(String.Format("c_{0}", hash))
                            If messageTag Is Nothing Then canCopy = True
                        End If

                        ' Entries whose FileMode is "file sent" always allow copying and mark the
                        ' transfer as a group-chat reply, whatever the page holds.
                        If msg.FileMode = "file sent" Then
                            canCopy = True
                            isGroupChatReply = True
                        End If
                    End If
                End If

                Dim controller As New OM.File.FileTransfer()
                ' Init takes its arguments by position, so the order of the values and the empty
                ' slots must follow Init's parameter list exactly.
                controller.Init(m.From, attachedFile, folder, isPlugin, body, False, , , 1, hash, canCopy, , True, chatroomKey, pluginID, mailtype, sessionID,
                                False, isSecureChat, , , , isGroupChatReply, , isRidAttr, dt, , , , , postFix)

                If Not canCopy AndAlso chatForm IsNot Nothing AndAlso messageTag IsNot Nothing Then
                    Dim fc As FileWorker = New FileWorker(chatForm, chatArgs, controller)
                End If
            Else
                ''''file does not exists
                result = ChangeLanguageForText("File does not exists!")
                ' The reply swaps the addresses (m.To to m.From) and echoes the plugin ID, message
                ' ID, file name, date, mail type, session and chatroom key so the requester can
                ' match it to its request.
                SendDownloadFileResponse(m.To, m.From, hash, result, pluginID, body, fileName, dt, mailtype, sessionID, chatroomKey)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts both sizes to bytes. The actual length is first passed through HRSize, so both
    ''' numbers carry the same rounding as the recorded string. An unreadable recorded size or any
    ''' error returns False, so the check never blocks a send. For example, recorded "16.5 MB" is
    ''' 17301504 bytes, and a file shown as "16.4 MB" is 17196646.4 bytes, so the result is True.
    ''' </summary>
    Private Shared Function IsFileSmallerThanSent(filePath As String, sentSize As String) As Boolean
        Try
            Dim expectedBytes = HRSizeToBytes(sentSize)
            If expectedBytes <= 0 Then Return False

            Dim actualBytes = HRSizeToBytes(OM.Common.Func.HRSize(New IO.FileInfo(filePath).Length))
            If actualBytes < 0 Then Return False
            Return actualBytes < expectedBytes
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Parses a human-readable size (e.g. "5.24 KB", "16.5 MB") from HRSize into bytes.
    ''' </summary>
    Private Shared Function HRSizeToBytes(size As String) As Double
        ' Returns -1 as its failure value, which the caller treats as unknown. For example, "5.24
        ' KB" gives 5.24 * 1024 = 5365.76.
        If String.IsNullOrEmpty(size) Then Return -1

        ''Expected format: "<number> <units>" (e.g. "5.24 KB", "16.5 MB")
        Dim parts = size.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' Exactly two tokens are required, so "5.24KB" and "1 024 KB" both give -1.
        If parts.Length <> 2 Then Return -1

        Dim num As Double
        ' The current culture is tried first and the invariant culture second. NumberStyles.Float
        ' allows no group separators, so "5.24" fails under a comma-decimal culture and is then
        ' read by the invariant pass.
        If Not Double.TryParse(parts(0), NumberStyles.Float, CultureInfo.CurrentCulture, num) Then
            If Not Double.TryParse(parts(0), NumberStyles.Float, CultureInfo.InvariantCulture, num) Then
                Return -1
            End If
        End If

        Select Case parts(1).ToUpperInvariant()
            Case "BYTES" : Return num
            Case "KB" : Return num * 1024
            Case "MB" : Return num * 1024 * 1024
            ' Any unit other than bytes, KB or MB, such as GB, gives -1, so the size check is
            ' skipped for such files.
            Case Else : Return -1
        End Select
    End Function

    ''' <summary>
    ''' Checks each entry of the semicolon-separated path list against the lower-cased requested
    ''' name in several forms: exact file name, counted name, the 60-character shortened form, and
    ''' the plain and position-indexed trimmed names. The first match sets validFilePath and stops
    ''' the loop; if nothing matches, validFilePath is left as the caller passed it.
    ''' </summary>
    Public Shared Function IsValidAttachedFile(filesAttachedPath As String, fileName As String, ByRef validFilePath As String) As String
        If String.IsNullOrEmpty(filesAttachedPath) Then Return False

        fileName = fileName.ToLower


        Dim validName As String
        Dim ofpath As String
        Dim ofname As String
        Dim fname As String
        Dim nameCounted As String
        Dim x As Short
        Dim files = filesAttachedPath.Split(";")
        Dim result As Boolean = False
        Dim nameCounterCount As String = RegexHelper.CountFileName(fileName)
        For Each filePath In files
            ' The counter is incremented before empty entries are skipped, so the index passed to
            ' GetTrimFileName is the 1-based position in the original list.
            x += 1
            If String.IsNullOrEmpty(filePath) Then Continue For
            ofpath = IO.Path.GetFileName(filePath).ToLower
            nameCounted = RegexHelper.CountFileName(ofpath)
            ofname = GetOldReducedFile(ofpath).ToLower
            fname = OM.Common.Func.GetTrimFileName(ofpath).ToLower
            validName = OM.Common.Func.GetTrimFileName(ofpath, x).ToLower

            If ofpath.Equals(fileName) OrElse nameCounterCount.Equals(ofpath) OrElse ofname = fileName OrElse fname = fileName OrElse validName = fileName OrElse nameCounted = nameCounterCount Then
                result = True : validFilePath = filePath
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Shortens a name longer than 60 characters to its first 60 characters, then "...", then the
    ''' extension. For example, a 70-character "report.pdf" name becomes 60 characters + "..." +
    ''' ".pdf".
    ''' </summary>
    Private Shared Function GetOldReducedFile(fname As String) As String
        If IO.Path.GetFileName(fname).Length > 60 Then
            fname = String.Format("{0}...{1}", Left(IO.Path.GetFileName(fname), 60), IO.Path.GetExtension(fname))
        End If
        Return fname
    End Function

    ''' <summary>
    ''' Plugin responses are handed to MessageGrabber. Every other response updates the download
    ''' status through the page script updatedownloadfilestatus, first in the log viewer if it
    ''' tracks that hash, then in the chat form found by chatroom key or by the sender's bare JID.
    ''' </summary>
    Private Shared Sub ProcessDownloadFileResponse(msg As protocol.client.Message)
        Try
            If msg.HasAttribute("pluginid") Then
                MessageGrabber.OnElement(msg)
                Exit Sub
            End If

            Dim userJid As String = msg.From.Bare
            Dim hash As String = msg.GetAttribute("hash")
            Dim chatroomKey As String = msg.GetAttribute("chatroomkey")

            Dim chatForm As ChatMaster = Nothing
            If Not String.IsNullOrEmpty(chatroomKey) Then
                If ICHAT_TABS.IsGroupChatFormExsits(chatroomKey) Then
                    chatForm = ICHAT_TABS.GetGroupChatForm(chatroomKey)
                End If
            Else
                If ICHAT_TABS.IsChatFormExsits(userJid) Then
                    chatForm = ICHAT_TABS.GetChatForm(userJid)
                End If
            End If


            ' Only this exact body text is personalized: "User" is replaced by the contact's name
            ' when that user is known locally.
            If msg.Body = "User is not online. Please try again later" Then
                Dim uzer As LUser = UserCollection.GetUser(UserID(msg.From))
                If uzer IsNot Nothing Then
                    msg.Body = msg.Body.Replace("User", uzer.Name)
                End If
            End If

            ' Responses marked drivefile are keyed by the message ID instead of the hash
            ' attribute.
            If msg.HasAttribute("drivefile") Then
                hash = msg.Id
            End If

            If ViewLogDownloadFileHelper.CheckFileExists(hash) Then
                If Not frmViewLog.IsDisposed AndAlso Not frmViewLog.webViewLog.IsDisposed AndAlso frmViewLog.webViewLog.Document IsNot Nothing Then
                    frmViewLog.webViewLog.Document.InvokeScript("updatedownloadfilestatus", New String() {hash, msg.Body})
                End If
            End If

            ' The log viewer has already been updated by this point, so a missing chat form only
            ' skips the chat-page update.
            If chatForm Is Nothing Then
                Exit Sub
            End If

            chatForm.webChat.Document.InvokeScript("updatedownloadfilestatus", New String() {hash, msg.Body})


        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders a "file sent" entry from the current user into the chat form for key, saves it to
    ''' the log and refreshes the recent-users list. The orghash value takes priority over hash, and
    ''' an empty result stops everything before any change.
    ''' </summary>
    Private Shared Sub AppendFileHtml(iq As protocol.client.IQ, key As String, displayName As String, Optional isGroupFile As Boolean = False, Optional isChatRoom As Boolean = False)
        Try
            ExClient.Client().IsActive = False

            Dim hash As String = iq.GetAttribute("hash")
            If iq.HasAttribute("orghash") Then
                hash = iq.GetAttribute("orghash")
            End If

            If String.IsNullOrEmpty(hash) Then Exit Sub

            Dim si As OM.Packet.protocol.advanced.SI = TryCast(iq.SelectSingleElement(GetType(OM.Packet.protocol.advanced.SI)), OM.Packet.protocol.advanced.SI)

            ' Colons are stripped from the transferred name before it is displayed and logged.
            Dim fileName As String = si.File.Name.Replace(":", "")
            Dim myDate As Date = Now
            Dim toUserID As Long = UserID(iq.To)
            Dim fileDescription As String = iq.GetAttribute("fdescription")
            Dim remoteID As String = String.Empty
            If iq.HasAttribute("rid") Then
                remoteID = iq.GetAttribute("rid")
            End If

            ' The dt value is parsed as UTC and shown in local time; without it, the local current
            ' time is used.
            If iq.HasAttribute("dt") Then
                myDate = StringHelper.UTCFormatDate(iq.GetAttribute("dt"))
                myDate = myDate.ToLocalTime
            End If


            Dim chatForm As ChatMaster = Nothing
            If isGroupFile Then
                If ICHAT_TABS.IsGroupChatFormExsits(key) Then
                    chatForm = ICHAT_TABS.GetGroupChatForm(key)
                End If
            Else
                If ICHAT_TABS.IsChatFormExsits(key) Then
                    chatForm = ICHAT_TABS.GetChatForm(key)
                End If
            End If

            Dim ea = ICHAT_TABS.GetExtendsArg(key)
            ' The HTML is appended only if the page does not already show this hash, while the log
            ' save below runs either way.
            If chatForm IsNot Nothing AndAlso Not chatForm.CheckMessageExistsInWebbrowser(hash) Then
                Dim r = ICHAT_DESIGN.GetFileLogHtml(chatForm, ea, myDate, fileName, , "file sent", ExClient.Client().Displayname, hash, , , , "S")
                Dim result As New Text.StringBuilder

                Dim img = ""
                ''from group is always from server and recipients chatroom is always delivered
                If isGroupFile OrElse isChatRoom Then
                    img = HtmlHelper.GetBulletImage(, ICHAT_DESIGN.GetGroupChatDefaultMessageStatus)
                Else
                    img = HtmlHelper.GetBulletImage(, "server-delivered")
                End If

                ' The last-user check compares against the previous name and date stored in the
                ' extended args, which are then overwritten with this entry's values so the next
                ' message compares against it.
                Dim isLastUser = chatForm.IsLastUser(ea, ExClient.Client().Displayname, myDate)
                result.Append(ICHAT_DESIGN.AppendFile(myDate, hash, img, r, isLastUser, fileDescription, isChatRoom, myDate, ea, remoteID))
                ea.PreviousName = ExClient.Client().Displayname
                ea.PreviousDate = myDate

                chatForm.AppendHtml(key, result.ToString)
                chatForm.ScrollToBottom(ea)
            End If

            ' One-to-one files are logged with the recipient's user ID, direction "S" and receipts
            ' on; group files are logged under the group key with the chat-room flag.
            If Not isGroupFile Then
                Dim isReceipts As Boolean = True
                SaveLog(myDate, toUserID, "S", displayName, ExClient.Client().Displayname, hash, fileName, False, True, isReceipts, , , , fileName, "file sent", True, , , , , remoteID, , , , , , , , , , fileDescription)
            Else
                SaveLog(myDate, displayName, key, fileName, hash, isChatRoom, , True, , , , , , , , , , , remoteID, , , , fileDescription)
            End If

            If SHOW_RECENT_USERS Then
                frmUsers.ChangeRecentTabUserGrid(key, True, fileName, isGroupFile, isChatRoom, True, False, ExClient.Client().Displayname, False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#Region "Presence"

    ''' <summary>
    ''' With no key the presence is broadcast; with a key it is directed to that JID. Either way,
    ''' the local status-change event is raised for the current user afterwards.
    ''' </summary>
    Public Shared Sub SendPresence(Optional ByVal toKey As String = "")
        Try

            Dim m As New OM.Packet.protocol.client.Presence
            If Not String.IsNullOrEmpty(toKey) Then
                m.To = CreateJID(toKey)

            End If
            m.Type = OM.Packet.protocol.client.PresenceType.available
            m.Show = ExClient.Client().UserStatus
            m.Status = ExClient.Client().PersonalMessage
            ExClient.Client().Send(m)
            OM.User.UserServices.RaiseEvent_OnStatusChange(OM.User.UserServices.GetCurrentUser())

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

    Public Shared Sub DoggleSpellCheck()
        Try
            ICHAT_TABS.DoggleSpellCheck()

            ' Mail form entries are cast to OM.Plugin.Details; an exception at any step is logged
            ' and stops the remaining forms from being toggled.
            For Each key In OM.File.Util.AnnouncementForms.Keys
                OM.File.Util.AnnouncementForms.Item(key).RaiseDoggleSpellCheck()
            Next
            For Each key In OM.File.Util.MailForms.Keys
                CType(OM.File.Util.MailForms.Item(key), OM.Plugin.Details).RaiseDoggleSpellCheck()
            Next
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With no To address, the request goes to the server the client is connected to, carrying only
    ''' mt and cmd GroupChat.
    ''' </summary>
    Public Shared Sub RequestTempGroupChat()
        Try
            Dim message As New OM.Packet.protocol.client.Message
            message.Type = protocol.client.MessageType.error
            message.From = ExClient.Client().MyJid

            message.SetAttribute("mt", 5)
            message.SetAttribute("cmd", CommandType.GroupChat)
            ExClient.Client().Send(message)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a comma-separated list of group keys and does nothing unless the client is
    ''' authenticated. Exit flags are updated for all keys first. Keys that already have a queued
    ''' task or an open group form are skipped, and each remaining key gets a queued invitation and
    ''' a join presence.
    ''' </summary>
    Private Shared Sub ProcessTempGroupChat(m As protocol.client.Message)
        Try
            If Not ExClient.Client().Authenticated Then Exit Sub

            Dim keys = m.Body.Split(",")

            OMLOGDB.UpdateGroupChatExit(keys)

            Dim roomJid As Packet.Jid
            Dim myMessage As protocol.client.Message
            Dim x As protocol.Element
            Dim invitation As OM.Packet.protocol.iq.Invitation

            For Each key In keys
                If ToDoTask.CheckTaskExists(key) OrElse OM.File.Util.GroupChatForms.Contains(key) Then Continue For
                myMessage = New protocol.client.Message

                ' The queued message mimics an incoming multi-user-chat invitation sent from the
                ' room, with the current user's JID as the inviter.
                roomJid = New Packet.Jid(key)
                myMessage.From = roomJid
                x = New OM.Packet.protocol.Element("x") With {.Namespace = "http://jabber.org/protocol/muc#user"}
                invitation = New OM.Packet.protocol.iq.Invite()

                invitation.From = ExClient.Client().MyJid
                invitation.Reason = String.Empty
                x.AddChild(invitation)
                myMessage.AddChild(x)

                myMessage.SetAttribute("noneedpresence", "1")
                ToDoTask.Add(ExClient.Client(), key, myMessage)

                SendAddingToGrupChat(key)
            Next

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Joins a room by sending presence to the room JID, using the current display name as the
    ''' resource, together with the multi-user-chat x element. The rssinglechat and owner flags come
    ''' from the local log database.
    ''' </summary>
    Private Shared Sub SendAddingToGrupChat(gchatkey As String)
        Try
            OMLOGDB.UpdateGroupChatExit(gchatkey)

            Dim presence As New protocol.client.Presence

            Dim roomJid As New Jid(gchatkey)
            roomJid.Resource = ExClient.Client().Displayname
            presence.To = roomJid
            presence.AddChild(New protocol.Element("x") With {.Namespace = "http://jabber.org/protocol/muc"})
            presence.SetAttribute("minify", "1")
            If OMLOGDB.GetIsRSSingleChat(gchatkey) Then
                presence.SetAttribute("rssinglechat", 1)
            End If
            If OMLOGDB.AmOwnerOfGroupChat(gchatkey, ExClient.Client().Displayname) Then
                presence.SetAttribute("owner", "1")
            End If

            ExClient.Client().Send(presence)

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
End Class
