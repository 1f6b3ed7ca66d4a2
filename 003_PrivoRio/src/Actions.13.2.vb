Imports Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6
Imports System.IO
Imports System.Text
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol.server
Imports OM.Packet.protocol
Imports OM.User
Imports System.IO.Path
Imports ChatCommands.Commands

Partial Friend NotInheritable Class Actions
#Region "File"

    ''' <summary>
    ''' Builds a normal message with command code 66 asking for a file by hash. Optional values are
    ''' added as attributes only when non-empty, so the receiver can tell them apart with
    ''' HasAttribute. Before sending, the local log row for the hash is looked up to add
    ''' remote-server details. Any exception is logged and swallowed, so callers never see a send
    ''' failure.
    ''' </summary>
    Public Shared Sub SendDownloadFileRequest(ByVal from As OM.Packet.Jid, ByVal [to] As OM.Packet.Jid, ByVal createdTime As DateTime, ByVal hash As String, ByVal fileName As String, Optional ByVal chatroomKey As String = "", Optional ByVal sessionID As String = "", Optional ByVal messageID As String = "", Optional ByVal fileID As String = "", Optional ByVal parentKey As String = "", Optional ByVal isRemoteServer As Boolean = False, Optional ByVal sourceFrom As String = "")
        Try
            Dim msg As OM.Packet.protocol.client.Message = New OM.Packet.protocol.client.Message
            msg.Type = protocol.client.MessageType.Normal
            ' Without a messageID, the message keeps whatever ID the Message constructor gave it.
            If Not String.IsNullOrEmpty(messageID) Then
                msg.ID = messageID
            End If
            msg.From = from
            msg.To = [to]
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 66)
            If Not String.IsNullOrEmpty(hash) Then msg.SetAttribute("hash", hash)

            msg.SetAttribute("filename", fileName)
            msg.SetAttribute("dt", StringHelper.UTCFormatDate(createdTime))

            If Not String.IsNullOrEmpty(sessionID) Then msg.SetAttribute("sid", sessionID)
            If Not String.IsNullOrEmpty(chatroomKey) Then msg.SetAttribute("chatroomkey", chatroomKey)
            ' A file ID always comes with rid="1". In ProcessDownloadFileRequest, the presence of
            ' "rid" is what selects the branch that looks the log up by message ID and room rather
            ' than by hash.
            If Not String.IsNullOrEmpty(fileID) Then
                msg.SetAttribute("fileid", fileID)
                msg.SetAttribute("rid", "1")
            End If

            If Not String.IsNullOrEmpty(parentKey) Then msg.SetAttribute("pkey", parentKey)
            If isRemoteServer Then
                msg.SetAttribute("remoteserver", 1)
            End If
            If Not String.IsNullOrEmpty(sourceFrom) Then
                msg.SetAttribute("sourcefrom", sourceFrom)
            End If
            ' The log table is picked from createdTime, with room 0 and the hash as the key. If no
            ' row is found, the request goes out without rsid/dname.
            Dim logMessage = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(createdTime), 0, hash)
            If logMessage IsNot Nothing Then
                ' RemoteServerID is nullable. When it is Nothing, the comparison yields Nothing,
                ' which If treats as False, so only a real positive ID reaches .Value.
                If logMessage.RemoteServerID > 0 Then
                    msg.SetAttribute("rsid", logMessage.RemoteServerID.Value)
                    If Not String.IsNullOrEmpty(logMessage.FromName) Then msg.SetAttribute("dname", logMessage.FromName)
                End If
            End If
            Client.Send(msg)
        Catch ex As Exception
            OM.Common.Func.LogData("*** Error in SendLateFileRequest:  ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the command-67 reply for a file request, with the status text in the body.
    ''' ProcessDownloadFileRequest uses it to report a missing file, swapping To and From so the
    ''' reply goes back to the requester.
    ''' </summary>
    Public Shared Sub SendDownloadFileResponse(ByVal from As OM.Packet.Jid, ByVal [to] As OM.Packet.Jid, ByVal hash As String, ByVal message As String, Optional ByVal pluginID As String = "", Optional ByVal messageID As String = "", Optional ByVal filename As String = "", Optional ByVal createdDate As Date = #1/1/1900#, Optional mailType As String = "", Optional ByVal sessionID As String = "", Optional ByVal chatroomKey As String = "")
        Try
            Dim msg As protocol.client.Message = New protocol.client.Message
            msg.Type = protocol.client.MessageType.Normal
            msg.From = from
            msg.To = [to]
            msg.SetAttribute("cmd", 67)
            ' hash is written unconditionally, even when empty; the plugin path of
            ' ProcessDownloadFileRequest passes an empty hash here.
            msg.SetAttribute("hash", hash)
            ' Message ID, filename, date and mail type are only sent for plugin replies. A
            ' non-plugin reply ignores them, including the 1/1/1900 default date.
            If Not String.IsNullOrEmpty(pluginID) Then 'Plugin check
                msg.SetAttribute("pluginid", pluginID)
                If Not String.IsNullOrEmpty(messageID) Then
                    msg.ID = messageID
                End If
                If Not String.IsNullOrEmpty(filename) Then msg.SetAttribute("filename", filename)
                msg.SetAttribute("dt", StringHelper.UTCFormatDate(createdDate))
                ' "mail" is set even when mailType is empty, unlike the other optional attributes.
                msg.SetAttribute("mail", mailType)
            End If
            If Not String.IsNullOrEmpty(sessionID) Then msg.SetAttribute("sid", sessionID)
            If Not String.IsNullOrEmpty(chatroomKey) Then msg.SetAttribute("chatroomkey", chatroomKey)
            msg.Body = message
            Client.Send(msg)
        Catch ex As Exception
            OM.Common.Func.LogData("*** Error in SendLateFileRequest: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a requested file to a local path and either starts a transfer or replies that it is
    ''' missing. There are three lookup routes: plugin requests (by message ID plus attachment name
    ''' match), requests carrying "rid" (by message ID and room, with a fallback for replies), and
    ''' plain requests (by hash). Whatever path is found must also exist on disk before
    ''' FileTransfer.Init is called.
    ''' </summary>
    Private Shared Sub ProcessDownloadFileRequest(ByVal m As OM.Packet.protocol.client.Message)
        Try
            Dim hash As String = m.GetAttribute("hash")
            Dim filename As String = m.GetAttribute("filename")
            Dim chatRoomKey As String = m.GetAttribute("chatroomkey")
            Dim validFileExists As Boolean = True
            Dim message As String = String.Empty
            Dim messageID As String = m.ID

            Dim filePath As String = String.Empty
            Dim recentDate As DateTime

            Dim pluginID As String = String.Empty
            Dim mailType As String = String.Empty
            Dim folderName As String = String.Empty
            Dim sessionID As String = String.Empty
            Dim isNeedInsertSentFile As Boolean
            isNeedInsertSentFile = False

            Dim enableNewLineMessageSend As Boolean = False
            Dim newLineChatForm As ChatMaster = Nothing
            Dim newLineMessageExtendArgument As ExtendsChatArgs = Nothing
            Dim elment As HtmlElement = Nothing
            Dim logRecord As OM.OMDB.DTO.UserLog = Nothing

            Dim isPlugin As Boolean
            Dim hasColumnRoomID As Boolean = m.HasAttribute("rid")

            Dim textTruncateFilename As String = String.Empty
            ' Without "dt" the current time is used, so the lookup goes to the table for today
            ' rather than the file's original date.
            If m.HasAttribute("dt") Then
                recentDate = StringHelper.UTCFormatDate(m.GetAttribute("dt"))
            Else
                recentDate = Now
            End If

            If m.HasAttribute("sid") Then
                sessionID = m.GetAttribute("sid")
            End If

            If m.HasAttribute("folder") Then
                folderName = m.GetAttribute("folder")
            End If

            If m.HasAttribute("pluginid") Then
                'Plugin check
                mailType = m.GetAttribute("mail")
                isPlugin = True
                pluginID = m.GetAttribute("pluginid")
                Dim isMail As Boolean = mailType.Equals("M")
                ' Plugin requests are identified by message ID, so hash is cleared here. The
                ' transfer and any failure reply then carry an empty hash.
                hash = String.Empty
                ' isMail chooses between the two boolean flags passed to the lookup: mail type "M"
                ' sets one and clears the other.
                logRecord = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(recentDate), UserID(m.From), messageID, , Not isMail, isMail, True)
                If logRecord Is Nothing Then
                    validFileExists = False
                Else
                    validFileExists = IsValidAttachedFile(logRecord.Files_Attached_Path, filename, filePath)
                    ' A filename stem longer than 50 characters gets a truncated display name,
                    ' which is passed as the last argument to FileTransfer.Init.
                    If GetFileNameWithoutExtension(filename).Length > 50 Then
                        textTruncateFilename = Func.GetPostAppendOfTrimFileName(filename)
                    End If
                End If
            Else
                If hasColumnRoomID Then
                    Dim roomID As Long = 0
                    ' With a chatroomkey present, roomID stays 0; otherwise the sender's user ID
                    ' scopes the lookup.
                    If Not m.HasAttribute("chatroomkey") Then
                        roomID = UserID(m.From)
                    End If
                    'Sent from viewlog, roomID is columnid
                    logRecord = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(recentDate), roomID, messageID)
                    If logRecord Is Nothing Then
                        validFileExists = False
                    Else
                        Dim fpaths As String = logRecord.Files_Attached_Path
                        ' An empty attachment list means the row may be a reply. Its JSON details
                        ' give the original file's hash and date, so the second lookup goes to
                        ' that date's table. With no JSON details, it retries with the message ID
                        ' in the same table and takes FilePath.
                        If String.IsNullOrEmpty(fpaths) Then
                            Dim jsonDetails = HtmlHelper.GetJsonReplyMessageDetails(logRecord.Message)
                            Dim truehash As String = messageID
                            Dim tablename As String = OMLOGDB.CTableName(recentDate)
                            If jsonDetails IsNot Nothing Then
                                truehash = jsonDetails.FileHash
                                tablename = OMLOGDB.CTableName(OM.Common.Modcommon.ConvertDateString(jsonDetails.Date))
                            End If
                            logRecord = OMLOGDB.GetLogMessage(tablename, roomID, truehash)
                            If logRecord IsNot Nothing Then
                                fpaths = logRecord.FilePath
                            End If
                        End If
                        ' fpaths can hold several ';'-separated paths; IsValidAttachedFile picks
                        ' the one whose name matches the request and writes it into filePath.
                        validFileExists = IsValidAttachedFile(fpaths, filename, filePath)
                    End If
                Else
                    isPlugin = False
                    Dim roomID As Long
                    Long.TryParse(UserID(m.From), roomID)
                    Dim logRoomID As Long = roomID
                    Dim logChatRoomKey As String = chatRoomKey
                    logChatRoomKey = String.Empty
                    logRoomID = 0
                    ' The plain route looks up by hash with room 0 and an empty key, and takes
                    ' FilePath directly with no filename matching.
                    logRecord = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(recentDate), logRoomID, hash, logChatRoomKey,,, True)
                    If logRecord Is Nothing Then
                        validFileExists = False
                    Else
                        filePath = logRecord.FilePath
                    End If
                End If
            End If

            ' A match in the log is not enough: the file must still be present on disk, otherwise
            ' the failure reply is sent.
            If validFileExists AndAlso Not IO.File.Exists(filePath) Then
                validFileExists = False
            End If

            If validFileExists Then
                Dim showFileOnNewLine = True
                If Not isPlugin Then
                    Dim rID As Long
                    Long.TryParse(UserID(m.From), rID)
                    ' Only senders with a positive parsed user ID are checked against an open chat
                    ' tab; a failed parse leaves rID at 0 and skips this.
                    If rID > 0 Then

                        If ICHAT_TABS.IsChatFormExsits(m.From.Bare) Then
                            newLineChatForm = ICHAT_TABS.GetChatForm(m.From.Bare)
                        End If
                        If newLineChatForm IsNot Nothing Then
                            newLineMessageExtendArgument = ICHAT_TABS.GetExtendsArg(newLineChatForm, m.From.Bare)
                            enableNewLineMessageSend = newLineChatForm.IsSecureChat(newLineMessageExtendArgument)
                            'Check if previous edited file append with the webbrowser
                            showFileOnNewLine = False
                            ' The chat page is searched for an element with id "c_" plus the hash.
                            ' If it exists, the file is not shown on a new line and the existing
                            ' entry is reused through FileWorker below.
                            elment = newLineChatForm.webChat.Document.GetElementById(String.Format("c_{0}", hash))
                            If elment Is Nothing Then
                                showFileOnNewLine = True
                            End If
                        End If
                        ' A log row in "file sent" mode always forces a new line and asks the
                        ' transfer to insert the sent-file entry, overriding the element check
                        ' above.
                        If logRecord.FileMode = "file sent" Then
                            showFileOnNewLine = True
                            isNeedInsertSentFile = True
                        End If
                    End If
                End If

                Dim fileTransfer = New OM.File.FileTransfer()
                fileTransfer.Init(m.From, filePath, folderName, isPlugin, messageID, False, "", "", ItemType.File, hash, showFileOnNewLine, "", True, chatRoomKey, pluginID, mailType, sessionID,, enableNewLineMessageSend,,,, isNeedInsertSentFile, False, hasColumnRoomID, recentDate,,,,, textTruncateFilename)
                ' FileWorker is only constructed when an open chat form already shows this hash's
                ' element; otherwise FileTransfer handles the display.
                If Not showFileOnNewLine AndAlso newLineChatForm IsNot Nothing AndAlso elment IsNot Nothing Then
                    Dim fileWorker = New FileWorker(newLineChatForm, newLineMessageExtendArgument, fileTransfer)
                End If
            Else
                ' The text goes through the language lookup before being sent back as the reply
                ' body.
                message = Modcommon.ChangeLanguageForText("File does not exists!")
                SendDownloadFileResponse(m.To, m.From, hash, message, pluginID, messageID, filename, recentDate, mailType, sessionID, chatRoomKey)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Searches a ';'-separated list of attachment paths for one matching fileName,
    ''' case-insensitively. On the first match the full path is written to validFilePath and the
    ''' loop stops. An entry matches if its lowercased name equals the request directly, or after
    ''' any of these transforms: CountFileName normalisation, the 60-character reduced form,
    ''' GetTrimFileName, or GetTrimFileName with the entry's position.
    ''' </summary>
    Public Shared Function IsValidAttachedFile(ByVal filesAttachedPath As String, ByVal fileName As String, ByRef validFilePath As String) As String
        If String.IsNullOrEmpty(filesAttachedPath) Then Return False
        fileName = fileName.ToLower
        Dim fileAttachList As String() = filesAttachedPath.Split(";")
        Dim isValidfileName = RegexHelper.CountFileName(fileName)
        Dim attachedFileName As String = String.Empty
        Dim newFileName As String = String.Empty
        Dim truncateFileName As String = String.Empty
        Dim index As Int16
        Dim isValidFile As Boolean = 0
        For Each itm In fileAttachList
            ' index is incremented before empty entries are skipped, so it is the 1-based position
            ' in the raw list. For example, in "a.txt;;b.txt" the third entry b.txt is trimmed
            ' with index 3.
            index += 1
            If String.IsNullOrEmpty(itm) Then Continue For

            attachedFileName = GetFileName(itm).ToLower()
            Dim newFilestring = RegexHelper.CountFileName(attachedFileName)
            newFileName = GetOldReducedFile(attachedFileName).ToLower()
            truncateFileName = Func.GetTrimFileName(attachedFileName).ToLower()
            Dim truncateFileIncrement = Func.GetTrimFileName(attachedFileName, index).ToLower()
            ' The request is compared in both directions: its CountFileName form is compared with
            ' the raw attached name and with the attached name's CountFileName form.
            If attachedFileName.Equals(fileName) OrElse isValidfileName.Equals(attachedFileName) OrElse newFileName = fileName OrElse truncateFileName = fileName OrElse truncateFileIncrement = fileName OrElse newFilestring = isValidfileName Then
                isValidFile = True
                validFilePath = itm
                Exit For

            End If
        Next

        Return isValidFile
    End Function

    ''' <summary>
    ''' Names longer than 60 characters become their first 60 characters, then "...", then the
    ''' extension. A 64-character "….pdf" name becomes 60 characters + "..." + ".pdf", 67 in total.
    ''' Shorter names are returned unchanged.
    ''' </summary>
    Private Shared Function GetOldReducedFile(ByVal fname As String) As String
        If System.IO.Path.GetFileName(fname).Length > 60 Then
            Return String.Format("{0}...{1}", Left(System.IO.Path.GetFileName(fname), 60), System.IO.Path.GetExtension(fname))
        End If
        Return fname
    End Function

    ''' <summary>
    ''' Shows the status of a download reply in the open views. Plugin replies are handed to
    ''' MessageGrabber and go no further. Other replies are matched to a group chat form by
    ''' chatroomkey, or to a one-to-one form by the sender's bare JID. The status text is then
    ''' pushed into the log viewer and the chat page through the "updatedownloadfilestatus" script
    ''' with the hash and body.
    ''' </summary>
    Private Shared Sub ProcessDownloadFileResponse(ByVal msg As protocol.client.Message)
        Try
            '                 ***** Download request status *****
            If msg.HasAttribute("pluginid") Then
                'Plugin check
                MessageGrabber.OnElement(msg)
                Exit Sub
            End If
            Dim fromBare As String = msg.From.Bare
            Dim hash As String = msg.GetAttribute("hash")
            Dim chatRoomKey As String = msg.GetAttribute("chatroomkey")
            Dim chatform As ChatMaster = Nothing

            If Not String.IsNullOrEmpty(chatRoomKey) Then
                If ICHAT_TABS.IsGroupChatFormExsits(chatRoomKey) Then
                    chatform = ICHAT_TABS.GetGroupChatForm(chatRoomKey)
                End If
            Else
                If ICHAT_TABS.IsChatFormExsits(fromBare) Then
                    chatform = ICHAT_TABS.GetChatForm(fromBare)
                End If
            End If
            ' Only this exact offline text is personalised: "User" is replaced with the sender's
            ' name when the user is known.
            If msg.Body = "User is not online. Please try again later" Then
                Dim logUser = UserCollection.GetUser(UserID(msg.From))
                If logUser IsNot Nothing Then
                    msg.Body = msg.Body.Replace("User", logUser.Name)
                End If
            End If

            ' For drive files the message ID stands in as the key passed to the page scripts
            ' instead of the hash attribute.
            If msg.HasAttribute("drivefile") Then
                'Drive file process
                hash = msg.ID
            End If
            ' The log viewer is updated only if it has this hash and its form, browser and
            ' document still exist, because it can be closed independently of the chat.
            If ViewLogDownloadFileHelper.CheckFileExists(hash) AndAlso Not frmViewLog.IsDisposed AndAlso Not frmViewLog.webViewLog.IsDisposed AndAlso frmViewLog.webViewLog.Document IsNot Nothing Then
                frmViewLog.webViewLog.Document.InvokeScript("updatedownloadfilestatus", New String() {hash, msg.Body})
            End If
            If chatform Is Nothing Then Return
            chatform.webChat.Document.InvokeScript("updatedownloadfilestatus", New String() {hash, msg.Body})

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records a file the local user has just sent. It adds a "file sent" entry to the open chat
    ''' page (if not already shown), saves the log row, and refreshes the recent-users tab.
    ''' isGroupFile decides both which form is searched and which SaveLog overload is used;
    ''' isChatRoom only changes the status bullet and flags.
    ''' </summary>
    Private Shared Sub AppendFileHtml(ByVal iq As OM.Packet.protocol.client.IQ, ByVal key As String, ByVal displayName As String, Optional isGroupFile As Boolean = False, Optional isChatRoom As Boolean = False)
        Try
            Client.IsActive = False
            Dim hash As String = iq.GetAttribute("hash")
            ' orghash, when present, replaces hash as the key for the page entry and the log.
            If iq.HasAttribute("orghash") Then
                hash = iq.GetAttribute("orghash")
            End If
            If String.IsNullOrEmpty(hash) Then Return
            ' Colons are stripped from the SI file name before it is shown and logged.
            Dim filename As String = TryCast(iq.SelectSingleElement(GetType(OM.Packet.protocol.advanced.SI)), protocol.advanced.SI).File.Name.Replace(":", "")
            Dim recentDate As Date = Now
            Dim toUserID As Long = UserID(iq.To)
            Dim fdescription As String = iq.GetAttribute("fdescription")

            Dim rid As String = String.Empty
            If iq.HasAttribute("rid") Then
                rid = iq.GetAttribute("rid")
            End If
            If iq.HasAttribute("dt") Then
                ' The sent date arrives in UTC and is converted to local time; without it, Now is
                ' used.
                recentDate = StringHelper.UTCFormatDate(iq.GetAttribute("dt")).ToLocalTime
            End If
            Dim chatform As ChatMaster = Nothing
            If isGroupFile Then
                If ICHAT_TABS.IsGroupChatFormExsits(key) Then
                    chatform = ICHAT_TABS.GetGroupChatForm(key)
                End If
            Else
                If ICHAT_TABS.IsChatFormExsits(key) Then
                    chatform = ICHAT_TABS.GetChatForm(key)
                End If
            End If
            Dim e_arg As ExtendsChatArgs
            e_arg = ICHAT_TABS.GetExtendsArg(key)
            ' CheckMessageExistsInWebbrowser prevents a second entry when the same hash is
            ' appended twice. The log and recent-tab updates below still run even when no form is
            ' open.
            If chatform IsNot Nothing AndAlso Not chatform.CheckMessageExistsInWebbrowser(hash) Then
                Dim tmp As String = ICHAT_DESIGN.GetFileLogHtml(chatform, e_arg, recentDate, filename, "", "file sent", Client.Displayname, hash)
                Dim strhtml As New StringBuilder
                Dim StatusImage As String
                ' Group and room files use the group default status bullet; one-to-one files start
                ' as "server-delivered".
                If isGroupFile OrElse isChatRoom Then
                    StatusImage = HtmlHelper.GetBulletImage(, ICHAT_DESIGN.GetGroupChatDefaultMessageStatus)
                Else
                    StatusImage = HtmlHelper.GetBulletImage(, "server-delivered")
                End If
                ' IsLastUser is computed while e_arg still holds the previous entry's name and
                ' date. The two assignments after it then record this file, so the next append
                ' compares against it.
                Dim isLastUser As Boolean = chatform.IsLastUser(e_arg, Client.Displayname(), recentDate)
                strhtml.Append(ICHAT_DESIGN.AppendFile(recentDate, hash, StatusImage, tmp, isLastUser, fdescription, isChatRoom, recentDate, e_arg, rid))
                e_arg.PreviousName = Client.Displayname
                e_arg.PreviousDate = recentDate
                chatform.AppendHtml(key, strhtml.ToString)
                chatform.ScrollToBottom(e_arg)
            End If
            If Not isGroupFile Then
                SaveLog(recentDate, toUserID, "S", displayName, Client.Displayname, hash, filename, False, True, True, False, "", "", filename, "file sent", True, False, False, False, "", rid, False, "", False, False, "", False, False, False, False, fdescription, False, 0)
            Else
                SaveLog(recentDate, displayName, key, filename, hash, isChatRoom, "", True, False, "", "", "", "", False, False, False, False, False, rid, False, False, False, fdescription)
            End If
            If SHOW_RECENT_USERS Then
                frmUsers.ChangeRecentTabUserGrid(key, True, filename, isGroupFile, isChatRoom, True, False, Client.Displayname, False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Presence"

    ''' <summary>
    ''' Sends an available presence carrying the current status and personal message, either
    ''' broadcast or, with toKey, to that one JID. After sending, it raises the status-change event
    ''' for the current user.
    ''' </summary>
    Public Shared Sub SendPresence(Optional ByVal toKey As String = "")
        Try
            Dim p As New protocol.client.Presence
            If Not String.IsNullOrEmpty(toKey) Then
                p.To = CreateJID(toKey)
            End If
            p.Type = OM.Packet.protocol.client.PresenceType.available
            p.Show = Client.UserStatus
            p.Status = Client.PersonalMessage
            Client.Send(p)
            UserServices.RaiseEvent_OnStatusChange(UserServices.GetCurrentUser())
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region
#Region "SpellCheck"
    ''' <summary>
    ''' Toggles spell checking in the chat tabs, then in every announcement form and every mail
    ''' form. An exception part-way stops the remaining forms from being toggled.
    ''' </summary>
    Public Shared Sub DoggleSpellCheck()
        Try
            ICHAT_TABS.DoggleSpellCheck()
            For Each key In AnnouncementForms.Keys
                AnnouncementForms(key).RaiseDoggleSpellCheck()
            Next
            For Each key In MailForms.Keys
                CType(MailForms(key), OM.Plugin.Details).RaiseDoggleSpellCheck()
            Next
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region
#Region "Tempgroup chat"
    ''' <summary>
    ''' Sends command 69 from the user's own JID with no recipient; ProcessTempGroupChat handles the
    ''' comma-separated room list that comes back.
    ''' </summary>
    Public Shared Sub RequestTempGroupChat()
        Try
            Dim msg As New protocol.client.Message
            msg.Type = protocol.client.MessageType.Normal
            msg.From = Client.MyJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 69)
            Client.Send(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Shared Sub ProcessTempGroupChat(ByVal m As OM.Packet.protocol.client.Message)
        Try
            If Not Client.Authenticated Then Exit Sub
            Dim chatrooms As String() = m.Body.Split(",")
            OMLOGDB.UpdateGroupChatExit(chatrooms)
            For Each gchatkey In chatrooms
                If ToDoTask.CheckTaskExists(gchatkey) OrElse GroupChatForms.Contains(gchatkey) Then Continue For
                Dim msg As New OM.Packet.protocol.client.Message
                Dim chatroomJid As New OM.Packet.Jid(gchatkey)
                msg.From = chatroomJid
                Dim x As New protocol.Element("x")
                x.Namespace = "http://jabber.org/protocol/muc#user"
                Dim z As New protocol.iq.Invite
                z.From = Client.MyJid
                z.Reason = String.Empty
                x.AddChild(z)
                msg.AddChild(x)
                ' "noneedpresence" travels with the queued invite, while SendAddingToGrupChat
                ' sends the presence directly on the next line.
                msg.SetAttribute("noneedpresence", "1")
                ToDoTask.Add(Client, gchatkey, msg, False, False, 0)
                SendAddingToGrupChat(gchatkey)
            Next
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Joins a group chat. The room is first marked as not exited in the local log, then a MUC
    ''' presence is sent to room/display-name. Local database lookups add the "rssinglechat" and
    ''' "owner" flags.
    ''' </summary>
    Private Shared Sub SendAddingToGrupChat(ByVal gchatkey As String)
        Try
            OMLOGDB.UpdateGroupChatExit(gchatkey, False)

            Dim p As New protocol.client.Presence
            Dim chatroomJid As New OM.Packet.Jid(gchatkey)
            chatroomJid.Resource = Client.Displayname
            p.To = chatroomJid
            p.AddChild(New protocol.Element("x") With {.Namespace = "http://jabber.org/protocol/muc"})
            p.SetAttribute("minify", "1")
            If OMLOGDB.GetIsRSSingleChat(gchatkey) Then
                p.SetAttribute("rssinglechat", 1)
            End If

            If OMLOGDB.AmOwnerOfGroupChat(gchatkey, Client.Displayname) Then
                p.SetAttribute("owner", "1")
            End If
            Client.Send(p)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sends command 108 from the user's own JID. The "rooms" attribute is added only when
    ''' GetChatRoomsKey returns something.
    ''' </summary>
    Public Shared Sub RequestActiveVoiceChat()
        Try
            Dim rooms As String = GetChatRoomsKey()
            Dim msg As OM.Packet.protocol.client.Message
            msg = New OM.Packet.protocol.client.Message
            msg.Type = protocol.client.MessageType.Normal
            msg.From = Client.MyJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 108)
            If Not String.IsNullOrEmpty(rooms) Then
                msg.SetAttribute("rooms", rooms)
            End If
            Client.Send(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replays active voice chats. The body is ';'-separated records, each '|'-separated as user,
    ''' key and an optional chat-room flag. Each record becomes a synthetic message (mt 2, cmd 56, K
    ''' = the key, R = 1) that is fed into ProcessMessage as if it had been received. A record with
    ''' fewer than two fields throws, and the catch ends processing of the remaining records.
    ''' </summary>
    Private Shared Sub ProcessActiveVoiceChat(ByVal m As OM.Packet.protocol.client.Message)
        Try
            If Not Client.Authenticated OrElse String.IsNullOrEmpty(m.Body) Then Exit Sub
            Dim usersStatusRecords As String() = m.Body.Split(";")
            For Each userStatus In usersStatusRecords
                Dim userStatusRecord As String()
                Dim roomStatusRecord As String()
                If String.IsNullOrEmpty(userStatus) Then Continue For

                userStatusRecord = userStatus.Split("|")
                Dim isChatRoom As Boolean = userStatusRecord(1).Contains("conference.")
                Dim toUserID = UserID(userStatusRecord(0))

                Dim msg As New OM.Packet.protocol.client.Message

                If isChatRoom Then
                    Dim displayName As String = String.Empty
                    ' If the user is unknown, the resource falls back to an empty display name.
                    Dim userRecord As User = UserCollection.GetUser(toUserID)

                    If userRecord IsNot Nothing Then
                        displayName = userRecord.Name
                    End If
                    roomStatusRecord = userStatusRecord(1).Split("^")
                    msg.Type = protocol.client.MessageType.Chat
                    msg.From = CreateJID(roomStatusRecord(0), displayName)
                    If userStatusRecord.Length > 2 AndAlso userStatusRecord(2).Equals("1") Then
                        msg.SetAttribute("chatroom", "1")
                    End If
                Else
                    msg.Type = protocol.client.MessageType.Normal
                    msg.From = CreateJID(userStatusRecord(0))
                End If

                msg.SetAttribute("mt", 2)
                msg.SetAttribute("cmd", 56)
                msg.SetAttribute("K", userStatusRecord(1))
                msg.SetAttribute("R", "1")
                ProcessMessage(Client, msg)
            Next
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub


#End Region

End Class
