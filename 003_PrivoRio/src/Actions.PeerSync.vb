' Builds and sends the client's control packets and turns their replies into local state, on top
' of the messaging client returned by ExClient.Client(). Outgoing requests are Message packets
' tagged with "mt" and "cmd" attributes. Replies arrive as delimited bodies that are split and
' either fed back through ProcessMessage or stored in SealHelper. Other parts find the local IPv4
' address, replay stored group chat logs with their original timestamps, zip the PeerServer folder
' and send it, rebuild the roster from the local database on the UI thread, and read message
' details out of rendered HTML. Shared fields (LOCAL_IP_ADDRESS, UDP_255, _syncZipStartTime) carry
' state between calls. Most methods log exceptions through LogData instead of throwing them;
' GetMessageTypeDetails has no handler.
Imports System.Deployment.Application
Imports System.Net
Imports System.Text
Imports System.Threading
Imports ICSharpCode.SharpZipLib.Zip
Imports OM.File
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.x
Imports OM.PeerProtocol
Imports OM.RD
Imports OM.Common.Modcommon
Imports System.Net.NetworkInformation

Partial Friend NotInheritable Class Actions

    ''' <summary>
    ''' Asks for the active group chat user list with mt 5. The "rooms" attribute is added only when
    ''' GetChatRoomsKey returns a non-empty string, so an empty value means the request goes out
    ''' with no room filter.
    ''' </summary>
    Public Shared Sub RequestActiveVoiceChat()
        Try
            Dim lstChatrooms As String = GetChatRoomsKey()

            Dim pMsg As New OM.Packet.protocol.client.Message() With {.Type = OM.Packet.protocol.client.MessageType.normal, .From = ExClient.Client().MyJid}
            pMsg.SetAttribute("mt", 5)
            pMsg.SetAttribute("cmd", PacketCommand.GET_ACTIVE_GC_USER_LIST)
            If Not String.IsNullOrEmpty(lstChatrooms) Then pMsg.SetAttribute("rooms", lstChatrooms)
            ExClient.Client().Send(pMsg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parses a ";"-separated body whose entries have the form "id|key" or "id|key|flag". Each
    ''' entry becomes a new Message that is passed to ProcessMessage as if it had been received. An
    ''' entry whose key contains "conference." becomes a groupchat message; any other entry becomes
    ''' a normal message from the user's JID. An entry with no "|" makes strAction(1) throw, and the
    ''' Catch then ends the loop, so the entries after it are not processed.
    ''' </summary>
    Private Shared Sub ProcessActiveVoiceChat(ByVal m As OM.Packet.protocol.client.Message)

        Try
            ' Nothing is processed while the client is not authenticated, and an empty body is
            ' ignored.
            If Not ExClient.Client().Authenticated OrElse String.IsNullOrEmpty(m.Body) Then Exit Sub

            Dim lstrings() As String = m.Body.Split(";")

            For Each u As String In lstrings
                ' Empty pieces, such as the one after a trailing ";", are skipped.
                If String.IsNullOrEmpty(u) Then Continue For

                Dim strAction() As String = u.Split("|")

                Dim bc As Boolean = strAction(1).Contains("conference.")

                Dim uid As Long = UserID(strAction(0))

                Dim pMsg As New OM.Packet.protocol.client.Message()

                If bc Then
                    Dim tPerson As String = String.Empty
                    ' The display name is used as the JID resource when the user is known;
                    ' otherwise the resource stays empty.
                    Dim chatUser As LUser = UserCollection.GetUser(uid)
                    If chatUser IsNot Nothing Then tPerson = chatUser.Name
                    Dim d() As String = strAction(1).Split("^")
                    pMsg.Type = OM.Packet.protocol.client.MessageType.groupchat
                    pMsg.From = CreateJID(d(0), tPerson)

                    'to identfy whether message is Chatroom or Groupchat

                    If strAction.Length > 2 AndAlso strAction(2).Equals("1") Then pMsg.SetAttribute("chatroom", "1")

                    'strAction(1)contains chatroomkey                    
                Else
                    pMsg.Type = OM.Packet.protocol.client.MessageType.normal
                    pMsg.From = CreateJID(strAction(0))
                End If

                ' Every synthesized packet carries the same markers: mt 2, MOBILE_ORIGIN, the raw
                ' key in "K" and "R"=1. The handler then treats it as coming from a portable
                ' device.
                pMsg.SetAttribute("mt", 2)
                pMsg.SetAttribute("cmd", PacketCommand.MOBILE_ORIGIN)
                pMsg.SetAttribute("K", strAction(1))
                pMsg.SetAttribute("R", "1") 'isportable device
                ProcessMessage(ExClient.Client(), pMsg)
            Next

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for the active OTR user list with mt 5. Only the command is sent; there is no body.
    ''' </summary>
    Public Shared Sub RequestOTRUsers()
        Try
            Dim pMsg As New OM.Packet.protocol.client.Message() With {.Type = OM.Packet.protocol.client.MessageType.normal, .From = ExClient.Client().MyJid}
            pMsg.SetAttribute("mt", 5)
            pMsg.SetAttribute("cmd", PacketCommand.GET_ACTIVE_OTR_USER_LIST)
            ExClient.Client().Send(pMsg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Answers an OTR user list request with the body "userId|starterBit" entries joined by ",". No
    ''' reply is sent when SealHelper holds no users or GetUsers returns Nothing.
    ''' </summary>
    Public Shared Sub ResponseOTRUsers(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            If SealHelper.UsersCount = 0 Then Exit Sub
            Dim pMsg As New OM.Packet.protocol.client.Message() With {.Type = OM.Packet.protocol.client.MessageType.normal, .From = ExClient.Client().MyJid}
            pMsg.SetAttribute("mt", 5)
            pMsg.SetAttribute("cmd", PacketCommand.RECEIVE_ACTIVE_OTR_USER_LIST)
            ' The request's "sid" is copied unchanged so the requester can match this reply to its
            ' request.
            pMsg.SetAttribute("sid", msg.GetAttribute("sid"))

            Dim lstUsers() As OTRUser = SealHelper.GetUsers

            Dim sbUsers As New StringBuilder
            If lstUsers Is Nothing Then Exit Sub
            For Each u As OTRUser In lstUsers
                sbUsers.AppendFormat("{0}|{1},", u.UserID, OM.Common.Func.CBit(u.IsStarter))
            Next
            ' The trailing "," added by AppendFormat is removed here. With an empty array the
            ' builder stays empty and nothing is sent.
            If sbUsers.Length > 0 Then
                sbUsers.Remove(sbUsers.Length - 1, 1)
                pMsg.Body = sbUsers.ToString
                ExClient.Client().Send(pMsg)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reverses ResponseOTRUsers' format into SealHelper.AddUser calls. With "7|1,9", user 7 gets
    ''' CBoolean(1) and user 9 defaults to starter. A non-numeric id makes CLng throw; the Catch
    ''' then skips the remaining entries, and the users already added stay added.
    ''' </summary>
    Public Shared Sub ProcessOTRUsers(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            If msg.Body Is Nothing Then Exit Sub
            Dim lstUsers() As String = msg.Body.Split(",")
            Dim lstUser() As String, IsStarter As Boolean
            For Each u As String In lstUsers
                lstUser = u.Split("|")
                IsStarter = True
                If lstUser.Length > 1 Then
                    IsStarter = OM.Common.Func.CBoolean(CInt(lstUser(1)))
                End If
                SealHelper.AddUser(CLng(lstUser(0)), IsStarter)
            Next

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SetLocalIP()
        Try
            Dim ips() As IPAddress = Dns.GetHostAddresses(Dns.GetHostName())

            For Each ip As IPAddress In ips
                If ip.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                    Dim i As String = ip.ToString
                    If i <> "0.0.0.0" AndAlso i <> "127.0.0.1" Then
                        LOCAL_IP_ADDRESS = i
                        Exit For
                    End If
                End If
            Next

            ' The fallback runs only when the first pass set nothing, so a loopback address can be
            ' stored here when it is the host's only IPv4 address.
            If String.IsNullOrEmpty(LOCAL_IP_ADDRESS) Then
                For Each ip As IPAddress In ips
                    If ip.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                        ip.ToString()
                        LOCAL_IP_ADDRESS = ip.ToString
                        Exit For
                    End If
                Next
            End If
            ' The broadcast address is set only after lookup succeeds; if GetHostAddresses throws,
            ' the Catch skips this call.
            SetBroadCastIP()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Shared Sub SetBroadCastIP()
        Try
            UDP_255 = IPAddress.Broadcast.ToString
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first IPv4 unicast address on the first interface that matches the given type
    ''' and is up. Exit Try leaves both loops at once. Errors are swallowed, and an empty string is
    ''' returned when nothing matches.
    ''' </summary>
    Private Shared Function GetLocalIPv4(ByVal type As System.Net.NetworkInformation.NetworkInterfaceType) As String
        Dim output As String = String.Empty
        Try
            For Each item As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                If item.NetworkInterfaceType = type AndAlso item.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up Then
                    For Each ip As UnicastIPAddressInformation In item.GetIPProperties().UnicastAddresses
                        If ip.Address.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                            output = ip.Address.ToString
                            Exit Try
                        End If
                    Next
                End If
            Next
        Catch ex As Exception

        End Try
        Return output
    End Function

    ''' <summary>
    ''' The current SIGN_OUT value is sent as the body, converted through CBit, together with the
    ''' DO_ALL_DEVICE_SIGN_OUT command.
    ''' </summary>
    Public Shared Sub RequestAllDeviceSignout()
        Try
            Dim pMsg As New OM.Packet.protocol.client.Message() With {.Type = OM.Packet.protocol.client.MessageType.normal, .From = ExClient.Client().MyJid}
            pMsg.SetAttribute("mt", 5)
            pMsg.SetAttribute("cmd", PacketCommand.DO_ALL_DEVICE_SIGN_OUT)
            pMsg.Body = OM.Common.Func.CBit(SIGN_OUT)
            ExClient.Client().Send(pMsg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestLeaveGroupChat()
        Try

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks a group chat peer for logs newer than the last message stored for gchatKey. The sender
    ''' JID is "gchatKey/UserKey", and SendGroupChatHistory reads that resource as the address to
    ''' reply to. "mid" is left out when nothing is stored, which makes the responder send its whole
    ''' log.
    ''' </summary>
    Public Shared Sub RequestGroupChatPrevLogs(ByVal gchatKey As String, ByVal toJID As Jid)
        Try
            'To preventing group chat previous logs checking
            If Not PREVIOUS_GROUP_CHAT_MESSAGE Then
                Exit Sub
            End If

            Dim mID As String = OMLOGDB.GetLastMessagIDInGroupChat(gchatKey)
            Dim pMsg As New OM.Packet.protocol.client.Message() With {.Type = OM.Packet.protocol.client.MessageType.normal,
                .From = New Jid(String.Format("{0}/{1}", gchatKey, ExClient.Client().UserKey)),
                .To = toJID}

            pMsg.SetAttribute("cmd", PacketCommand.GROUP_CHAT_PREVIOUS_LOGS_CHECKING)

            If Not String.IsNullOrEmpty(mID) Then
                pMsg.SetAttribute("mid", mID)
            End If

            ExClient.Client().Send(pMsg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Answers a history request by sending each stored log as its own groupchat message to the
    ''' requester, in order. The message Id, flags and reply id are preserved, and the original
    ''' creation time travels in a Delay child.
    ''' </summary>
    Public Shared Sub SendGroupChatHistory(ByVal m As OM.Packet.protocol.client.Message)
        Try
            Dim gChatKey As String = m.From.Bare

            'To preventing group chat previous logs checking
            If Not PREVIOUS_GROUP_CHAT_MESSAGE Then
                Exit Sub
            End If

            ' The requester's own JID is carried in the resource of the room JID, as built in
            ' RequestGroupChatPrevLogs.
            Dim toJID As New Jid(m.From.Resource)
            Dim taskID As String = m.GetAttribute("tsid")
            Dim mID As String = m.GetAttribute("mid")
            Dim lstUlogs As List(Of UserLog) = OMLOGDB.GetGroupChatLogforRecentTab(gChatKey)

            ' OMLOGDB returning Nothing means nothing is sent; an empty list also ends at the
            ' count check below.
            If lstUlogs Is Nothing Then Exit Sub
            Dim fulogs As List(Of UserLog)
            If Not String.IsNullOrEmpty(mID) Then
                fulogs = New List(Of UserLog)

                ' Walks newest to oldest and stops at the requester's last known id. With logs
                ' A,B,C,D and mid B it collects D,C; the reverse below gives C,D. If mid is not
                ' found, the whole list is collected.
                For i As Integer = lstUlogs.Count - 1 To 0 Step -1
                    Dim u As UserLog = lstUlogs(i)

                    If u.MessageID.Equals(mID) Then
                        Exit For
                    End If
                    fulogs.Add(u)
                Next
                If fulogs.Count > 0 Then fulogs.Reverse()
            Else
                ' When no "mid" was given, the full stored log is sent in its stored order.
                fulogs = lstUlogs
            End If

            If fulogs Is Nothing OrElse fulogs.Count <= 0 Then Exit Sub
            For Each ul As UserLog In fulogs
                Dim pMsg As New OM.Packet.protocol.client.Message() With {.Type = OM.Packet.protocol.client.MessageType.groupchat,
                    .To = toJID,
                    .From = New Jid(String.Format("{0}/{1}", gChatKey, ul.FromName)),
                    .Body = ul.Message,
                    .Id = ul.MessageID}

                ' The requester's "tsid" goes back as "sid" on every message, so all replies can
                ' be tied to one request.
                If Not String.IsNullOrEmpty(taskID) Then pMsg.SetAttribute("sid", taskID)
                If ul.IsFile Then pMsg.SetAttribute("fi", 1)
                If ul.IsPluginFile Then pMsg.SetAttribute("pfi", 1)
                If ul.IsRightsideNotify Then pMsg.SetAttribute("rightnotify", "1")
                If ul.IsApiNotify Then pMsg.SetAttribute("notify", "1")
                If Not String.IsNullOrEmpty(ul.ApiTitle) Then pMsg.SetAttribute("apititle", ul.ApiTitle)
                If Not String.IsNullOrEmpty(ul.ApiColor) Then pMsg.SetAttribute("color", ul.ApiColor)
                If ul.IsVoiceCall Then pMsg.SetAttribute("call", "1")
                If ul.IsAcknowledgement Then pMsg.SetAttribute("ack", "1")
                If ul.IsHtml Then pMsg.SetAttribute("ishtml", "1")
                If Not String.IsNullOrEmpty(ul.ReplyMessageID) Then pMsg.SetAttribute("rid", ul.ReplyMessageID)

                ' The Delay stamp carries the log's original creation time rather than the send
                ' time.
                Dim delay As New Delay()
                delay.From = pMsg.To
                delay.Stamp = OM.Common.Modcommon.ConvertDateString(ul.CreatedTime)
                pMsg.AddChild(delay)

                ' The same command as the request marks each reply as history, not as a live
                ' message.
                pMsg.SetAttribute("cmd", PacketCommand.GROUP_CHAT_PREVIOUS_LOGS_CHECKING)
                ExClient.Client().Send(pMsg)
            Next

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Peer servers never run this. Other clients run the sync on a thread pool thread so the zip
    ''' and transfer do not block the caller.
    ''' </summary>
    Public Shared Sub ThreadSyncPeerMessage()
        Try
            If AM_PEER_SERVER Then Exit Sub
            ThreadPool.QueueUserWorkItem(Sub(a)
                                             SyncPeerMessage()
                                         End Sub)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Written by SyncPeerMessage just before zipping and read by OnSyncFileCompleted to decide
    ''' which files the zip already contains.
    ''' </summary>
    Private Shared _syncZipStartTime As Date

    'If Peer Server have file then need to send each PC for this
    Private Shared Sub SyncPeerMessage()
        ' Zips the whole PeerServer folder, subfolders included, into TEMP_PATH and starts a
        ' FileTransfer of the zip addressed to the client's own JID. Cleanup happens in
        ' OnSyncFileCompleted. Nothing happens when the folder does not exist.
        Try
            Dim pFolder As String = IO.Path.Combine(FILE_PATH, "PeerServer")
            If Not IO.Directory.Exists(pFolder) Then Exit Sub
            Dim pZipFile As String = IO.Path.Combine(TEMP_PATH, "PeerServer.zip")
            ' An older zip is removed first so CreateZip writes a fresh archive.
            OM.Common.Func.DeleteFile(pZipFile)

            Dim zp As New FastZip()
            ' The time is taken before zipping starts, so any file written while the zip is being
            ' built counts as newer and survives the cleanup.
            _syncZipStartTime = Date.UtcNow
            zp.CreateZip(pZipFile, pFolder, True, "", "")

            If IO.File.Exists(pZipFile) Then
                Dim f As New FileTransfer()
                ' The handler is attached before Init so a completion raised during the transfer
                ' reaches OnSyncFileCompleted.
                AddHandler f.FileCompleted, AddressOf OnSyncFileCompleted
                f.Init(ExClient.Client().MyJid, pZipFile, "", True, "", False, "", "", 1, "", True, "", False, "", "", "", "", False, False, False, True, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, False, False, False, False, "", "", False, 0)
            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after the sync transfer finishes and removes the folder contents that were sent, then
    ''' the zip itself.
    ''' </summary>
    Private Shared Sub OnSyncFileCompleted()
        Try
            Dim pFolder As String = IO.Path.Combine(FILE_PATH, "PeerServer")
            If Not IO.Directory.Exists(pFolder) Then Exit Sub

            ' Only files last written before the zip was made are deleted; the folder goes once it
            ' holds no files.
            For Each f As String In IO.Directory.GetFiles(pFolder, "*", IO.SearchOption.AllDirectories)
                ' With the zip started at 10:00, a file last written at 09:59 is deleted and one
                ' written at 10:01 is kept for the next sync.
                If IO.File.GetLastWriteTimeUtc(f) < _syncZipStartTime Then IO.File.Delete(f)
            Next
            ' The folder and its empty subfolders are removed only when no file remains anywhere
            ' beneath it.
            If IO.Directory.GetFiles(pFolder, "*", IO.SearchOption.AllDirectories).Length = 0 Then IO.Directory.Delete(pFolder, True)
            OM.Common.Func.DeleteFile(IO.Path.Combine(TEMP_PATH, "PeerServer.zip"))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a roster set IQ from every active database user and processes it on the UI thread.
    ''' The group falls back from NewGroupName to GroupName to "Others". Users placed in "Others" or
    ''' lacking a display name get a vCard request. The current user's row also refreshes the
    ''' client's UserKey, MyJid, displayed name and group name. skipCurrentUser drops that row
    ''' entirely, skipping both the refresh and the roster entry.
    ''' </summary>
    Public Shared Sub RosterFromDB(Optional skipCurrentUser As Boolean = False, Optional skipPresence As Boolean = False)
        Try
            Dim ulst() As OM.OMDB.DTO.User = OMDB.GetActiveUserList()
            Dim rosterIq As New OM.Packet.protocol.iq.RosterIq()
            rosterIq.Type = OM.Packet.protocol.client.IqType.set

            rosterIq.Query = New OM.Packet.protocol.iq.Roster()

            Dim isNewUser As Boolean
            For Each u As OM.OMDB.DTO.User In ulst
                isNewUser = False
                If String.IsNullOrEmpty(u.NewGroupName) Then u.NewGroupName = u.GroupName
                If String.IsNullOrEmpty(u.NewGroupName) Then
                    u.NewGroupName = "Others"
                    isNewUser = True
                End If

                If u.ServerUserID = ExClient.Client().UserId Then
                    If skipCurrentUser Then Continue For
                    ' UserKey must be set before MyJid, because the new JID is built from it.
                    ExClient.Client().UserKey = u.UserKey
                    ExClient.Client().MyJid = New OM.Packet.Jid(ExClient.Client().UserKey)
                    frmMain.SetCurrentUserName(u.DisplayName)
                    ExClient.Client().Groupname = u.NewGroupName.Trim()
                End If

                Dim i As New OM.Packet.protocol.iq.RosterItem()
                i.Name = u.DisplayName
                If String.IsNullOrEmpty(i.Name) Then isNewUser = True
                i.Subscription = OM.Packet.protocol.iq.SubscriptionType.none
                ' The JID is the user key, or the numeric user id when no key exists; the vCard
                ' request below uses the same choice.
                i.Jid = New OM.Packet.Jid(IIf(String.IsNullOrEmpty(u.UserKey), u.UserID, u.UserKey))
                If u.UserPhoto IsNot Nothing Then i.SetAttribute("pk", u.UserPhoto.PhotoKey)
                If u.IsHidden Then i.SetAttribute("hd", "1")
                If Not String.IsNullOrEmpty(u.PersonalMessage) Then i.SetAttribute("pmsg", u.PersonalMessage)
                i.AddGroup(u.NewGroupName)

                ' Rank is sent only when it has a value greater than zero.
                If u.Rank IsNot Nothing AndAlso u.Rank > 0 Then
                    i.SetAttribute("rank", u.Rank.ToString)
                End If

                rosterIq.Query.AddChild(i)

                If isNewUser Then
                    'Get vcard for new user
                    RequestVCard(ExClient.Client(), If(String.IsNullOrEmpty(u.UserKey), CStr(u.UserID), u.UserKey))
                End If
            Next

            If skipPresence Then rosterIq.SetAttribute("skippresence", "1")

            ' BeginInvoke queues the work and returns at once, so the roster is not yet processed
            ' when this method returns.
            frmMain.BeginInvoke(New MethodInvoker(Sub()
                                                      ProcessRoster(ExClient.Client(), rosterIq)
                                                  End Sub))

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads a rendered chat message's id, time, sender name, pin state, read-state image class and
    ''' content flags. The id comes from "orghash" when present, else from "id". Everything up to
    ''' the first "_" is dropped, and only the next segment is kept, so "m_abc_def" gives "abc". On
    ''' any exception the fields filled so far are returned.
    ''' </summary>
    Public Shared Function GetMessageDetails(ByVal chatForm As ChatMaster, ByVal ele As mshtml.IHTMLElement) As MessageDetails
        Dim m As New MessageDetails()
        Try
            ' Unlike the attributes below, "id" is not checked with IsDBNull; a missing id makes
            ' CStr throw into the Catch, which returns an empty result.
            m.MessageId = CStr(ele.getAttribute("id", 0))
            If Not IsDBNull(ele.getAttribute("orghash", 0)) Then
                m.MessageId = CStr(ele.getAttribute("orghash", 0))
            End If

            If Not String.IsNullOrEmpty(m.MessageId) Then
                If m.MessageId.Split("_").Length > 1 Then
                    m.MessageId = m.MessageId.Split("_")(1)
                End If
            End If

            If Not IsDBNull(ele.getAttribute("tm", 0)) Then m.MessageTime = CStr(ele.getAttribute("tm", 0))
            If Not IsDBNull(ele.getAttribute("un", 0)) Then m.DisplayName = CStr(ele.getAttribute("un", 0))

            ' Inside a pin-message container the id comes from the "mid" attribute instead. It
            ' replaces the parsed id and is used for the read-state lookup below.
            If ele.parentElement IsNot Nothing AndAlso Not String.IsNullOrEmpty(ele.parentElement.className) AndAlso ele.parentElement.className.Contains("pin-message") Then
                m.MessageId = CStr(ele.getAttribute("mid", 0))
                m.IsPinMessage = True
            End If

            ' The read-state element is "b_<id>". If it has no img, ReadClassName is left unset.
            Dim elebl As HtmlElement = chatForm.webChat.Document.GetElementById(String.Format("b_{0}", m.MessageId))
            If elebl IsNot Nothing AndAlso elebl.GetElementsByTagName("img").Count > 0 Then
                m.ReadClassName = elebl.GetElementsByTagName("img")(0).GetAttribute("className")
            End If

            ' These flags come from regex checks on the element's inner HTML, not from attributes.
            m.IsDriveFile = RegexHelper.IsDriveFileLink(ele.innerHTML)
            m.IsPollMessage = RegexHelper.IsPollMessage(ele.innerHTML)
            m.IsWorkflowMessage = RegexHelper.IsWorkflowMessage(ele.innerHTML)

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return m
    End Function

    ''' <summary>
    ''' Does the same id, time, name and read-state lookup as GetMessageDetails against the view log
    ''' browser. It has no orghash or pin handling and adds the larger-file-size flag. A Nothing
    ''' element returns empty details.
    ''' </summary>
    Public Shared Function GetViewlogMessageDetails(vlog As frmViewLog, ele As mshtml.IHTMLElement) As MessageDetails
        Dim m As New MessageDetails()
        Try
            If ele Is Nothing Then Return m
            m.MessageId = CStr(ele.getAttribute("id", 0))
            If Not String.IsNullOrEmpty(m.MessageId) Then
                If m.MessageId.Split("_").Length > 1 Then
                    m.MessageId = m.MessageId.Split("_")(1)
                End If
            End If

            If Not IsDBNull(ele.getAttribute("tm", 0)) Then m.MessageTime = CStr(ele.getAttribute("tm", 0))
            If Not IsDBNull(ele.getAttribute("un", 0)) Then m.DisplayName = CStr(ele.getAttribute("un", 0))

            Dim elebl As HtmlElement = vlog.webViewLog.Document.GetElementById(String.Format("b_{0}", m.MessageId))
            If elebl IsNot Nothing AndAlso elebl.GetElementsByTagName("img").Count > 0 Then
                m.ReadClassName = elebl.GetElementsByTagName("img")(0).GetAttribute("className")
            End If
            m.IsDriveFile = RegexHelper.IsDriveFileLink(ele.innerHTML)
            m.IsLargerFileSize = RegexHelper.IsLargerFileSize(ele.innerHTML)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return m
    End Function

    ''' <summary>
    ''' Decides whether a message belongs to a group chat, a chat room or a one-to-one conversation,
    ''' and returns the conversation key. No exception is caught here, so a one-to-one message with
    ''' no From throws to the caller.
    ''' </summary>
    Public Shared Function GetMessageTypeDetails(msg As OM.Packet.protocol.client.Message) As MessageTypeDetails
        Dim m As New MessageTypeDetails()

        If (msg.From IsNot Nothing AndAlso msg.From.ToString.Contains("conference.")) _
            OrElse (msg.To IsNot Nothing AndAlso msg.To.ToString.Contains("conference.")) Then
            ' Both kinds use conference JIDs; only the "chatroom" attribute separates a chat room
            ' from a group chat.
            If msg.HasAttribute("chatroom") Then
                m.IsChatRoom = True
            Else
                m.IsGroupChat = True
            End If

            ' The key comes from From when From is the conference JID. Otherwise it comes from To,
            ' as for a message this client sent to a room.
            If msg.From IsNot Nothing AndAlso msg.From.ToString.Contains("conference.") Then
                m.Key = msg.From.Bare
                m.DisplayName = msg.From.Resource
            ElseIf msg.To IsNot Nothing Then
                m.DisplayName = msg.To.Resource
                m.Key = msg.To.Bare
            End If
        Else
            Dim k As String = msg.From.Bare
            Dim offline As Boolean
            'Setting offline message
            If String.IsNullOrEmpty(k) Then
                k = msg.From.ToString()
                offline = True
            End If
            Dim uid As Long = UserID(k)
            Dim msgUser As LUser = UserCollection.GetUser(uid)

            If offline AndAlso msgUser IsNot Nothing Then
                k = msgUser.Key
            End If

            'Setting own message
            If uid = ExClient.Client().UserId AndAlso msg.To IsNot Nothing Then
                uid = UserID(msg.To)
                k = msg.To.Bare.ToString
                msgUser = UserCollection.GetUser(uid)

                ' A recipient JID with no server part is replaced by the stored user key when the
                ' user is known.
                If msg.To.Server Is Nothing AndAlso msgUser IsNot Nothing Then
                    k = msgUser.Key
                End If
            End If

            m.Key = k
            m.UserId = uid
        End If
        Return m
    End Function
    Public Shared Sub RequestActiveDevice(ByVal u As LUser)
    End Sub
End Class
