' Replays the locally queued offline items once the client can send again, and handles bulk
' presence, user ranking, device info and chat room keys. SendOfflineMsgFromDB reads the offline
' store, routes each record by kind to reactions, votes, group chat, announcements, mail, file
' transfers or plain chats, and deletes each record once it is handled. It then flushes stored
' read and acknowledgement receipts, batching displayed reports. ProcessUserPresence waits until
' the roster has ended and then feeds each presence to ProcessPresence. UpdateUsersRank stores
' fresh ranks before AssignUsersRank copies them onto the loaded users.
Imports OM.Common.Func
Imports OM.Common.Modcommon
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.x
Imports OM.Common
Imports OM.File
Imports OM.Plugin

Partial NotInheritable Class Actions

    ''' <summary>
    ''' Sends every queued offline record for the given user. A record is removed from the store
    ''' only on the paths that call DeleteOfflineMsg, so a skipped record stays queued for the next
    ''' call. Receipt flushing runs after the message loop and is skipped for peer clients.
    ''' </summary>
    Public Shared Sub SendOfflineMsgFromDB(ByVal userid As Integer)
        Dim lstMsg As New List(Of OM.OMDB.DTO.OfflineMessage)
        Try
            Dim lst = Modcommon.OMLOGDB.GetOfflineMsg(userid)
            If lst IsNot Nothing Then
                lstMsg.AddRange(lst)
                ReUpdateEditedOfflineMessage(lst)
            End If
            If lstMsg IsNot Nothing Then
                For Each msg In lstMsg
                    Try
                        ' The log table name comes from the record's creation time. Reaction and
                        ' action records use their Subject as the table name instead, when it is
                        ' set.
                        Dim strTable As String = Modcommon.OMLOGDB.CTableName(msg.CreatedTime)
                        Dim ui As LUser = Nothing
                        Dim gname As String
                        Dim remoteserverId As Long = 0
                        Dim m As Message
                        Dim fReTry As Boolean = False
                        Dim msgJid As Jid
                        ' Chat rooms, and records with no user id, are addressed by room name with
                        ' the client's display name as the resource, so room "r1" and display name
                        ' "me" give "r1/me". A chat room's remote server id is looked up here and
                        ' stays 0 otherwise.
                        If msg.IsChatRoom OrElse msg.UserID = 0 Then
                            gname = msg.ToName
                            If msg.IsChatRoom Then
                                remoteserverId = Modcommon.OMDB.GetChatRoomRemoteServerID(gname)
                            End If
                            msgJid = New Jid(String.Format("{0}/{1}", msg.ToName, Client.Displayname))
                        Else
                            ui = UserCollection.GetUser(msg.UserID)
                            ' A record whose user is not in the loaded collection is skipped and
                            ' stays queued.
                            If ui Is Nothing Then Continue For
                            msgJid = ui.JKey
                        End If
                        If msg.IsReactMessage Then
                            If Not String.IsNullOrEmpty(msg.Subject) Then strTable = msg.Subject
                            SendReactMessage(msgJid, msg.MessageID, msg.Message, strTable, False, msg.IsChatRoom, remoteserverId, msg.CreatedTime, True)
                            Modcommon.OMLOGDB.DeleteOfflineMsg(msg)
                            Continue For
                        ElseIf Not String.IsNullOrEmpty(msg.ActionType) Then
                            If Not String.IsNullOrEmpty(msg.Subject) Then strTable = msg.Subject
                            Select Case msg.ActionType
                                Case "VOTED"
                                    SendVoteMessage(msgJid, msg.MessageID, msg.Message, strTable, msg.IsChatRoom, remoteserverId, msg.CreatedTime, True)
                                    Modcommon.OMLOGDB.DeleteOfflineMsg(msg)
                            End Select
                            Continue For
                        Else

                            m = New Message
                            ' Every record that reaches this branch has its id recorded in
                            ' OFFLINE_FILE_LIST, including text and announcement records.
                            OFFLINE_FILE_LIST.Add(msg.MessageID)

                            ' The original creation time goes on the outgoing message as "dt". The
                            ' announcement and chat branches below reuse this same message object.
                            m.SetAttribute("dt", StringHelper.UTCFormatDate(msg.CreatedTime))
                            If msg.IsRetryFile IsNot Nothing Then fReTry = msg.IsRetryFile

                            If msg.IsChatRoom Then
                                ' The remote server flag is passed to file transfers only as a
                                ' Boolean. Text messages carry the numeric id in "rsid".
                                Dim bRsid As Boolean = remoteserverId > 0
                                ' An open group chat window is marked as server delivered for this
                                ' message id before anything is sent.
                                If Modcommon.ICHAT_TABS.IsGroupChatFormExsits(gname) Then
                                    Dim form = Modcommon.ICHAT_TABS.GetGroupChatForm(gname)
                                    form.SetServerDeliveredMessage(Modcommon.ICHAT_TABS.GetExtendsArg(form, gname), msg.MessageID, False)
                                End If
                                ' The unread state for this message id is cleared in the table for
                                ' its creation time.
                                Modcommon.OMLOGDB.UpdateUnreadMessage(Modcommon.OMLOGDB.CTableName(msg.CreatedTime), 0, msg.MessageID, False)
                                If msg.IsFile Then
                                    Dim ft As New FileTransfer
                                    ft.Init(msgJid, msg.FilePath, "", msg.FileMode, "", True, "", "", 1, msg.MessageID,
                                            True, msg.SID, False, "", "", "", "", fReTry, False, False,
                                            False, False, False, False, False, #1/1/1900#, "", "", msg.FileDescription, False,
                                            "", False, bRsid, False, False, False, "", "", False, 0)
                                    ' Pumps the UI queue so the transfer just started can update
                                    ' the interface while the loop keeps going.
                                    Application.DoEvents()
                                Else

                                    m.Type = MessageType.groupchat
                                    m.To = msgJid
                                    m.Body = msg.Message
                                    m.Id = msg.MessageID
                                    m.SetAttribute("offline", "1")
                                    m.SetAttribute("chatroom", "1")
                                    If remoteserverId > 0 Then
                                        m.SetAttribute("remoteserver", "1")
                                        m.SetAttribute("rsid", remoteserverId)
                                    End If
                                    ' IsAcknowledgement is nullable, so a missing value is treated
                                    ' as no acknowledgement request.
                                    If msg.IsAcknowledgement IsNot Nothing AndAlso msg.IsAcknowledgement = True Then
                                        m.SetAttribute("ack", "1")
                                    End If
                                    ' An edited message carries its id inside a replace element,
                                    ' which marks it as a correction of that id rather than a new
                                    ' message.
                                    If msg.IsEdit = True Then
                                        m.XReplace = New MessageReplace With {.Id = msg.MessageID}
                                    Else
                                        m.Id = msg.MessageID
                                    End If
                                    If Not String.IsNullOrEmpty(msg.ReplyMessageID) Then
                                        m.SetAttribute("rid", msg.ReplyMessageID)
                                    End If
                                    m.SetAttribute("mtable", Modcommon.OMLOGDB.CTableName(msg.CreatedTime))
                                    Client.Send(m)
                                End If
                                ' The chat room record is deleted whether a file transfer was
                                ' started or a text was sent.
                                Modcommon.OMLOGDB.DeleteOfflineMsg(msg)
                            Else
                                ' Announcements and mail go to the record's server key, not to a
                                ' user. Attached files are sent as a transfer addressed to the
                                ' Subject.
                                If msg.IsAnnouncement = True OrElse msg.IsMail = True Then
                                    If msg.IsFile = True Then
                                        Dim ft As New FileTransfer
                                        ft.Init(New Jid(msg.Subject), msg.FilePath, msg.Format, True,
                                                msg.MessageID, False, msg.ToName, msg.Message, 1, "",
                                                True, "", False, "", "", "", "", False, False, False,
                                                False, False, False, False, False, #1/1/1900#, "", "", "", False,
                                                "", False, False, False, False, False, "", "", False, 0)
                                    Else
                                        m.Type = MessageType.announcement
                                        m.Body = msg.Message
                                        ' The announcement gets a fresh packet id. The stored
                                        ' message id travels in the "messageid" attribute instead.
                                        m.Id = OM.Common.Func.GetUniqueAlphaNumericID()
                                        ' An MType of True gives mt 13, and anything else gives mt
                                        ' 3.
                                        If msg.MType = True Then
                                            m.SetAttribute("mt", 13)
                                        Else
                                            m.SetAttribute("mt", 3)
                                        End If
                                        m.SetAttribute("cmd", 8)
                                        m.SetAttribute("dest", msg.ToName)
                                        m.SetAttribute("messageid", msg.MessageID)
                                        m.SetAttribute("pluginid", msg.Plugin)
                                        m.SetAttribute("to", msg.Serverkey)
                                        m.To = New Jid(msg.Serverkey)
                                        ' Mail adds recipients, date, subject, priority and CC
                                        ' attributes, with "mail" set to empty. An announcement
                                        ' instead sets "mail" to "A" and adds its auto close
                                        ' value.
                                        If msg.IsMail = True Then
                                            m.SetAttribute("tou", msg.Format)
                                            m.SetAttribute("files", msg.FilesAttached)
                                            m.SetAttribute("mdate", StringHelper.UTCFormatDate(OM.Common.Modcommon.CToDateTime(msg.CreatedTime)))
                                            m.SetAttribute("mail", "")
                                            m.SetAttribute("sub", msg.Subject)
                                            m.SetAttribute("pry", msg.Priority)
                                            m.SetAttribute("cc", msg.CCusers)
                                        Else
                                            m.SetAttribute("files", msg.FilesAttached)
                                            m.SetAttribute("mail", "A")
                                            m.SetAttribute("close", msg.AutoClose)
                                        End If
                                        m.From = Client.MyJid
                                        Client.Send(m)
                                    End If
                                    Modcommon.OMLOGDB.DeleteOfflineMsg(msg)
                                ElseIf msg.IsFile = True Then
                                    ' A file that no longer exists on disk is not sent and
                                    ' stays queued.
                                    If System.IO.File.Exists(msg.FilePath) = False Then Continue For
                                    ' A file record with no user (user id 0, not a chat room) is
                                    ' skipped and stays queued.
                                    If ui Is Nothing Then Continue For
                                    Dim ichat As ChatMaster
                                    If ICHAT_TABS.IsChatFormExsits(ui.Key) = True Then
                                        ichat = ICHAT_TABS.GetChatForm(ui.Key)
                                    End If
                                    Application.DoEvents()
                                    Dim ft As New FileTransfer
                                    msgJid = ui.JKey
                                    Dim strFilePath As String = msg.FilePath
                                    Dim blnChatForm As Boolean = True
                                    ' ichat stays Nothing when no chat window is open for the
                                    ' user, and it is passed to GetExtendsArg either way.
                                    Dim extArgs = ICHAT_TABS.GetExtendsArg(ichat, ui.Key)
                                    Dim blnFileMode As Boolean
                                    Dim blnUseWorker As Boolean
                                    ' A path with no extension is treated as a folder, so the
                                    ' stored file name is appended and the stored file mode is
                                    ' used. A path with an extension keeps file mode False and is
                                    ' marked for a worker. An open chat window then clears the
                                    ' chat form flag, so that window is driven through the worker
                                    ' rather than by the transfer.
                                    If String.IsNullOrEmpty(System.IO.Path.GetExtension(strFilePath)) Then
                                        strFilePath = System.IO.Path.Combine(strFilePath, msg.FileName)
                                        blnFileMode = CBool(msg.FileMode)
                                    Else
                                        blnUseWorker = True
                                        If ichat IsNot Nothing Then blnChatForm = False
                                    End If
                                    ft.Init(msgJid, strFilePath, "", blnFileMode, "", False, "", "", 1, msg.MessageID,
                                            blnChatForm, msg.SID, False, "", "", "", "", fReTry, False, True,
                                            False, False, False, False, False, #1/1/1900#, "", "", msg.FileDescription, False,
                                            "", False, False, False, False, False, "", "", False, 0)
                                    ' A FileWorker is created only when the path had an extension
                                    ' and a chat window was open.
                                    If blnUseWorker AndAlso ichat IsNot Nothing Then
                                        Dim worker As New FileWorker(ichat, extArgs, ft, "", False, #1/1/1900#)
                                    End If
                                    Application.DoEvents()
                                    Modcommon.OMLOGDB.DeleteOfflineMsg(msg)
                                ElseIf msg.IsUnread = True Then
                                    If ui Is Nothing Then Continue For
                                    Client.IsActive = True
                                    m.Type = MessageType.chat
                                    m.To = ui.JKey
                                    m.Body = msg.Message
                                    If msg.IsAcknowledgement IsNot Nothing AndAlso msg.IsAcknowledgement = True Then
                                        m.SetAttribute("ack", "1")
                                    End If
                                    If msg.IsEdit = True Then
                                        m.XReplace = New MessageReplace With {.Id = msg.MessageID}
                                    Else
                                        m.Id = msg.MessageID
                                    End If
                                    If Not String.IsNullOrEmpty(msg.ReplyMessageID) Then
                                        m.SetAttribute("rid", msg.ReplyMessageID)
                                    End If
                                    m.SetAttribute("mtable", Modcommon.OMLOGDB.CTableName(msg.CreatedTime))
                                    Client.Send(m)
                                    Modcommon.OMLOGDB.DeleteOfflineMsg(msg)
                                    Application.DoEvents()
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        ' A failure in one record is logged and the loop moves on. That record
                        ' keeps its stored copy unless it was already deleted.
                        LogData("SendOfflineMsgfromdb-For", ex)
                    End Try
                    ' Waits 100 ms between records, so 50 records take at least about 5 seconds in
                    ' total.
                    Threading.Thread.Sleep(100)
                Next
            End If
            ' Peer clients return here, leaving the stored receipts in place.
            If Client.IsPeerClient Then Exit Sub
            Dim lstIds = Modcommon.OMLOGDB.GetOfflineReadMessageIds()
            If lstIds IsNot Nothing AndAlso lstIds.Count > 0 Then
                Dim sb As New System.Text.StringBuilder
                Dim LastUserId As Long, lastTableName As String
                Dim tojid As Jid
                For Each id In lstIds
                    Dim isChatroom As Boolean = False
                    ' Null flags are defaulted to False so that the tests below can use them as
                    ' plain Booleans.
                    If id.IsAcknowledge Is Nothing Then id.IsAcknowledge = False
                    If id.IsAcknowledged Is Nothing Then id.IsAcknowledged = False
                    If id.IsChatRoom Is Nothing Then id.IsChatRoom = False
                    ' Records of type "SR" are sent as starred message deletions, not as receipts.
                    If id.Type = "SR" Then
                        StarredMessagesHelper.SendDeleteStarredMessage(id.MessageID, id.UserID, id.GroupChatKey, id.MessageReadDate)
                    ElseIf id.IsAcknowledge Then
                        If id.UserID > 0 Then
                            Dim ui = UserCollection.GetUser(id.UserID)
                            If ui Is Nothing Then Continue For
                            tojid = ui.JKey
                        Else
                            tojid = New Jid(id.GroupChatKey)
                            ' For group keys, the chatroom argument is the inverse of the stored
                            ' IsChatRoom flag.
                            isChatroom = Not id.IsChatRoom
                        End If
                        MessageAcknowledgement.SendAcknowledgeReport(tojid, id.MessageID, id.TableName, False, isChatroom, id.IsChatRoom, 0)
                    ElseIf id.IsAcknowledged Then
                        If id.UserID > 0 Then
                            Dim ui = UserCollection.GetUser(id.UserID)
                            If ui Is Nothing Then Continue For
                            tojid = ui.JKey
                        Else
                            tojid = New Jid(id.GroupChatKey)
                            isChatroom = Not id.IsChatRoom
                        End If
                        MessageAcknowledgement.SendAcknowledgedReport(tojid, id.MessageID, id.TableName, False, False, id.IsChatRoom, 0)
                    Else
                        ' Plain read receipts are batched by runs of the same user and table. For
                        ' example, ids a and b for user 5 in table T, followed by c for user 7,
                        ' send "a,b" to user 5 when c arrives, and "c" goes after the loop. A
                        ' batch relies on the stored order: records of the same pair separated by
                        ' another pair go in separate reports.
                        If LastUserId <> id.UserID OrElse lastTableName <> id.TableName Then
                            If sb.Length > 0 Then
                                ' Removes the trailing comma left by the append below.
                                sb.Remove(sb.Length - 1, 1)
                                Dim ui = UserCollection.GetUser(LastUserId)
                                If ui IsNot Nothing Then MessageAcknowledgement.SendDisplayedReport(ui.JKey, sb.ToString, lastTableName, False, False)
                            End If
                            sb = New System.Text.StringBuilder
                        End If
                        sb.Append(id.MessageID).Append(",")
                        LastUserId = id.UserID
                        lastTableName = id.TableName
                    End If
                Next
                ' Sends the last pending batch, which the loop never reaches a change of key for.
                If sb.Length > 0 Then
                    sb.Remove(sb.Length - 1, 1)
                    Dim ui = UserCollection.GetUser(LastUserId)
                    If ui IsNot Nothing Then MessageAcknowledgement.SendDisplayedReport(ui.JKey, sb.ToString, lastTableName, False, False)
                End If
                ' Every stored receipt is cleared after the loop, including ones skipped for
                ' unknown users.
                Modcommon.OMLOGDB.DeleteOfflineReadMessageIds()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The body holds presences separated by "|", each with "^"-separated fields: jid, show (with
    ''' "F" meaning offline), status, photo, and optional nid and tclient. Every record needs at
    ''' least four fields, otherwise indexing throws and the rest are dropped, since the outer
    ''' handler ends the loop.
    ''' </summary>
    Public Shared Sub ProcessUserPresence(m As Message)
        Try
            ' Before the roster has ended, the whole packet is queued as a "UserPresence" task and
            ' handled later.
            If Client.IsRosterEnd = False Then
                ToDoTask.Add(Client, "UserPresence", m, False, False, 0)
                Exit Sub
            End If
            Dim usersPresence = m.Body.Split("|"c)
            Dim userPresence As String()

            Dim sid = m.GetAttribute("sid")
            Dim minify = m.HasAttribute("minify")
            Dim synchistory As Boolean = m.HasAttribute("syncpersonalmessage")
            ' IsUsersLoaded stays False while presences are applied. The separate block at the end
            ' sets it back to True even if parsing failed.
            Client.IsUsersLoaded = False
            Dim p As Presence
            For Each strUserPresence In usersPresence
                userPresence = strUserPresence.Split("^"c)
                p = New Presence
                p.From = CreateJID(userPresence(0))
                p.To = m.To
                If userPresence(1).Equals("F") Then
                    p.Type = PresenceType.unavailable
                    p.Show = ShowType.offline
                Else
                    ' -1 marks type and show as not given. An unparsable show value is ignored and
                    ' leaves show at -1.
                    p.Type = -1
                    p.Show = -1
                    Try
                        If Not String.IsNullOrEmpty(userPresence(1)) Then
                            p.Show = ToShowType(userPresence(1))
                        End If
                    Catch ex As Exception

                    End Try
                End If
                ' "bulk" tags each synthesized presence, so ProcessPresence can tell it came from
                ' this batch.
                p.SetAttribute("bulk", "1")
                If synchistory Then p.SetAttribute("syncpersonalmessage", "1")
                ' Status text arrives with "^" and "|" escaped so it cannot break the field and
                ' record separators.
                p.Status = PresenceReverseReplaceData(userPresence(2))
                If Not String.IsNullOrEmpty(sid) Then
                    p.SetAttribute("sid", sid)
                End If

                If String.IsNullOrEmpty(userPresence(3)) = False Then
                    Dim v = New VcardUpdate With {.Photo = userPresence(3)}
                    p.AddChild(v)
                End If

                ' The network id and client type fields are read only when IP ranges are enabled
                ' and the record has them.
                If IS_ENABLED_IP_RANGE AndAlso userPresence.Length > 4 Then
                    p.SetAttribute("nid", userPresence(4))
                    If userPresence.Length > 5 Then p.SetAttribute("tclient", userPresence(5))
                End If
                ProcessPresence(Client, p)
            Next
            ' Users are written to the database after the batch only for servers newer than
            ' 1.9.25.
            If Is_Above_1_9_25_Server Then
                AddUsersToDB()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Try
            Client.IsUsersLoaded = True
            frmUsers.ChangeGridRowCount()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reverses the presence escaping: "a&gt;K&gt;b&gt;P&gt;c" becomes "a^b|c". A null input gives
    ''' an empty string.
    ''' </summary>
    Public Shared Function PresenceReverseReplaceData(ByVal msg As String) As String
        If msg Is Nothing Then Return String.Empty
        Return msg.Replace(">K>", "^").Replace(">P>", "|")
    End Function

    ''' <summary>
    ''' Copies stored ranks onto loaded users. A null or zero rank leaves the user's current rank
    ''' unchanged, and unknown users are skipped.
    ''' </summary>
    Public Shared Sub AssignUsersRank()
        Try
            Dim lst = Modcommon.OMDB.GetRankUserList()
            If lst Is Nothing OrElse lst.Count = 0 Then Exit Sub
            Dim ui As LUser
            For Each u In lst
                ui = UserCollection.GetUser(u.ServerUserID)
                If ui IsNot Nothing AndAlso u.Rank IsNot Nothing AndAlso u.Rank <> 0 Then
                    ui.Rank = u.Rank
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The chat room message date is updated on every call. Ranks are recomputed only when no
    ''' update date is stored, or when the stored date is more than 6 days old: 7 days ago updates,
    ''' 6 days ago does not.
    ''' </summary>
    Public Shared Sub UpdateUsersRank()
        Try
            If Modcommon.OMDB Is Nothing Then Exit Sub
            ChatRoom.UpdateChatroomMessageDate()
            Dim RankUpdateDate As String = Modcommon.OMDB.GetSettingsValue("UserRankUpdatedDate", "", False)
            Dim blnUpdateRank As Boolean
            If String.IsNullOrEmpty(RankUpdateDate) = False Then
                Dim Updateddate As Date = OM.Common.Modcommon.ToDateTime(RankUpdateDate)
                If DateDiff(DateInterval.Day, Updateddate, Now.Date) > 6 Then blnUpdateRank = True
            Else
                blnUpdateRank = True
            End If
            If blnUpdateRank Then
                Dim lst = Modcommon.OMLOGDB.GetUsersRank()
                ' With no rank data the date is not saved, so the next call tries again.
                If lst Is Nothing OrElse lst.Count = 0 Then Exit Sub
                Modcommon.OMDB.UpdateRank(lst)
                ' The date is saved before the ranks are applied to users and tags are requested.
                Modcommon.OMDB.SaveSettingstoDB("UserRankUpdatedDate", Modcommon.OMLOGDB.ConvertDate(Now()))
                AssignUsersRank()
                TagFunc.RequestTag()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' args(0) is the user id and args(1) is the unread flag. A missing, unparsable or zero id
    ''' makes the call do nothing.
    ''' </summary>
    Public Shared Sub UpdateUnreadMessage(ByVal args() As String)
        Try
            Dim userid As Long
            Long.TryParse(args(0), userid)
            If userid = 0 Then
                Exit Sub
            End If
            Dim isUnread = CBoolean(args(1).ToString)
            Modcommon.OMLOGDB.UpdateUnreadMessage(userid, isUnread)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Answers a device info request by reusing the incoming message. It sets cmd 101, moves "esid"
    ''' into "sid", and sets the body to "&lt;user&gt;||&lt;machine&gt; (V&lt;version&gt;)". Then it
    ''' swaps the message and sends it.
    ''' </summary>
    Private Shared Sub RequestDeviceInfo(ByVal m As Message)
        Try
            m.SetAttribute("cmd", 101)
            m.SetAttribute("sid", m.GetAttribute("esid"))
            m.RemoveAttribute("esid")
            Dim name = String.Format("{0}||{1}", Environment.UserName, String.Format("{0} (V{1})", Environment.MachineName, ToVersionString(My.Application.Info.Version)))
            m.Body = name
            m.Swap()
            Client.Send(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The sender's user part must be a numeric user id. A non-numeric one throws and is logged,
    ''' and an unknown user is ignored.
    ''' </summary>
    Private Shared Sub ResponseDeviceInfo(ByVal m As Message)
        Try
            Dim user As LUser = UserCollection.GetUser(CInt(m.From.User))
            If user Is Nothing Then Exit Sub
            user.RaiseEvent_OnDeviceInfo(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the room keys joined by commas, such as "k1,k2". With no rooms or on an error it
    ''' falls through and returns Nothing.
    ''' </summary>
    Public Shared Function GetChatRoomsKey() As String
        Try
            Dim lst = Modcommon.OMDB.GetChatRooms()
            If lst IsNot Nothing AndAlso lst.Count > 0 Then
                Return String.Join(",", lst.Select(Function(r) r.GetRoomKey).ToArray)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

End Class
