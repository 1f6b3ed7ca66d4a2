' Shared helpers that build group-chat protocol messages, send them through ExClient.Client(), and
' answer the matching requests from local databases and the HTML chat views. Requests and replies
' pair up by command code: ResponseOTRUsers answers with code 71 and echoes the request's "sid",
' and ProcessOTRUsers parses that same body format back into SealHelper. RequestGroupChatPrevLogs
' and SendGroupChatHistory both use code 82, passing the room key, the requester's key and the
' last known message ID between them. SyncPeerMessage zips a folder on a pool thread and hands it
' to FileTransfer, and OnSyncFileCompleted later cleans up by comparing file write times with the
' shared syncZipStartTime set before zipping. Most methods catch and log their own exceptions
' through Func.LogData instead of throwing.
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Threading
Imports ICSharpCode.SharpZipLib.Zip
Imports OM.Common
Imports OM.File
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.x

Partial Friend NotInheritable Class Actions

    ''' <summary>
    ''' Sends a group-chat packet from the user's own Jid with no addressee and no body; only the
    ''' attributes mt=5 and cmd=70 identify it.
    ''' </summary>
    Public Shared Sub RequestOTRUsers()
        Try
            Dim msg As New OM.Packet.protocol.client.Message
            msg.Type = OM.Packet.protocol.client.MessageType.GroupChat
            msg.From = ExClient.Client().MyJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 70)
            ExClient.Client().Send(msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the code 71 reply with the request's "sid" copied over, so the reply can be matched
    ''' to its request. The body lists the SealHelper users as "id|flag" pairs joined by commas,
    ''' where each flag is Func.CBit of IsStarter. For example, users 12 and 34 give "12|a,34|b".
    ''' Nothing is sent when the count is zero, GetUsers returns Nothing, or the list is empty.
    ''' </summary>
    Public Shared Sub ResponseOTRUsers(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            If SealHelper.UsersCount = 0 Then Return
            Dim msg1 As New OM.Packet.protocol.client.Message
            msg1.Type = OM.Packet.protocol.client.MessageType.GroupChat
            msg1.From = ExClient.Client().MyJid
            msg1.SetAttribute("mt", 5)
            msg1.SetAttribute("cmd", 71)
            msg1.SetAttribute("sid", msg.GetAttribute("sid"))
            Dim users = SealHelper.GetUsers()
            Dim usersData As New Text.StringBuilder()
            If users Is Nothing Then Return
            For Each user As OTRUser In users
                usersData.AppendFormat("{0}|{1},", user.UserID, Func.CBit(user.IsStarter))
            Next

            If usersData.Length > 0 Then
                ' Drops the comma left after the last pair. The length guard ensures an empty list
                ' sends no message.
                usersData.Remove(usersData.Length - 1, 1)
                msg1.Body = usersData.ToString()
                ExClient.Client().Send(msg1)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the format that ResponseOTRUsers writes. A pair with no "|" part defaults to starter,
    ''' so "12|x,34" adds 12 with Func.CBoolean(x) and 34 with True. An empty or non-numeric id
    ''' makes CLng throw, and the catch then stops the remaining pairs. An empty body splits into
    ''' one empty entry and takes that same path.
    ''' </summary>
    Public Shared Sub ProcessOTRUsers(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            If msg.Body Is Nothing Then Return
            Dim users = msg.Body.Split(","c)
            For Each user As String In users
                Dim userData = user.Split("|"c)
                Dim isStarter As Boolean = True
                If userData.Length > 1 Then isStarter = Func.CBoolean(CInt(userData(1)))
                SealHelper.AddUser(CLng(userData(0)), isStarter)
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SetLocalIP()
        Try
            Dim hostName = System.Net.Dns.GetHostName()
            Dim ips = System.Net.Dns.GetHostAddresses(hostName)

            For Each ip In ips
                If ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    Dim address As String = ip.ToString()
                    If address <> "0.0.0.0" AndAlso address <> "127.0.0.1" Then
                        LOCAL_IP_ADDRESS = address
                        Exit For
                    End If
                End If
            Next

            If String.IsNullOrEmpty(LOCAL_IP_ADDRESS) Then
                For Each ip In ips
                    If ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                        Dim address As String = ip.ToString()
                        LOCAL_IP_ADDRESS = ip.ToString()
                        Exit For
                    End If
                Next
            End If

            ' The broadcast address is set whether or not a local address was found, unless an
            ' exception was thrown first.
            SetBroadCastIP()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub SetBroadCastIP()
        Try
            UDP_255 = System.Net.IPAddress.Broadcast.ToString()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Method which runs a loop on the network interface card
    ''' for the type of card specified and returns
    ''' the local IPv4 address
    ''' </summary>
    ''' <param name="type">This will be the type of card
    ''' <example> Ethernet Card</example></param>
    ''' <returns>A string containing the IP Address
    ''' of the card specified by the type</returns>
    Private Shared Function GetLocalIPv4(ByVal type As NetworkInterfaceType) As String

        Dim output As String = String.Empty

        Try
            ' Get a list of all network interfaces (usually one per network card, dialup, and VPN connection)
            Dim networkInterfaces() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()

            ' Only interfaces of the requested type whose status is Up are examined.
            For Each network As NetworkInterface In networkInterfaces
                ' Read the IP configuration for each network
                ' Discard inactive networks - Up is not the same as Operational
                If network.NetworkInterfaceType = type AndAlso network.OperationalStatus = OperationalStatus.Up Then
                    ' Each network interface may have multiple IpAddress information (IPv4 and IPv6)
                    For Each ipInfo As UnicastIPAddressInformation In network.GetIPProperties().UnicastAddresses
                        If ipInfo.Address.AddressFamily = AddressFamily.InterNetwork Then
                            output = ipInfo.Address.ToString()
                            ' Exit Try leaves both loops at once, so the first IPv4 address on the
                            ' first matching interface wins.
                            Exit Try
                        End If
                    Next ipInfo
                End If
            Next
        Catch
        End Try

        ' Returns an empty string when no interface matches and also on any exception, because the
        ' Catch block swallows it.
        Return output
    End Function

    Public Shared Sub RequestAllDeviceSignout()
        Try
            Dim msg As New OM.Packet.protocol.client.Message
            msg.Type = OM.Packet.protocol.client.MessageType.GroupChat
            msg.From = ExClient.Client().MyJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 76)
            ' The body carries the current SIGN_OUT flag converted by Func.CBit, under command
            ' code 76.
            msg.Body = CStr(Func.CBit(SIGN_OUT))
            ExClient.Client().Send(msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestLeaveGroupChat()
        Try
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This method send the request to receive from the group chat history.
    ''' </summary>
    Public Shared Sub RequestGroupChatPrevLogs(ByVal gchatKey As String, ByVal toJID As Jid)
        Try
            ' Nothing is sent while PREVIOUS_GROUP_CHAT_MESSAGE is off. SendGroupChatHistory
            ' checks the same flag on the answering side.
            If PREVIOUS_GROUP_CHAT_MESSAGE = False Then Return
            Dim lastMessageID = OMLOGDB.GetLastMessagIDInGroupChat(gchatKey)
            Dim msg As New OM.Packet.protocol.client.Message()
            msg.Type = OM.Packet.protocol.client.MessageType.GroupChat
            ' The resource is the user's own key. SendGroupChatHistory reads it back from
            ' From.Resource as the reply address, and takes From.Bare as the room key.
            msg.From = New Jid(String.Format("{0}/{1}", gchatKey, ExClient.Client().UserKey))
            msg.To = toJID
            msg.SetAttribute("cmd", 82)
            ' With no locally stored message, "mid" is omitted and the responder sends its whole
            ' list. Otherwise it sends only the entries after this ID.
            If Not String.IsNullOrEmpty(lastMessageID) Then
                msg.SetAttribute("mid", lastMessageID)
            End If
            ExClient.Client().Send(msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This method get the group chat messages and send it one by one.
    ''' </summary>
    Public Shared Sub SendGroupChatHistory(ByVal m As OM.Packet.protocol.client.Message)
        Try
            Dim chatRoomKey = m.From.Bare
            If PREVIOUS_GROUP_CHAT_MESSAGE = False Then Return
            Dim toJid As New Jid(m.From.Resource)
            Dim threadId = m.GetAttribute("tsid")
            Dim lastMessageID = m.GetAttribute("mid")
            Dim msgLst = OMLOGDB.GetGroupChatLogforRecentTab(chatRoomKey)
            If msgLst Is Nothing Then Return
            Dim filteredLst As List(Of UserLog)
            ' The list is walked from the end back to the entry whose ID equals "mid", and then
            ' reversed to restore list order. For example, [a,b,c,d] with mid=b collects d,c and
            ' returns [c,d]. If the ID is absent, the whole list is collected and ends up in its
            ' original order.
            If Not String.IsNullOrEmpty(lastMessageID) Then
                filteredLst = New List(Of UserLog)
                For index As Integer = msgLst.Count - 1 To 0 Step -1
                    Dim details = msgLst(index)
                    If details.MessageID.Equals(lastMessageID) Then Exit For
                    filteredLst.Add(details)
                Next
                If filteredLst.Count > 0 Then filteredLst.Reverse()
            Else
                filteredLst = msgLst
            End If
            ' Returns without sending when the requester already holds the latest entry.
            If filteredLst Is Nothing OrElse filteredLst.Count <= 0 Then Return
            For Each details In filteredLst
                Dim msg As New OM.Packet.protocol.client.Message
                ' Each entry goes to the requester as a Chat message. From is set to room/sender
                ' name, and the stored MessageID is reused as the packet Id, which is the value a
                ' later "mid" is compared with.
                msg.Type = OM.Packet.protocol.client.MessageType.Chat
                msg.To = toJid
                msg.From = New Jid(String.Format("{0}/{1}", chatRoomKey, details.FromName))
                msg.Body = details.Message
                msg.Id = details.MessageID
                If Not String.IsNullOrEmpty(threadId) Then msg.SetAttribute("sid", threadId)
                If details.IsFile Then msg.SetAttribute("fi", 1)
                If details.IsPluginFile Then msg.SetAttribute("pfi", 1)
                If details.IsRightsideNotify Then msg.SetAttribute("rightnotify", "1")
                If details.IsApiNotify Then msg.SetAttribute("notify", "1")
                If Not String.IsNullOrEmpty(details.ApiTitle) Then msg.SetAttribute("apititle", details.ApiTitle)
                If Not String.IsNullOrEmpty(details.ApiColor) Then msg.SetAttribute("color", details.ApiColor)
                If details.IsVoiceCall Then msg.SetAttribute("call", "1")
                If details.IsAcknowledgement Then msg.SetAttribute("ack", "1")
                If details.IsHtml Then msg.SetAttribute("ishtml", "1")
                If Not String.IsNullOrEmpty(details.ReplyMessageID) Then msg.SetAttribute("rid", details.ReplyMessageID)
                ' The Delay child carries the entry's original CreatedTime, so the message keeps
                ' its logged time rather than the send time.
                Dim delay As New OM.Packet.protocol.x.Delay() With {.From = msg.To, .Stamp = OM.Common.Modcommon.ConvertDateString(details.CreatedTime)}
                msg.AddChild(delay)
                msg.SetAttribute("cmd", 82)
                ExClient.Client().Send(msg)
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ThreadSyncPeerMessage()
        Try
            ' The peer server itself never syncs. Other clients zip and send on a pool thread, so
            ' the caller is not blocked.
            If AM_PEER_SERVER Then Return
            ThreadPool.QueueUserWorkItem(AddressOf SyncPeerMessage)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set by SyncPeerMessage just before zipping and read by OnSyncFileCompleted. A second sync
    ''' that starts before the first completes overwrites it.
    ''' </summary>
    Private Shared syncZipStartTime As DateTime

    Private Shared Sub SyncPeerMessage()
        Try
            Dim peerDir = Path.Combine(FILE_PATH, "PeerServer")
            If Not Directory.Exists(peerDir) Then Return
            Dim zipPath = Path.Combine(TEMP_PATH, "PeerServer.zip")
            ' Removes any archive left from an earlier run before building the new one.
            Func.DeleteFile(zipPath)
            Dim fz As New FastZip()
            ' Taken before CreateZip, so any file written during or after zipping has a later
            ' write time and survives the cleanup.
            syncZipStartTime = DateTime.UtcNow
            ' Zips the folder recursively, with empty file and directory filters.
            fz.CreateZip(zipPath, peerDir, True, "", "")
            If System.IO.File.Exists(zipPath) Then
                Dim ft As New FileTransfer()
                ' The zipped files and zip are deleted only in this handler, after the transfer
                ' completes, so the file is not removed while it is still being sent.
                AddHandler ft.FileCompleted, AddressOf OnSyncFileCompleted
                ft.Init(ExClient.Client().MyJid, zipPath, "", True, "", False, "", "", ClientTypes.Win, "", True, "", False, "", "", "", "", False, False, False, True, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, False, False, False, False, "", "", False, 0L)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub OnSyncFileCompleted()
        Try
            Dim peerDir = Path.Combine(FILE_PATH, "PeerServer")
            If Not Directory.Exists(peerDir) Then Return
            ' Deletes only files last written before the zip was made. Anything written to the
            ' folder after that is kept, and the folder is removed only once it holds no files.
            For Each filePath In Directory.GetFiles(peerDir, "*", SearchOption.AllDirectories)
                If System.IO.File.GetLastWriteTimeUtc(filePath) < syncZipStartTime Then System.IO.File.Delete(filePath)
            Next
            ' Deleting with recursive True also removes any subfolders left empty.
            If Directory.GetFiles(peerDir, "*", SearchOption.AllDirectories).Length = 0 Then Directory.Delete(peerDir, True)
            Dim zipPath = Path.Combine(TEMP_PATH, "PeerServer.zip")
            ' The archive is deleted even when newer files keep the folder alive.
            Func.DeleteFile(zipPath)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one roster "set" IQ from the active users in OMDB and passes it to frmMain. The
    ''' matching row for the current user also refreshes the client's UserKey, MyJid, Groupname and
    ''' displayed name, unless skipCurrentUser drops that user entirely.
    ''' </summary>
    Public Shared Sub RosterFromDB(Optional skipCurrentUser As Boolean = False, Optional skipPresence As Boolean = False)
        Try
            Dim userLst As User() = OMDB.GetActiveUserList()
            Dim rosterIQ As New RosterIq() With {.Type = IqType.set}
            rosterIQ.Query = New Roster
            For Each u In userLst
                Dim isNewGroup = False
                ' The group falls back from NewGroupName to GroupName and then to "Others". Only
                ' the "Others" case marks the user for a vCard request.
                If String.IsNullOrEmpty(u.NewGroupName) Then u.NewGroupName = u.GroupName
                If String.IsNullOrEmpty(u.NewGroupName) Then
                    u.NewGroupName = "Others"
                    isNewGroup = True
                End If
                If u.ServerUserID = ExClient.Client().UserId Then
                    If skipCurrentUser Then Continue For
                    ExClient.Client().UserKey = u.UserKey
                    ExClient.Client().MyJid = New Jid(ExClient.Client().UserKey)
                    frmMain.SetCurrentUserName(u.DisplayName)
                    ' MyJid is rebuilt from the new UserKey before later code sends with it.
                    ExClient.Client().Groupname = u.NewGroupName.Trim()
                End If

                Dim roster As New RosterItem()

                roster.Name = u.DisplayName
                ' A missing display name also triggers the vCard request on the last line of the
                ' loop.
                If String.IsNullOrEmpty(roster.Name) Then isNewGroup = True
                roster.Subscription = SubscriptionType.both
                ' UserKey is used when present, otherwise UserID. The vCard request below uses the
                ' same choice.
                roster.Jid = New Jid(CStr(IIf(String.IsNullOrEmpty(u.UserKey), u.UserID, u.UserKey)))

                If u.UserPhoto IsNot Nothing Then roster.SetAttribute("pk", u.UserPhoto.PhotoKey)
                If u.IsHidden Then roster.SetAttribute("hd", "1")
                If Not String.IsNullOrEmpty(u.PersonalMessage) Then roster.SetAttribute("pmsg", u.PersonalMessage)
                roster.AddGroup(u.NewGroupName)

                ' Rank is written only when it has a value and is above zero, so 0 and negative
                ' ranks are left out.
                If u.Rank.HasValue Then
                    If u.Rank > 0 Then roster.SetAttribute("rank", u.Rank.ToString())
                End If
                rosterIQ.Query.AddChild(roster)
                If isNewGroup Then Actions.RequestVCard(ExClient.Client(), If(String.IsNullOrEmpty(u.UserKey), CStr(u.UserID), u.UserKey))
            Next
            If skipPresence Then rosterIQ.SetAttribute("skippresence", "1")
            ' BeginInvoke queues the update on the form's UI thread and returns without waiting
            ' for it.
            frmMain.BeginInvoke(New MethodInvoker(Sub() frmMain.UpdateRosterFromDB(rosterIQ)))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads message data from a chat-view element. The ID comes from "id", is replaced by
    ''' "orghash" when that is not DBNull, and then is cut to the part after the first "_". For
    ''' example, "m_123" gives "123" and "a_b_c" gives "b". On an exception, the partly filled
    ''' details are still returned.
    ''' </summary>
    Public Shared Function GetMessageDetails(chatForm As ChatMaster, ele As mshtml.IHTMLElement) As MessageDetails
        Dim msgDetails As New MessageDetails()
        Try

            msgDetails.MessageId = CStr(ele.getAttribute("id", 0))
            If (Not IsDBNull(ele.getAttribute("orghash", 0))) Then msgDetails.MessageId = CStr(ele.getAttribute("orghash", 0))
            If Not String.IsNullOrEmpty(msgDetails.MessageId) AndAlso msgDetails.MessageId.Split("_"c).Length > 1 Then msgDetails.MessageId = CStr(msgDetails.MessageId).Split("_"c)(1)
            If Not IsDBNull(ele.getAttribute("tm", 0)) Then msgDetails.MessageTime = CStr(ele.getAttribute("tm", 0))
            If Not IsDBNull(ele.getAttribute("un", 0)) Then msgDetails.DisplayName = CStr(ele.getAttribute("un", 0))

            If ele.parentElement IsNot Nothing AndAlso Not String.IsNullOrEmpty(ele.parentElement.className) Then
                ' A pinned copy takes its ID from "mid" instead, overriding the value worked out
                ' above.
                If ele.parentElement.className.Contains("pin-message") Then
                    msgDetails.MessageId = CStr(ele.getAttribute("mid", 0))
                    msgDetails.IsPinMessage = True
                End If
            End If
            ' Uses the final ID, so pinned messages look up "b_" plus their "mid". The read class
            ' is the className of the first img inside that element.
            Dim readElement = chatForm.webChat.Document.GetElementById(String.Format("b_{0}", msgDetails.MessageId))
            If readElement IsNot Nothing AndAlso readElement.GetElementsByTagName("img").Count > 0 Then msgDetails.ReadClassName = readElement.GetElementsByTagName("img")(0).GetAttribute("className")
            msgDetails.IsDriveFile = RegexHelper.IsDriveFileLink(ele.innerHTML)
            msgDetails.IsPollMessage = RegexHelper.IsPollMessage(ele.innerHTML)
            msgDetails.IsWorkflowMessage = RegexHelper.IsWorkflowMessage(ele.innerHTML)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return msgDetails
    End Function

    ''' <summary>
    ''' Works like GetMessageDetails for the view-log window but has no orghash or pin handling, and
    ''' checks file size instead of poll and workflow content. A Nothing element returns empty
    ''' details.
    ''' </summary>
    Public Shared Function GetViewlogMessageDetails(vlog As frmViewLog, ele As mshtml.IHTMLElement) As MessageDetails
        Dim msgDetails As New MessageDetails()
        Try
            If Not ele Is Nothing Then
                msgDetails.MessageId = CStr(ele.getAttribute("id", 0))
                If Not String.IsNullOrEmpty(msgDetails.MessageId) AndAlso msgDetails.MessageId.Split("_"c).Length > 1 Then msgDetails.MessageId = CStr(msgDetails.MessageId).Split("_"c)(1)
                If Not IsDBNull(ele.getAttribute("tm", 0)) Then msgDetails.MessageTime = CStr(ele.getAttribute("tm", 0))
                If Not IsDBNull(ele.getAttribute("un", 0)) Then msgDetails.DisplayName = CStr(ele.getAttribute("un", 0))
                Dim readElement = vlog.webViewLog.Document.GetElementById(String.Format("b_{0}", msgDetails.MessageId))
                If readElement IsNot Nothing AndAlso readElement.GetElementsByTagName("img").Count > 0 Then msgDetails.ReadClassName = readElement.GetElementsByTagName("img")(0).GetAttribute("className")
                msgDetails.IsDriveFile = RegexHelper.IsDriveFileLink(ele.innerHTML)
                msgDetails.IsLargerFileSize = RegexHelper.IsLargerFileSize(ele.innerHTML)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return msgDetails
    End Function

    ''' <summary>
    ''' Has no exception handler. In the direct-message branch msg.From must not be Nothing.
    ''' </summary>
    Public Shared Function GetMessageTypeDetails(msg As OM.Packet.protocol.client.Message) As MessageTypeDetails
        Dim returnDetails As New MessageTypeDetails()
        ' AndAlso binds tighter than OrElse. The test is therefore (From contains "conference.")
        ' or (To contains "conference."), each with its own null check.
        If msg.From IsNot Nothing AndAlso msg.From.ToString().Contains("conference.") OrElse (msg.To IsNot Nothing AndAlso msg.To.ToString().Contains("conference.")) Then
            ' The "chatroom" attribute decides between a chat room and a group chat.
            If msg.HasAttribute("chatroom") Then returnDetails.IsChatRoom = True Else returnDetails.IsGroupChat = True
            If msg.From IsNot Nothing AndAlso msg.From.ToString().Contains("conference.") Then
                returnDetails.Key = msg.From.Bare
                returnDetails.DisplayName = msg.From.Resource
            ElseIf msg.To IsNot Nothing Then
                returnDetails.DisplayName = msg.To.Resource
                returnDetails.Key = msg.To.Bare
            End If
        Else
            Dim nameKey = msg.From.Bare
            Dim isNickMatched As Boolean
            ' When From has no bare part, the full string is used, and the user's Key replaces it
            ' if that user is known.
            If String.IsNullOrEmpty(nameKey) Then
                nameKey = msg.From.ToString()
                isNickMatched = True
            End If
            Dim userId = Modcommon.UserID(nameKey)
            Dim u = UserCollection.GetUser(CInt(userId))
            If isNickMatched AndAlso u IsNot Nothing Then nameKey = u.Key
            ' When the sender is the current user, the other party is the recipient, so the key
            ' and id are taken from msg.To instead. The user's Key is used when To has no server
            ' part.
            If userId = ExClient.Client().UserId AndAlso msg.To IsNot Nothing Then
                userId = Modcommon.UserID(msg.To)
                nameKey = msg.To.Bare.ToString()
                u = UserCollection.GetUser(CInt(userId))
                If msg.To.Server Is Nothing AndAlso u IsNot Nothing Then nameKey = u.Key
            End If
            returnDetails.Key = nameKey
            returnDetails.UserId = userId
        End If

        Return returnDetails
    End Function

    Public Shared Sub RequestActiveDevice(ByVal u As LUser)
    End Sub

    Public Shared Sub ResponseActiveDevice(ByVal m As OM.Packet.protocol.client.Message)
        Try
            ' The sender's user part must be numeric; otherwise CLng throws and the catch logs it.
            ' An unknown user or an empty body leaves ActiveDevice unchanged.
            Dim u = UserCollection.GetUser(CInt(CLng(m.From.User)))
            If u Is Nothing OrElse String.IsNullOrEmpty(m.Body) Then Return
            u.ActiveDevice = m.Body
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub ReUpdateEditedOfflineMessage(msgLogLst As List(Of OfflineMessage))
        Try
            ' Only edited entries are re-stored. A Nothing list makes Where throw
            ' ArgumentNullException, which is caught and logged.
            Dim editLst = msgLogLst.Where(Function(m) m.IsEdit).ToList()
            If editLst Is Nothing OrElse editLst.Count = 0 Then Return
            Dim logCollection As New List(Of UserLog)
            For Each msgLog In editLst
                Dim msg = ParseOfflineLogToDTOLog(msgLog)
                ' Each re-stored edit is marked unread before the whole batch is inserted in one
                ' InsertUserLogTable call.
                msg.IsUnread = True
                logCollection.Add(msg)
            Next

            If logCollection.Count > 0 Then OMLOGDB.InsertUserLogTable(logCollection, False, Nothing, "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
