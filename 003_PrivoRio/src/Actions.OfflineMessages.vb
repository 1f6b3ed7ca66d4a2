' Replays locally queued outgoing work after the client connects and keeps in-memory user state in
' step with the server. SendOfflineMsgFromDB reads the stored offline rows, re-logs edited ones as
' unread, then sends each row as a reaction, vote, group or one-to-one message, announcement, mail
' or file transfer. Each row is deleted only after its send call returns. The method then flushes
' stored read, acknowledgement and starred-message reports. ProcessUserPresence expands one bulk
' presence message into individual presences, and UpdateUsersRank recomputes user ranks at most
' once per week and pushes them onto the loaded users through AssignUsersRank.
Imports OM.Client
Imports OM.File
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.User
Imports OM.Common

Partial Friend NotInheritable Class Actions
    ''' <summary>
    ''' Records the device named in the message body on the sending user. A sender not found in
    ''' UserCollection, or an empty body, leaves the user unchanged. A sender id that fails the Long
    ''' conversion is caught and only logged.
    ''' </summary>
    Public Shared Sub ResponseActiveDevice(ByVal m As Message)
        Try
            Dim u = UserCollection.GetUser(CType(m.From.User, Long))
            If u Is Nothing OrElse String.IsNullOrEmpty(m.Body) Then Exit Sub
            u.ActiveDevice = m.Body
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Re-writes every edited offline message as a user-log row flagged unread, so the edit is
    ''' shown as unread locally. Each row is converted with ParseOfflineLogToDTOLog before the flag
    ''' is set. All rows go to InsertUserLogTable in one call. A list with no edited rows, or a
    ''' failing insert, writes nothing and is only logged.
    ''' </summary>
    Private Shared Sub ReUpdateEditedOfflineMessage(ByVal msgLogLst As List(Of OfflineMessage))
        Try
            Dim editMessageLst = (From m In msgLogLst
                                  Where m.IsEdit = True).ToList

            If editMessageLst Is Nothing OrElse editMessageLst.Count = 0 Then Exit Sub
            Dim updateMessageIsUnreadLogLst As New List(Of UserLog)
            Dim ul As UserLog
            For Each m In editMessageLst
                ul = ParseOfflineLogToDTOLog(m)
                ul.IsUnread = True
                updateMessageIsUnreadLogLst.Add(ul)
            Next

            If updateMessageIsUnreadLogLst.Count > 0 Then
                OMLOGDB.InsertUserLogTable(updateMessageIsUnreadLogLst)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sends each queued offline row, then reports stored read receipts. A row is removed with
    ''' DeleteOfflineMsg only after its send call has returned. If a send throws, the per-row Catch
    ''' logs it and the row stays queued for the next call. Rows skipped by Continue For also stay
    ''' queued.
    ''' </summary>
    Public Shared Sub SendOfflineMsgFromDB(ByVal userid As Integer)
        Dim msgList As New List(Of OfflineMessage)
        Try
            Dim ofmsgList As List(Of OfflineMessage) = OMLOGDB.GetOfflineMsg(userid)
            If ofmsgList IsNot Nothing Then
                msgList.AddRange(ofmsgList)
                ' Edited rows are re-logged as unread before any row is sent. This runs on the
                ' original list, so it is not affected by rows the loop later skips.
                ReUpdateEditedOfflineMessage(ofmsgList)
            End If

            If msgList IsNot Nothing Then
                For Each offlinemsg As OfflineMessage In msgList
                    Try
                        Dim message As Message
                        ' The log table name is derived from the row's creation time. For reaction
                        ' and vote rows, a non-empty Subject overrides it.
                        Dim tblname As String = OMLOGDB.CTableName(offlinemsg.CreatedTime)
                        Dim username As String, jkey As Jid
                        Dim rsid As Long = 0
                        Dim u As LUser = Nothing

                        ' Chat-room rows, and rows with no user id, are addressed by ToName with
                        ' this client's display name as the resource. Only chat rooms look up a
                        ' remote server id. A row with user id 0 that is not a chat room keeps
                        ' rsid 0 and leaves u as Nothing.
                        If offlinemsg.IsChatRoom OrElse offlinemsg.UserID = 0 Then
                            username = offlinemsg.ToName
                            If offlinemsg.IsChatRoom Then rsid = OMDB.GetChatRoomRemoteServerID(username)
                            jkey = New Jid(String.Format("{0}/{1}", offlinemsg.ToName, ExClient.Client.Displayname))
                        Else
                            u = UserCollection.GetUser(offlinemsg.UserID)
                            If u Is Nothing Then
                                ' A row whose user is no longer known is skipped and stays
                                ' queued.
                                Continue For
                            End If
                            jkey = u.JKey
                        End If
                        If offlinemsg.IsReactMessage Then

                            If Not String.IsNullOrEmpty(offlinemsg.Subject) Then tblname = offlinemsg.Subject
                            SendReactMessage(jkey, offlinemsg.MessageID, offlinemsg.Message, tblname, False, offlinemsg.IsChatRoom, rsid, offlinemsg.CreatedTime, True)
                            ' A reaction row is deleted as soon as SendReactMessage returns. The
                            ' unread, file and announcement flags are never examined for it.
                            OMLOGDB.DeleteOfflineMsg(offlinemsg)
                        ElseIf Not String.IsNullOrEmpty(offlinemsg.ActionType) Then

                            If Not String.IsNullOrEmpty(offlinemsg.Subject) Then tblname = offlinemsg.Subject
                            ' Only "VOTED" is handled. A row with any other ActionType sends
                            ' nothing and is not deleted, so it is met again on every later run.
                            Select Case offlinemsg.ActionType
                                Case "VOTED"
                                    SendVoteMessage(jkey, offlinemsg.MessageID, offlinemsg.Message, tblname, offlinemsg.IsChatRoom, rsid, offlinemsg.CreatedTime, True)
                                    OMLOGDB.DeleteOfflineMsg(offlinemsg)
                            End Select
                        Else

                            message = New Message()
                            ' The message id is added to OFFLINE_FILE_LIST before the branch is
                            ' chosen. Text rows are therefore listed as well as file rows.
                            OFFLINE_FILE_LIST.Add(offlinemsg.MessageID)
                            message.SetAttribute("dt", StringHelper.UTCFormatDate(offlinemsg.CreatedTime))
                            Dim isretry As Boolean = False
                            ' IsRetryFile is nullable. Nothing counts as not a retry.
                            If offlinemsg.IsRetryFile IsNot Nothing Then isretry = offlinemsg.IsRetryFile
                            If offlinemsg.IsChatRoom Then
                                ' A positive remote server id marks the room as online for the
                                ' file transfer below.
                                Dim isOnline As Boolean = (rsid > 0)
                                If ICHAT_TABS.IsGroupChatFormExsits(username) Then

                                    Dim f = ICHAT_TABS.GetGroupChatForm(username)
                                    ' An open group chat window is told the message has been
                                    ' delivered, so its display updates without waiting for the
                                    ' server.
                                    f.SetServerDeliveredMessage(ICHAT_TABS.GetExtendsArg(f, username), offlinemsg.MessageID, False)
                                End If
                                OMLOGDB.UpdateUnreadMessage(OMLOGDB.CTableName(offlinemsg.CreatedTime), 0, offlinemsg.MessageID, False)
                                If offlinemsg.IsFile Then

                                    Dim ft As New FileTransfer()
                                    ft.Init(jkey, offlinemsg.FilePath, "", offlinemsg.FileMode, "", True, "", "", 1, offlinemsg.MessageID, True, offlinemsg.SID, False, "", "", "", "", isretry, False, False, False, False, False, False, False, #1/1/1900#, "", "", offlinemsg.FileDescription, False, "", False, isOnline, False, False, False, "", "", False, 0)
                                    System.Windows.Forms.Application.DoEvents()
                                Else

                                    message.Type = MessageType.groupchat
                                    message.To = jkey
                                    message.Body = offlinemsg.Message
                                    message.Id = offlinemsg.MessageID
                                    ' The offline and chatroom attributes mark this as a replayed
                                    ' group message. The remote server pair is added only when
                                    ' rsid is positive.
                                    message.SetAttribute("offline", "1")
                                    message.SetAttribute("chatroom", "1")
                                    If rsid > 0 Then
                                        message.SetAttribute("remoteserver", "1")
                                        message.SetAttribute("rsid", rsid)
                                    End If

                                    If offlinemsg.IsAcknowledgement = True Then
                                        message.SetAttribute("ack", "1")
                                    End If
                                    ' An edited row is sent as a replacement of its original id,
                                    ' not as a new message id.
                                    If offlinemsg.IsEdit Then
                                        message.XReplace = New advanced.MessageReplace()
                                        message.XReplace.Id = offlinemsg.MessageID
                                    Else
                                        message.Id = offlinemsg.MessageID
                                    End If

                                    If Not String.IsNullOrEmpty(offlinemsg.ReplyMessageID) Then
                                        message.SetAttribute("rid", offlinemsg.ReplyMessageID)
                                    End If

                                    ' mtable carries the row's day table name, so the receiver can
                                    ' locate the message log.
                                    message.SetAttribute("mtable", OMLOGDB.CTableName(offlinemsg.CreatedTime))
                                    ExClient.Client.Send(message)
                                End If
                                OMLOGDB.DeleteOfflineMsg(offlinemsg)
                            Else
                                ' Announcements and mail go to the row's Serverkey rather than to
                                ' a user Jid. A new unique packet id is generated, and the stored
                                ' id travels in the messageid attribute.
                                If offlinemsg.IsAnnouncement = True OrElse offlinemsg.IsMail = True Then
                                    If offlinemsg.IsFile Then
                                        Dim ft As New FileTransfer()
                                        ft.Init(New Jid(offlinemsg.Subject), offlinemsg.FilePath, offlinemsg.Format, True, offlinemsg.MessageID, False, offlinemsg.ToName, offlinemsg.Message, 1, "", True, "", False, "", "", "", "", False, False, False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, False, False, False, False, "", "", False, 0)
                                    Else
                                        message.Type = MessageType.normal
                                        message.Body = offlinemsg.Message
                                        message.Id = Func.GetUniqueAlphaNumericID()
                                        ' MType selects between the two mt codes.
                                        If offlinemsg.MType Then
                                            message.SetAttribute("mt", 13)
                                        Else
                                            message.SetAttribute("mt", 3)
                                        End If
                                        message.SetAttribute("cmd", Command.message)
                                        message.SetAttribute("dest", offlinemsg.ToName)
                                        message.SetAttribute("messageid", offlinemsg.MessageID)
                                        message.SetAttribute("pluginid", offlinemsg.Plugin)
                                        message.SetAttribute("to", offlinemsg.Serverkey)
                                        message.To = New Jid(offlinemsg.Serverkey)

                                        ' Mail carries its recipients, creation date, subject,
                                        ' priority and cc list. The announcement branch carries
                                        ' only the attached files, the "A" mail marker and the
                                        ' auto-close flag.
                                        If offlinemsg.IsMail = True Then
                                            message.SetAttribute("tou", offlinemsg.Format)
                                            message.SetAttribute("files", offlinemsg.FilesAttached)
                                            message.SetAttribute("mdate", StringHelper.UTCFormatDate(OM.Common.Modcommon.CToDateTime(offlinemsg.CreatedTime)))
                                            message.SetAttribute("mail", "")
                                            message.SetAttribute("sub", offlinemsg.Subject)
                                            message.SetAttribute("pry", offlinemsg.Priority)
                                            message.SetAttribute("cc", offlinemsg.CCusers)
                                        Else

                                            message.SetAttribute("files", offlinemsg.FilesAttached)
                                            message.SetAttribute("mail", "A")
                                            message.SetAttribute("close", offlinemsg.AutoClose)
                                        End If
                                        message.From = ExClient.Client.MyJid
                                        ExClient.Client.Send(message)
                                    End If
                                    OMLOGDB.DeleteOfflineMsg(offlinemsg)
                                Else
                                    ' One-to-one file rows end here through Continue For, whatever
                                    ' the outcome. A row whose user is unknown, for example user
                                    ' id 0 outside a chat room, is never sent and never deleted.
                                    If offlinemsg.IsFile Then
                                        ' A file that no longer exists on disk is not sent
                                        ' and stays queued.
                                        If IO.File.Exists(offlinemsg.FilePath) AndAlso u IsNot Nothing Then
                                            Dim f As ChatMaster = Nothing
                                            If ICHAT_TABS.IsChatFormExsits(u.Key) Then
                                                f = ICHAT_TABS.GetChatForm(u.Key)
                                            End If
                                            System.Windows.Forms.Application.DoEvents()

                                            'Send a file
                                            Dim ft As New FileTransfer(), filepath As String = offlinemsg.FilePath, filemode As Boolean, isshowtab As Boolean = True, isdirect As Boolean = False
                                            Dim ea = ICHAT_TABS.GetExtendsArg(f, u.Key)

                                            ' A path with no extension is treated as a folder and
                                            ' combined with the stored file name, and the stored
                                            ' FileMode is used. A path with an extension is sent
                                            ' directly, and filemode stays False.
                                            If String.IsNullOrEmpty(IO.Path.GetExtension(filepath)) Then
                                                filepath = IO.Path.Combine(filepath, offlinemsg.FileName)
                                                filemode = offlinemsg.FileMode
                                            Else
                                                isdirect = True

                                                ' When the user's chat window is already open, the
                                                ' direct transfer does not open another tab.
                                                If f IsNot Nothing Then
                                                    isshowtab = False
                                                End If
                                            End If

                                            ft.Init(u.JKey, filepath, "", filemode, "", False, "", "", 1, offlinemsg.MessageID, isshowtab, offlinemsg.SID, False, "", "", "", "", isretry, False, True, False, False, False, False, False, #1/1/1900#, "", "", offlinemsg.FileDescription, False, "", False, False, False, False, False, "", "", False, 0)

                                            If isdirect AndAlso f IsNot Nothing Then
                                                Dim fw As New FileWorker(f, ea, ft, "", False, #1/1/1900#)
                                            End If

                                            System.Windows.Forms.Application.DoEvents()
                                            OMLOGDB.DeleteOfflineMsg(offlinemsg)
                                        End If
                                        Continue For
                                    End If

                                    ' A one-to-one text row is sent only when it is still flagged
                                    ' unread and its user is known. Other rows stay queued.
                                    If offlinemsg.IsUnread Then
                                        If u IsNot Nothing Then
                                            ' The client is marked active before the chat message
                                            ' is sent.
                                            ExClient.Client.IsActive = True
                                            message.Type = MessageType.chat
                                            message.To = u.JKey
                                            message.Body = offlinemsg.Message
                                            If offlinemsg.IsAcknowledgement = True Then message.SetAttribute("ack", "1")

                                            If offlinemsg.IsEdit Then
                                                message.XReplace = New advanced.MessageReplace()
                                                message.XReplace.Id = offlinemsg.MessageID
                                            Else
                                                message.Id = offlinemsg.MessageID
                                            End If
                                            If Not String.IsNullOrEmpty(offlinemsg.ReplyMessageID) Then
                                                message.SetAttribute("rid", offlinemsg.ReplyMessageID)
                                            End If
                                            message.SetAttribute("mtable", OMLOGDB.CTableName(offlinemsg.CreatedTime))
                                            ExClient.Client.Send(message)
                                            OMLOGDB.DeleteOfflineMsg(offlinemsg)
                                            System.Windows.Forms.Application.DoEvents()
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        Func.LogData("SendOfflineMsgfromdb-For", ex)
                    End Try
                    ' Sends are spaced 100 ms apart, so ten sent rows add about one second. Rows
                    ' that leave through Continue For skip this pause.
                    System.Threading.Thread.Sleep(100)
                Next
            End If

            ' Stored read, acknowledgement and starred reports are sent only by a client that is
            ' not a peer client.
            If Not ExClient.Client.IsPeerClient Then
                Dim offlineList = OMLOGDB.GetOfflineReadMessageIds()
                If offlineList IsNot Nothing AndAlso offlineList.Count > 0 Then
                    Dim sb As New System.Text.StringBuilder()
                    Dim lastUserID As Long, lastTableName As String

                    For Each messageoffline In offlineList
                        Dim isChatroom As Boolean = False
                        ' The three nullable flags are set to False when missing, so the If tests
                        ' below never compare Nothing.
                        If messageoffline.IsAcknowledge Is Nothing Then messageoffline.IsAcknowledge = False
                        If messageoffline.IsAcknowledged Is Nothing Then messageoffline.IsAcknowledged = False
                        If messageoffline.IsChatRoom Is Nothing Then messageoffline.IsChatRoom = False

                        Dim j As Jid = Nothing
                        ' Type "SR" rows send a starred-message deletion carrying the row's user,
                        ' group key and read date. The acknowledgement flags are not checked for
                        ' these rows.
                        If messageoffline.Type = "SR" Then
                            StarredMessagesHelper.SendDeleteStarredMessage(messageoffline.MessageID, messageoffline.UserID, messageoffline.GroupChatKey, messageoffline.MessageReadDate)
                        ElseIf messageoffline.IsAcknowledge Then
                            ' A positive user id addresses the report to that user's Jid.
                            ' Otherwise the group chat key is used, and the chatroom argument is
                            ' True exactly when the row's IsChatRoom is False.
                            If messageoffline.UserID > 0 Then
                                Dim u = UserCollection.GetUser(messageoffline.UserID)
                                If u IsNot Nothing Then
                                    j = u.JKey
                                End If
                            Else
                                j = New Jid(messageoffline.GroupChatKey)
                                isChatroom = If(messageoffline.IsChatRoom = False, True, False)
                            End If

                            MessageAcknowledgement.SendAcknowledgeReport(j, messageoffline.MessageID, messageoffline.TableName, False, isChatroom, messageoffline.IsChatRoom, 0)
                        ElseIf messageoffline.IsAcknowledged Then

                            If messageoffline.UserID > 0 Then
                                Dim u = UserCollection.GetUser(messageoffline.UserID)
                                If u IsNot Nothing Then
                                    j = u.JKey
                                End If
                            Else
                                j = New Jid(messageoffline.GroupChatKey)
                                isChatroom = If(messageoffline.IsChatRoom = False, True, False)
                            End If

                            MessageAcknowledgement.SendAcknowledgedReport(j, messageoffline.MessageID, messageoffline.TableName, False, False, messageoffline.IsChatRoom, 0)
                        Else
                            ' Rows are batched into one displayed report per run of rows. A
                            ' batch is sent when the user or the table differs from the
                            ' previous row. For example, rows (5,T1,a), (5,T1,b), (7,T2,c)
                            ' send "a,b" to user 5 under T1, then "c" to user 7. A row that
                            ' changes only the user or only the table also starts a new batch.
                            If lastUserID <> messageoffline.UserID OrElse lastTableName <> messageoffline.TableName Then
                                ' The trailing comma is dropped before the batch is sent. A
                                ' previous user who is not in UserCollection gets no report, and
                                ' that batch is discarded.
                                If sb.Length > 0 Then
                                    sb.Remove(sb.Length - 1, 1)
                                    Dim lastUser = UserCollection.GetUser(lastUserID)
                                    If lastUser IsNot Nothing Then
                                        MessageAcknowledgement.SendDisplayedReport(lastUser.JKey, sb.ToString, lastTableName, False, False)
                                    End If
                                End If
                                ' Each batch starts with a fresh builder, so ids from different
                                ' users or tables never mix.
                                sb = New System.Text.StringBuilder()
                            End If
                            sb.Append(messageoffline.MessageID).Append(",")
                            ' These values start unset. The first displayed row therefore appends
                            ' to an empty builder, and nothing is flushed before it.
                            lastUserID = messageoffline.UserID : lastTableName = messageoffline.TableName
                        End If
                    Next
                    ' The last batch never meets a differing row inside the loop, so it is flushed
                    ' here.
                    If sb.Length > 0 Then
                        sb.Remove(sb.Length - 1, 1)
                        Dim lastUser = UserCollection.GetUser(lastUserID)
                        If lastUser IsNot Nothing Then
                            MessageAcknowledgement.SendDisplayedReport(lastUser.JKey, sb.ToString, lastTableName, False, False)
                        End If
                    End If
                    ' All stored read ids are deleted once the loop finishes, including those
                    ' whose user was not found. If anything above throws, the outer Catch skips
                    ' this deletion, and the reports are sent again next time.
                    OMLOGDB.DeleteOfflineReadMessageIds()
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Expands one bulk presence message into individual presences and passes each to
    ''' ProcessPresence. The body holds entries separated by "|", and each entry holds fields
    ''' separated by "^": jid, show, status and photo, then optional nid and tclient. For example,
    ''' "u1^F^busy&gt;P&gt;now^" yields an unavailable, invisible presence from u1 with the status
    ''' "busy|now" and no photo.
    ''' </summary>
    Public Shared Sub ProcessUserPresence(ByVal m As Message)
        Try
            If Not ExClient.Client.IsRosterEnd Then
                ToDoTask.Add(ExClient.Client, "UserPresence", m, False, False, 0)
                Exit Sub
            End If

            Dim items As String() = m.Body.Split("|"c), splitData As String(), userpresence As Presence, sid = m.GetAttribute("sid")
            Dim minify = m.HasAttribute("minify")
            Dim issyncpersonalmesage As Boolean = m.HasAttribute("syncpersonalmessage")
            ' IsUsersLoaded stays False while the entries are processed. The second Try sets it
            ' back to True even when parsing throws.
            ExClient.Client.IsUsersLoaded = False

            For Each item As String In items
                splitData = item.Split("^"c)
                userpresence = New Presence()
                userpresence.From = Modcommon.CreateJID(splitData(0))
                userpresence.[To] = m.To

                ' "F" means offline. Any other value is parsed as a show type. A value that fails
                ' to parse is swallowed and leaves ShowType.NONE.
                If splitData(1).Equals("F") Then
                    userpresence.Type = PresenceType.unavailable
                    userpresence.Show = ShowType.invisible
                Else
                    userpresence.Type = PresenceType.available
                    userpresence.Show = ShowType.NONE
                    Try
                        If Not String.IsNullOrEmpty(splitData(1)) Then
                            userpresence.Show = Modcommon.ToShowType(splitData(1))
                        End If
                    Catch ex As Exception

                    End Try
                End If
                userpresence.SetAttribute("bulk", "1")
                If issyncpersonalmesage Then userpresence.SetAttribute("syncpersonalmessage", "1")

                ' An entry with fewer than four fields throws here or just below. That ends the
                ' whole loop through the outer Catch, and the remaining entries are not processed.
                userpresence.Status = PresenceReverseReplaceData(splitData(2))
                If Not String.IsNullOrEmpty(sid) Then userpresence.SetAttribute("sid", sid)
                If Not String.IsNullOrEmpty(splitData(3)) Then
                    Dim photo As New OM.Packet.protocol.x.VcardUpdate
                    photo.Photo = splitData(3)
                    userpresence.AddChild(photo)
                End If
                ' The nid and tclient fields are read only when IP ranges are enabled and the
                ' entry is long enough to hold them.
                If IS_ENABLED_IP_RANGE Then
                    If splitData.Length > 4 Then
                        userpresence.SetAttribute("nid", splitData(4))
                        If splitData.Length > 5 Then userpresence.SetAttribute("tclient", splitData(5))
                    End If
                End If
                Actions.ProcessPresence(ExClient.Client, userpresence)
            Next
            ' After all presences are applied, users are written to the database, but only when
            ' the server-version flag is set.
            If Modcommon.Is_Above_1_9_25_Server Then AddUsersToDB()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Try
            ExClient.Client.IsUsersLoaded = True
            frmUsers.ChangeGridRowCount()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Undoes the escaping of the two delimiter characters that the bulk presence format uses.
    ''' "&gt;K&gt;" becomes "^" and "&gt;P&gt;" becomes "|", so "a&gt;K&gt;b" becomes "a^b". Nothing
    ''' becomes an empty string.
    ''' </summary>
    Public Shared Function PresenceReverseReplaceData(ByVal msg As String) As String
        If msg Is Nothing Then Return String.Empty
        Return msg.Replace(">K>", "^").Replace(">P>", "|")
    End Function
    ''' <summary>
    ''' Copies the ranks stored in OMDB onto the matching in-memory users. A user not in
    ''' UserCollection is skipped. A rank that is Nothing or zero leaves that user's current rank
    ''' unchanged.
    ''' </summary>
    Public Shared Sub AssignUsersRank()
        Try
            Dim rankuserlist = OMDB.GetRankUserList
            If rankuserlist Is Nothing OrElse rankuserlist.Count = 0 Then Exit Sub
            Dim u As LUser
            For Each ru As DTO.User In rankuserlist
                u = UserCollection.GetUser(ru.ServerUserID)
                If u IsNot Nothing Then
                    If ru.Rank IsNot Nothing AndAlso ru.Rank <> 0 Then
                        u.Rank = ru.Rank
                    End If
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes user ranks when the stored update date is missing or more than six days old. For
    ''' example, a date seven days ago gives a DateDiff of 7, so ranks update. Six days gives 6 and
    ''' the method exits. The chat-room message date is updated on every call, before this check.
    ''' </summary>
    Public Shared Sub UpdateUsersRank()
        Try
            If OMDB Is Nothing Then Exit Sub
            ChatRoom.UpdateChatroomMessageDate()
            Dim udateddate = OMDB.GetSettingsValue("UserRankUpdatedDate", "", False)
            Dim isUpdateReq As Boolean
            If Not String.IsNullOrEmpty(udateddate) Then
                Dim d = OM.Common.Modcommon.ToDateTime(udateddate)
                If DateAndTime.DateDiff(DateInterval.Day, d, Now.Date) > 6 Then isUpdateReq = True
            Else
                isUpdateReq = True
            End If
            If Not isUpdateReq Then Exit Sub
            Dim ranklist = OMLOGDB.GetUsersRank()
            ' An empty rank list exits before the date is saved, so the next call tries again.
            If ranklist Is Nothing OrElse ranklist.Count = 0 Then Exit Sub
            ' The ranks are saved first, then the date. AssignUsersRank then reads the saved ranks
            ' back onto the users, and a tag request follows.
            OMDB.UpdateRank(ranklist)
            OMDB.SaveSettingstoDB("UserRankUpdatedDate", OMLOGDB.ConvertDate(Now))
            AssignUsersRank()
            TagFunc.RequestTag()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
