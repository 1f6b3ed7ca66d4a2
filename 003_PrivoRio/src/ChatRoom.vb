' Keeps the client's local chat-room store, contact grid and open room windows in step with the
' server. RequestChatRoomLog compares the server's room list with OMDB, deletes rooms that are
' gone, and asks for configuration forms where a room changed. CreateChatRoom applies an incoming
' configuration: it stores the room and its users, updates the grid or the open window, and queues
' new rooms in _newRooms so that RequestNewChatRoomMessage can fetch their messages.
' RequestChatroomMessage and RequestAcknowledgedChatRoomMessageIDLog build pipe-and-semicolon
' payloads, sending one message per run of rooms on the same remote server.
' ChatRoomAckLastMessageIDs is filled by AddAckLastMessageIDs and emptied by
' RequestAcknowledgedChatRoomMessageIDLog. The _chatroomInfos cache is built lazily by
' GetAllChatRooms and dropped by ClearChatRoomsInMemory whenever rooms are added, renamed or
' deleted.
Imports System.Text
Imports OM.Packet.protocol
Imports OM.Client
Imports OM.OMDB.DTO
Imports DTO = OM.OMDB.DTO
Imports OM.User
Imports OM.Common

Public Class ChatRoom

#Region "Create Delete ChatRoom"

    ''' <summary>
    ''' Acknowledgement log rows waiting to be sent. AddAckLastMessageIDs appends to it, and
    ''' RequestAcknowledgedChatRoomMessageIDLog reads it and then sets it back to Nothing, so each
    ''' batch goes out once. It stays Nothing until the first append.
    ''' </summary>
    Private Shared ChatRoomAckLastMessageIDs As List(Of LastChatRoomLog)

    ''' <summary>
    ''' Applies a room configuration IQ whose sender's bare JID is the room key. The attributes and
    ''' the x data form are parsed into a member string of "userID|role|remoteKey" entries. The room
    ''' and its users are upserted into OMDB. A new room, or a remote room that is inactive, is
    ''' added to the grid and queued for a message request; any other room is edited in the grid and
    ''' its open window is refreshed.
    ''' </summary>
    Public Shared Sub CreateChatRoom(iq As client.IQ)
        Try
            Dim roomKey As String = iq.From.Bare
            Dim xEven As Element = iq.Query.SelectSingleElement("x")
            Dim roomName As String = String.Empty
            Dim userRoles As x.Field

            Dim sbuilder As New StringBuilder
            Dim curUserRole As String = Nothing
            Dim dt As DateTime
            ' notify starts as True and is passed to AddChatRoom in that state. The "notify"
            ' attribute is applied only afterwards, through UpdateChatRoomNotification, so a room
            ' stored without that attribute keeps notifications on.
            Dim [notify] As Boolean = True
            Dim leaveroom As Boolean = True
            Dim adminOnlyChat As Boolean = False
            Dim isRemoteServer As Boolean = False
            Dim remoteServerID As Long = 0
            ' A missing pkey becomes an empty string, so the later comparisons with the stored
            ' PhotoKey and the IsNullOrEmpty checks treat absent and empty alike. pinMessage stays
            ' Nothing when absent and is only turned into an empty string on the edit path.
            Dim photoKey As String = iq.GetAttribute("pkey")
            Dim hasAdminOnlyChat As Boolean = iq.HasAttribute("adminonlychat")
            Dim pinMessage As String = iq.GetAttribute("pinmsg")
            If photoKey Is Nothing Then photoKey = String.Empty

            dt = StringHelper.UTCFormatDate(iq.GetAttribute("dt"))

            ' When the attribute is present, any value other than "1" sets the flag to False; when
            ' it is absent, the default (True) stays.
            If iq.HasAttribute("leaveroom") Then leaveroom = iq.GetAttribute("leaveroom").Equals("1")

            ' hasAdminOnlyChat is kept separately because it also decides, after the users are
            ' stored, whether an open window's chat args get the new admin-only setting.
            If hasAdminOnlyChat Then
                adminOnlyChat = iq.GetAttribute("adminonlychat").Equals("1")
            End If

            ' rsid is read only when the remoteserver attribute is present. If TryParse fails,
            ' remoteServerID is left at 0, which the later calls treat as the local server.
            If iq.HasAttribute("remoteserver") Then
                isRemoteServer = iq.GetAttribute("remoteserver").Equals("1")
                If iq.HasAttribute("rsid") Then
                    Long.TryParse(iq.GetAttribute("rsid"), remoteServerID)
                End If
            End If
            ' If the IQ has no x element, xEven is Nothing, this loop throws, and the whole
            ' handler ends in the Catch with nothing stored.
            For Each childNode As Node In xEven.ChildNodes
                If childNode.GetType.Equals(GetType(x.Field)) Then
                    userRoles = DirectCast(childNode, x.Field)
                    ' Owners, admins and members get the role letters O, A and M. curUserRole is
                    ' passed ByRef and set whenever the current user appears in a non-remote list,
                    ' so the field that comes last in the form wins when the user is listed twice.
                    Select Case userRoles.Var
                        Case "muc#roomconfig_roomname"
                            roomName = userRoles.FieldValue
                        Case "muc#roomconfig_roomowners"
                            sbuilder.Append(GetValueChildNodes(userRoles.ChildNodes, "O", curUserRole, isRemoteServer))
                        Case "muc#roomconfig_roomadmins"
                            sbuilder.Append(GetValueChildNodes(userRoles.ChildNodes, "A", curUserRole, isRemoteServer))
                        Case "muc#roomconfig_roommembers"
                            sbuilder.Append(GetValueChildNodes(userRoles.ChildNodes, "M", curUserRole, isRemoteServer))
                    End Select
                End If
            Next

            'remove extra ";" if exists
            If sbuilder.Length > 1 Then sbuilder.Remove(sbuilder.Length - 1, 1)
            ' The room is read before AddChatRoom runs, so cRoom reflects the previous state. The
            ' cache is dropped when the room is new or its name or photo changed, because
            ' _chatroomInfos holds names and photo paths.
            Dim cRoom As DTO.ChatRoom = Modcommon.OMDB.GetChatRoom(roomKey)
            If cRoom Is Nothing OrElse (cRoom IsNot Nothing AndAlso (Not cRoom.ChatRoomName = roomName OrElse Not cRoom.PhotoKey = photoKey)) Then
                ClearChatRoomsInMemory()
            End If

            ' ChatRoomKey and NewChatRoomKey are both set to the incoming key. The returned ID is
            ' reused for the notification update, the user list and the grid row.
            Dim chatRoomID = Modcommon.OMDB.AddChatRoom(New DTO.ChatRoom() With {.ChatRoomKey = roomKey, .ChatRoomName = roomName, .NewChatRoomKey = roomKey, .NewChatRoomName = roomName, .PhotoKey = photoKey,
                                        .ChatRoomNotification = [notify], .UpdatedDate = dt, .LeaveRoom = leaveroom, .AdminOnlyChat = adminOnlyChat, .IsRemoteServer = isRemoteServer, .RemoteServerID = remoteServerID, .PinMessage = pinMessage})

            If iq.HasAttribute("notify") Then
                [notify] = iq.GetAttribute("notify").Equals("1")
                Modcommon.OMDB.UpdateChatRoomNotification(chatRoomID, [notify])
            End If

            ' The member string has no trailing ";". Two users give "12|O|;34|M|", which
            ' Split(";") counts as 2 for the grid. An empty string still splits into one element,
            ' so the grid then shows a count of 1.
            Modcommon.OMDB.AddChatRoomUsers(chatRoomID, sbuilder.ToString, isRemoteServer)
            ' This must run after AddChatRoomUsers, because SetAdminOnlyChatToXArg re-reads from
            ' OMDB whether the current user is an owner or admin.
            If hasAdminOnlyChat Then
                SetAdminOnlyChatToXArg(roomKey, adminOnlyChat)
            End If

            ' A room counts as new here if it was not stored before, or if it is a remote room
            ' marked inactive. The "Chat Rooms" group is created first when it is missing or
            ' empty, so the row has somewhere to go.
            If cRoom Is Nothing OrElse (cRoom.IsRemoteServer AndAlso Not cRoom.IsActive) Then
                If GroupCollection.GetGroup("Chat Rooms") Is Nothing OrElse (GroupCollection.GetGroup("Chat Rooms").UsersListCount = 0) Then
                    frmUsers.AddChatRoomGroup()
                End If
                frmUsers.AddChatRoomsToGrid(roomKey, roomName, chatRoomID, curUserRole, sbuilder.ToString.Split(";").Count, True, True, leaveroom, False, photoKey)

                ' Every key added before the scheduled task runs is sent in one request, because
                ' RequestNewChatRoomMessage takes the whole list and then sets it to Nothing.
                If _newRooms Is Nothing Then _newRooms = New List(Of String)
                _newRooms.Add(roomKey)
                ' remoteServerID travels as the task argument and arrives as args(0) in
                ' RequestNewChatRoomMessage.
                ToDoIntervalTask.Add("REQUESTNEWCHATROOMMESSAGE", AddressOf RequestNewChatRoomMessage, 5, remoteServerID)
            Else
                ' The grid row is found by the stored key and old name, and is then given the new
                ' name, role, member count and flags.
                frmUsers.EditChatRoomsInGrid(cRoom.GetRoomKey, cRoom.GetRoomName, roomName, curUserRole, sbuilder.ToString.Split(";").Count, [notify],
                                             leaveroom, adminOnlyChat, photoKey)
                If pinMessage Is Nothing Then pinMessage = String.Empty
                UpdateChatRoomWindow(roomKey, pinMessage)
            End If

            ' Photo handling. If a stored room's photo key changed, the old photo is deleted; then
            ' either the new profile is fetched through RoomProfileHelper or, when the key was
            ' cleared, the default c_hash image is raised. A new room with no photo key skips this
            ' block.
            If (cRoom IsNot Nothing AndAlso Not cRoom.PhotoKey = photoKey) OrElse (cRoom Is Nothing AndAlso Not String.IsNullOrEmpty(photoKey)) Then
                If cRoom IsNot Nothing Then Actions.DeleteRoomPhoto(cRoom.PhotoKey)
                If Not String.IsNullOrEmpty(photoKey) Then
                    RoomProfileHelper.AddRoom(remoteServerID, roomKey)
                Else
                    EventHandlers.RaiseSetRoomPhoto(roomKey, Nothing, HtmlHelper.EmbedImageToSourcePath(My.Resources.c_hash, "c_hash.png"))
                End If
            End If

            ' Runs work queued under this room key, such as a message that
            ' CreateChatRoomForm(xCon, msg) could not show because the room was not stored yet.
            ToDoTask.DoTask(roomKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Room keys collected by CreateChatRoom between scheduling and running
    ''' RequestNewChatRoomMessage. Nothing means no rooms are pending.
    ''' </summary>
    Private Shared _newRooms As List(Of String)

    ''' <summary>
    ''' Fetches messages for rooms that were just created. It first loads their acknowledgement IDs
    ''' and resets the chat-room log flag. The server ID from args(0) is kept only if every stored
    ''' room in the list belongs to that server. Example: pending rooms A (RemoteServerID 5) and B
    ''' (RemoteServerID Nothing) with args "5": B's GetValueOrDefault gives 0, which differs from 5,
    ''' so rsID becomes 0 and no server filter is applied.
    ''' </summary>
    Private Shared Sub RequestNewChatRoomMessage(args() As String)
        Try
            If _newRooms Is Nothing OrElse _newRooms.Count = 0 Then Exit Sub
            AddAckLastMessageIDs(_newRooms.ToArray)
            NewMessageChatroomHelper.InitQueue()
            Modcommon.END_CHATROOM_LOG = False
            Dim rsID As Long = 0
            If args.Count > 0 Then
                Long.TryParse(args(0), rsID)
            End If
            If rsID > 0 Then
                Dim keys As List(Of String) = _newRooms
                Dim allRooms = Modcommon.OMDB.GetChatRooms()
                If allRooms IsNot Nothing AndAlso allRooms.Any(Function(c) keys.Contains(c.GetRoomKey) AndAlso c.RemoteServerID.GetValueOrDefault <> rsID) Then rsID = 0
            End If
            ' With rsID 0, the public overload walks every stored room. The pending keys are sent
            ' after the other rooms of the same ordering group.
            RequestChatroomMessage(_newRooms.ToArray, , , rsID)
            _newRooms = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends rather than replaces, so repeated calls before the list is consumed can hold several
    ''' rows for one room. The consumer takes the first row per key, so the earliest added row wins.
    ''' </summary>
    Private Shared Sub AddAckLastMessageIDs(roomIDs() As String)
        Try
            If ChatRoomAckLastMessageIDs Is Nothing Then ChatRoomAckLastMessageIDs = New List(Of LastChatRoomLog)
            ChatRoomAckLastMessageIDs.AddRange(Modcommon.OMLOGDB.GetAcknowledgementChatRoomLastMessageIDs(roomIDs))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the x.Value children of one role field into "userID|role|remoteKey;" entries. For a
    ''' remote server each value is "user||remoteKey", split on "||": "alice||rk9" with role "A"
    ''' gives "&lt;id of alice&gt;|A|rk9;". Local values give "&lt;id&gt;|M|;" and may set
    ''' curUserRole. If the inner block fails, for example on a remote value with no "||" so
    ''' parts(1) is out of range, the entries built so far are still returned.
    ''' </summary>
    Private Shared Function GetValueChildNodes(ndList As OM.Packet.protocol.NodeList, role As String, ByRef curUserRole As String, Optional isRemoteServer As Boolean = False) As String
        Try
            Dim sb As New StringBuilder()
            Try
                Dim val As String
                Dim userID As Long
                Dim remoteUserKey As String
                ' The current user's ID is read once, so each local entry can be checked against
                ' it to find this user's own role.
                Dim curUserID As Long = ExClient.Client.UserId

                For Each m As OM.Packet.protocol.Node In ndList
                    If m.GetType.Equals(GetType(x.Value)) Then
                        remoteUserKey = String.Empty
                        If isRemoteServer Then
                            Dim parts = Split(m.Value, "||")
                            userID = Modcommon.UserID(parts(0))
                            val = userID
                            remoteUserKey = parts(1)
                        Else
                            userID = Modcommon.UserID(m.Value)
                            val = userID
                            If curUserID = userID Then
                                curUserRole = role
                            End If
                        End If
                        sb.AppendFormat("{0}|{1}|{2};", val, role, remoteUserKey)
                    End If
                Next
            Catch ex As Exception
                LogData("GetValueChildNodes1", ex)
            End Try

            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    'Close Chatroom Form That are not in the Chatroom
    Public Shared Sub CloseChatRoomForm(st As String)
        ' Does nothing when no group chat form is open for the key. The form's extended args are
        ' looked up so that ICHAT_TABS closes the matching tab.
        Try
            Dim chatForm As ChatMaster = Nothing
            If ICHAT_TABS.IsGroupChatFormExsits(st) Then chatForm = ICHAT_TABS.GetGroupChatForm(st)
            If chatForm IsNot Nothing Then
                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatForm, st)
                ICHAT_TABS.CloseChatRoomForm(chatForm, xArg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a removal presence from a room. The resource names the removed user; a presence with
    ''' no resource means the current user. Self-removal deletes the room, its photo and its grid
    ''' row, then shows a notice and closes the window. Removal of someone else deletes only that
    ''' user and refreshes the grid and window. Unknown rooms exit before the cache is cleared.
    ''' </summary>
    Public Shared Sub DeleteChatRoom(pres As client.Presence)
        Try
            Dim roomKey As String = pres.From.Bare
            Dim userID As Integer

            If pres.From.Resource IsNot Nothing Then
                userID = Modcommon.UserID(pres.From.Resource)
            Else
                userID = ExClient.Client.UserId
            End If

            Dim cRoom = Modcommon.OMDB.GetChatRoom(roomKey)
            If cRoom Is Nothing Then Exit Sub

            If userID = ExClient.Client.UserId Then
                Modcommon.OMDB.DeleteChatRoom(cRoom.ChatRoomID)
                Actions.DeleteRoomPhoto(cRoom.PhotoKey)
                frmUsers.InvodeDeleteChatRoomInGrid(cRoom.GetRoomName, roomKey)
                Dim msg As String = String.Format("{0} {1}", "You are removed from", cRoom.GetRoomName)
                Modcommon.ShowChatRoomNotification(msg)
                CloseChatRoomForm(cRoom.GetRoomKey)
            Else
                Modcommon.OMDB.DeleteChatRoomUser(cRoom.ChatRoomID, userID)
                Dim chatroomUsers As List(Of ChatRoomUser) = Modcommon.OMDB.GetChatRoomUsers(cRoom.ChatRoomID)
                ' The current user's own row among the remaining users supplies the role and
                ' member count for the grid. If the current user is not in the list, nothing
                ' further is updated.
                Dim user As ChatRoomUser = chatroomUsers.Where(Function(u) u.ServerUserID = ExClient.Client.UserId).FirstOrDefault
                If chatroomUsers IsNot Nothing AndAlso user IsNot Nothing Then
                    frmUsers.EditChatRoomsInGrid(cRoom.GetRoomKey, cRoom.GetRoomName, cRoom.GetRoomName, user.Role, chatroomUsers.Count, True,
                                                 cRoom.LeaveRoom.Value, cRoom.AdminOnlyChat.Value, cRoom.PhotoKey)
                    UpdateChatRoomWindow(roomKey)
#Region "Notification Part"
                    'Got removed
                    If user.Role = "M" Then Exit Sub
                    ' Only owners and admins get past the member check above. The removal notice
                    ' is written only into a form that already existed; when none existed, the
                    ' room is opened instead and gc stays Nothing.
                    Dim gc As ChatMaster = Nothing
                    If Not ICHAT_TABS.IsGroupChatFormExsits(roomKey) Then
                        ICHAT_TABS.OpenChatRoom(cRoom, Nothing, False, True, "", "", "", False)
                    ElseIf ICHAT_TABS.IsGroupChatFormExsits(roomKey) Then
                        gc = ICHAT_TABS.GetGroupChatForm(roomKey)
                    End If

                    If gc IsNot Nothing Then
                        ExtendsGroupChat.DisplayUserRemovedMessage(gc, ICHAT_TABS.GetExtendsArg(gc, roomKey), UserCollection.GetUser(userID).Name)
                    End If
#End Region
                End If
            End If
            ' Both the self-removal and the other-user branches change room data, so the cached
            ' room infos are dropped after either.
            ClearChatRoomsInMemory()
        Catch ex As Exception
            LogData("DeleteChatRoom", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves a room. An unavailable presence flagged chatroom=1, with rsid for remote rooms, is
    ''' sent to the room. The room is then removed locally at once, the same way as a self-removal,
    ''' without waiting for a reply. The presence is built before the local delete because it needs
    ''' the stored key and server ID.
    ''' </summary>
    Public Shared Sub RequestDeleteChatRoom(chatRoomID As Integer)
        Try
            Dim cRoom = Modcommon.OMDB.GetChatRoom(chatRoomID)
            Dim pres As New client.Presence()
            If cRoom IsNot Nothing Then
                pres.To = New OM.Packet.Jid(cRoom.GetRoomKey)
                pres.Type = client.PresenceType.unavailable
                pres.SetAttribute("chatroom", "1")
                If cRoom.RemoteServerID > 0 Then pres.SetAttribute("rsid", cRoom.RemoteServerID.ToString)
                ExClient.Client.Send(pres)

                Modcommon.OMDB.DeleteChatRoom(cRoom.ChatRoomID)
                Actions.DeleteRoomPhoto(cRoom.PhotoKey)
                frmUsers.InvodeDeleteChatRoomInGrid(cRoom.GetRoomName, cRoom.GetRoomKey)
                CloseChatRoomForm(cRoom.GetRoomKey)
                ClearChatRoomsInMemory()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an IQ get in the multi-user-chat owner namespace to ask a room for its configuration.
    ''' The rsid attribute is added only for a remote server ID above 0.
    ''' </summary>
    Private Shared Sub RequestChatRoomConfigurationForm(roomKey As String, Optional remoteServerID As Long = 0)
        Try
            Dim iq As New client.IQ
            iq.Id = OM.Packet.Id.GetNextId()
            iq.From = ExClient.Client.MyJid
            iq.To = New OM.Packet.Jid(roomKey)
            iq.Type = client.IqType.get
            iq.Query = New Element("query") With {.Namespace = "http://jabber.org/protocol/muc#owner"}
            If remoteServerID > 0 Then iq.SetAttribute("rsid", remoteServerID)
            ExClient.Client.Send(iq)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Create ChatRoom Form"


    ''' <summary>
    ''' Looks the room up by ID and delegates to the DTO overload with no message. The result is
    ''' Nothing when the lookup finds nothing or an exception is logged.
    ''' </summary>
    Public Shared Function CreateChatRoomForm(xCon As XMPPClient, chatRoomID As Long, Optional SearchMessageDate As String = "", Optional SearchMessageId As String = "", Optional SearchMessage As String = "", Optional noScrolling As Boolean = False) As ChatMaster
        Dim chatForm As ChatMaster
        Try
            chatForm = CreateChatRoomForm(Modcommon.OMDB.GetChatRoom(chatRoomID), Nothing, , SearchMessageDate, SearchMessageId, SearchMessage, noScrolling)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return chatForm
    End Function

    Public Shared Sub CreateChatRoomForm(xCon As XMPPClient, msg As client.Message, Optional isBlinkWindow As Boolean = False)
        Dim roomKey As String = msg.From.Bare
        Try
            Dim cRoom = Modcommon.OMDB.GetChatRoom(roomKey)
            If cRoom IsNot Nothing Then
                CreateChatRoomForm(cRoom, msg, isBlinkWindow)
            Else
                ToDoTask.Add(xCon, roomKey, msg, False, False, 0)
            End If
        Catch ex As Exception
            LogData("CreateChatRoomForm", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any call that passes a message forces isBlinkWindow to True. No existence check is made
    ''' here; an unknown key reaches the DTO overload as Nothing and opens no window.
    ''' </summary>
    Public Shared Sub CreateChatRoomForm(roomKey As String, msg As client.Message, Optional isBlinkWindow As Boolean = False)
        Try
            Dim cRoom = Modcommon.OMDB.GetChatRoom(roomKey)
            If msg IsNot Nothing AndAlso Not isBlinkWindow Then isBlinkWindow = True
            CreateChatRoomForm(cRoom, msg, isBlinkWindow)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' All overloads end here. A Nothing room returns Nothing without touching ICHAT_TABS, and the
    ''' search arguments are passed through so the window can jump to a found message.
    ''' </summary>
    Public Shared Function CreateChatRoomForm(cRoom As DTO.ChatRoom, Optional msg As client.Message = Nothing, Optional isBlinkWindow As Boolean = False,
                                      Optional SearchMessageDate As String = "", Optional SearchMessageId As String = "", Optional SearchMessage As String = "", Optional noScrolling As Boolean = False) As ChatMaster
        Dim c As ChatMaster

        If cRoom IsNot Nothing Then
            c = ICHAT_TABS.OpenChatRoom(cRoom, msg, isBlinkWindow, False, SearchMessageDate, SearchMessageId, SearchMessage, noScrolling)
        End If
        Return c
    End Function

#End Region

#Region "Request ChatRoom Message and Log"

    ''' <summary>
    ''' Reconciles the server's room list in msg.Body with OMDB for one server. Entries are
    ''' separated by "," and their fields by "|": key|updatedDate|photoKey|lastMessageDate. Stored
    ''' rooms missing from the list are deleted. Changed or unknown rooms get a configuration
    ''' request. Last-message dates are collected for NewMessageChatroomHelper.
    ''' </summary>
    Public Shared Sub RequestChatRoomLog(msg As client.Message)
        Try
            Dim body As String = msg.Body

            If body Is Nothing Then body = String.Empty
            ' An empty body splits into one empty entry. Every stored room for this server then
            ' counts as missing and is deleted, while the second loop skips the empty entry and
            ' requests nothing.
            Dim chatrooms() As String = body.Split(",")
            Dim remoteSID As Long = 0
            If msg.HasAttribute("rsid") Then
                Long.TryParse(msg.GetAttribute("rsid"), remoteSID)
            End If
            Dim lcRooms As List(Of DTO.ChatRoom) = Modcommon.OMDB.GetChatRooms(remoteSID)
            Dim room As DTO.ChatRoom
            Dim roomKeys As New List(Of String)
            Dim lastSeenChatRooms As New List(Of DTO.ChatRoom)
            For Each rk As String In chatrooms
                roomKeys.Add(rk.Split("|")(0))
            Next

            If lcRooms IsNot Nothing AndAlso lcRooms.Count > 0 Then
                ' Each room has its own Try, so one failed delete is logged as RequestChatRoomLog1
                ' and the remaining rooms are still checked.
                For i As Short = 0 To lcRooms.Count - 1
                    Try
                        room = lcRooms(i)
                        If String.IsNullOrEmpty(room.GetRoomKey) OrElse Not roomKeys.Contains(room.GetRoomKey) Then
                            Actions.DeleteRoomPhoto(room.PhotoKey)
                            frmUsers.InvodeDeleteChatRoomInGrid(room.GetRoomName, room.GetRoomKey)
                            Modcommon.OMDB.DeleteChatRoom(room.ChatRoomID)
                            ClearChatRoomsInMemory()
                        End If
                    Catch ex As Exception
                        LogData("RequestChatRoomLog1", ex)
                    End Try
                Next
            End If

            For Each rm As String In chatrooms
                Dim channels() As String

                If Not String.IsNullOrEmpty(rm) Then
                    channels = rm.Split("|")

                    If lcRooms IsNot Nothing Then
                        ' The fourth field, when present and non-empty, records the room's last
                        ' message date. RequestChatroomMessage later uses these dates to decide
                        ' whether a room is new.
                        If channels.Length > 3 AndAlso Not String.IsNullOrEmpty(channels(3)) Then
                            lastSeenChatRooms.Add(New DTO.ChatRoom With {.ChatRoomKey = channels(0), .LastMessageDate = StringHelper.UTCFormatDate(channels(3))})
                        End If

                        ' A room matches by either its current key or its NewChatRoomKey.
                        room = lcRooms.Where(Function(c) c.ChatRoomKey = channels(0) OrElse c.NewChatRoomKey = channels(0)).FirstOrDefault
                        If room IsNot Nothing AndAlso channels.Length > 1 AndAlso Not String.IsNullOrEmpty(channels(1)) Then
                            ' Same updated date: the entry is skipped when no photo field was
                            ' sent, or when the photo key matches and is either empty or already
                            ' has a local profile. Otherwise only the photo profile is fetched.
                            ' Example: "k|d1|p" with stored date d1 and photo p but no profile for
                            ' p goes to AddRoom.
                            If room.UpdatedDate = StringHelper.UTCFormatDate(channels(1)) Then
                                If (channels.Length <= 2) OrElse
                                (room.PhotoKey = channels(2) AndAlso (String.IsNullOrEmpty(channels(2)) OrElse RoomProfileHelper.ProfileExists(channels(2)))) Then
                                    Continue For
                                End If
                                RoomProfileHelper.AddRoom(remoteSID, room.GetRoomKey)
                                Continue For
                            End If
                        End If
                    End If

                    ' Reached for unknown rooms, entries without a date, a differing date, or when
                    ' no rooms are stored; the server is asked for the full configuration.
                    RequestChatRoomConfigurationForm(channels(0), remoteSID)
                End If
            Next

            ' A local-server call (rsid 0) replaces the last-seen list. A remote call appends to
            ' the list that an earlier local call set; if no list exists yet, AddRange throws and
            ' the call is logged.
            If remoteSID = 0 Then
                ClearChatRoomsInMemory()
                NewMessageChatroomHelper.LastSeenChatrooms = lastSeenChatRooms
            Else
                NewMessageChatroomHelper.LastSeenChatrooms.AddRange(lastSeenChatRooms)
            End If
        Catch ex As Exception
            LogData("RequestChatRoomLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Full message refresh on all stored rooms. It starts a fresh queue, loads acknowledgement
    ''' IDs, fills missing last-message dates from the log database, and then requests messages.
    ''' When GetChatRooms returns Nothing, the Select throws and the refresh is only logged.
    ''' </summary>
    Public Shared Sub RequestChatroomMessage()
        Try
            NewMessageChatroomHelper.InitQueue()
            Dim cRooms = Modcommon.OMDB.GetChatRooms()
            Dim roomKeys() As String = cRooms.Select(Function(c) c.GetRoomKey).ToArray
            ''update the acknowledgment log
            If roomKeys IsNot Nothing AndAlso roomKeys.Count > 0 Then
                AddAckLastMessageIDs(roomKeys)
                UpdateMissingChatRoomLastMessageDate(cRooms)
                RequestChatroomMessage(roomKeys)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds "mid" payloads for stored rooms and sends one message per run of rooms sharing a
    ''' remote server ID. With rsID above 0, only that server's rooms are walked. Keys in aRoomKeys
    ''' with no stored room are dropped by the reordering below. A room is included from its stored
    ''' LastMessageId (or as a recent new room) or from an offline log row; a room with neither adds
    ''' nothing.
    ''' </summary>
    Public Shared Sub RequestChatroomMessage(aRoomKeys() As String, Optional msgCountOnly As Boolean = False, Optional isSyncLog As Boolean = False, Optional rsID As Long = 0)
        Try
            Dim cRooms = Modcommon.OMDB.GetChatRooms()

            If rsID > 0 Then 'request only for specified remote server
                cRooms = cRooms.Where(Function(c) c.RemoteServerID = rsID).ToList
            End If

            Dim offLogs = Modcommon.OMLOGDB.GetChatRoomLastMessageIDs(aRoomKeys, Modcommon.OFFLINE_FILE_LIST.ToArray, cRooms)
            ' Requested rooms go after the remaining rooms, and each group is ordered by
            ' RemoteServerID. Server IDs can repeat across the two groups: unrequested rooms [0,5]
            ' followed by requested [0,5] form runs 0,5,0,5 and so give four sends.
            Dim roomKeyList As List(Of String) = cRooms.Where(Function(c) aRoomKeys.Contains(c.GetRoomKey)).OrderBy(Function(c) c.RemoteServerID).Select(Function(c) c.GetRoomKey).ToList()
            roomKeyList.InsertRange(0, cRooms.Where(Function(c) Not aRoomKeys.Contains(c.GetRoomKey)).OrderBy(Function(c) c.RemoteServerID).Select(Function(c) c.GetRoomKey).ToList())
            aRoomKeys = roomKeyList.ToArray

            Dim builder As New StringBuilder()
            Dim offLog As LastChatRoomLog
            Dim room As DTO.ChatRoom
            Dim syncLogBuilder As New StringBuilder()
            Dim curRSID As Long = 0
            For Each knr As String In aRoomKeys
                Dim roomRSID As Long = 0
                room = cRooms.Where(Function(c) c.ChatRoomKey = knr OrElse c.NewChatRoomKey = knr).FirstOrDefault
                If offLogs IsNot Nothing AndAlso offLogs.Count > 0 Then
                    offLog = offLogs.Where(Function(c) c.GroupChatKey = knr).FirstOrDefault
                    ' An offline log row without a MessageID is discarded, so that room can fall
                    ' through to the stored-room branch or add nothing.
                    If offLog IsNot Nothing AndAlso String.IsNullOrEmpty(offLog.MessageID) Then offLog = Nothing
                Else
                    offLog = Nothing
                End If
                'build room keys with last message ID
                If If(room IsNot Nothing, room.IsRemoteServer, False) Then roomRSID = room.RemoteServerID
                ' On a change of server, the run built so far loses its trailing ";" and is sent
                ' with the previous server's ID before the builder starts over.
                If roomRSID <> curRSID Then
                    If builder.Length > 0 Then
                        builder.Remove(builder.Length - 1, 1)
                        RequestChatroomMessage(builder.ToString(), msgCountOnly, isSyncLog, curRSID)
                    End If
                    builder.Clear()
                End If
                ' days stays 3 when there is no UpdatedDate or there is an offline log, which
                ' fails the "days < 3" test below. Example: UpdatedDate two days ago and no
                ' offline row give days = 2, so a new room qualifies.
                Dim days As Integer = 3
                If room IsNot Nothing Then
                    If room.UpdatedDate IsNot Nothing AndAlso offLog Is Nothing Then
                        days = DateDiff(DateInterval.Day, room.UpdatedDate.Value.Date, Now.Date)
                    End If
                End If
                Dim newChatroom As Boolean = False
                ' newChatroom can only become True while a last-seen list exists and this room has
                ' no entry or no date in it. With no list at all it stays False.
                If Not NewMessageChatroomHelper.LastSeenChatrooms Is Nothing Then
                    Dim lsc = NewMessageChatroomHelper.LastSeenChatrooms.Where(Function(c) c.ChatRoomKey = knr OrElse c.NewChatRoomKey = knr).FirstOrDefault
                    If lsc Is Nothing OrElse lsc.LastMessageDate Is Nothing Then
                        newChatroom = True
                    End If
                End If

                If room IsNot Nothing AndAlso (Not String.IsNullOrEmpty(room.LastMessageId) OrElse (newChatroom AndAlso (days < 3))) Then
                    ' A missing UpdatedDate is set to 1900-01-01 on the room object so the format
                    ' call below always has a value.
                    If room.UpdatedDate Is Nothing Then room.UpdatedDate = #1900-01-01#
                    Dim lastMessageDate As String = String.Empty
                    If room.LastMessageDate IsNot Nothing Then
                        ' A LastMessageDate in 1900 or earlier is sent as an empty field, matching
                        ' the sentinel used above.
                        If room.LastMessageDate.Value.Year > 1900 Then
                            lastMessageDate = StringHelper.UTCFormatDate(room.LastMessageDate.Value)
                        End If
                    End If
                    ' Stored-room entry: key|lastMessageId||lastMessageDate|updatedDate. The third
                    ' field is left empty.
                    builder.AppendFormat("{0}|{1}||{2}|{3};", room.GetRoomKey, room.LastMessageId, lastMessageDate, StringHelper.UTCFormatDate(room.UpdatedDate.Value))
                ElseIf offLog IsNot Nothing AndAlso Not String.IsNullOrEmpty(offLog.MessageID) Then
                    ' Offline-log entry: key|messageId|messageIds|tillDate. The key and message ID
                    ' are also collected for the sync log saved after the loop.
                    builder.AppendFormat("{0}|{1}|{2}|{3};", offLog.GroupChatKey, offLog.MessageID, offLog.MessageIDs, StringHelper.UTCFormatDate(offLog.TillDate))
                    syncLogBuilder.AppendFormat("{0}|{1};", offLog.GroupChatKey, offLog.MessageID)
                End If
                curRSID = roomRSID
            Next

            'Save the last room message sync log
            If syncLogBuilder.Length > 0 Then
                syncLogBuilder.Remove(syncLogBuilder.Length - 1, 1)
                Actions.SaveChatRoomLastSyncMessageID(syncLogBuilder.ToString)
            End If

            ' The final run is sent with the server ID of the last room walked, since the loop
            ' only sends when the ID changes.
            If builder.Length > 0 Then
                builder.Remove(builder.Length - 1, 1)
                RequestChatroomMessage(builder.ToString, msgCountOnly, isSyncLog, curRSID)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one groupchat request carrying the payload in "mid" with mt=15 and chatroom=1, and
    ''' with mcnt, rsid and synclog only when requested. No To is set. An empty payload sends
    ''' nothing. A sync-log request also resets Modcommon.END_CHAT_LOG before sending.
    ''' </summary>
    Private Shared Sub RequestChatroomMessage(roomKeysWithMessageID As String, Optional msgCountOnly As Boolean = False, Optional isSyncLog As Boolean = False, Optional remoteServerID As Long = 0)
        Try
            If String.IsNullOrEmpty(roomKeysWithMessageID) Then Exit Sub

            Dim msg As New client.Message()
            msg.Id = GetUniqueAlphaNumericID()
            msg.Type = client.MessageType.groupchat
            msg.From = ExClient.Client.MyJid
            msg.SetAttribute("mt", 15)
            msg.SetAttribute("chatroom", "1")
            msg.SetAttribute("mid", roomKeysWithMessageID)
            If msgCountOnly Then msg.SetAttribute("mcnt", 1)
            If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)
            If isSyncLog Then
                Modcommon.END_CHAT_LOG = False
                msg.SetAttribute("synclog", 1)
            End If
            ExClient.Client.Send(msg)
        Catch ex As Exception
            LogData("RequestChatroomMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Submits the stored room's configuration as a data form: FORM_TYPE, room name, then owners,
    ''' admins and members picked by the role letters O, A and M and sent as user keys. Users with
    ''' any other role letter are left out. An unknown room key makes room Nothing, the user lookup
    ''' throws, and nothing is sent.
    ''' </summary>
    Public Shared Sub SendChatRoomForm(roomKey As String)
        Try
            Dim room = Modcommon.OMDB.GetChatRoom(roomKey)
            Dim roomUsers As List(Of ChatRoomUser) = Modcommon.OMDB.GetChatRoomUsers(room.ChatRoomID)
            Dim iq As New client.IQ
            iq.Id = OM.Packet.Id.GetNextId()
            iq.From = ExClient.Client.MyJid
            iq.To = New OM.Packet.Jid(roomKey)
            iq.Type = client.IqType.set
            iq.SetAttribute("dt", StringHelper.UTCFormatDate(Now))
            iq.Query = New Element("query") With {.Namespace = "http://jabber.org/protocol/muc#owner"}
            Dim data = New x.Data() With {.Type = x.XDataFormType.submit}
            Dim field = New x.Field With {.Var = "FORM_TYPE"}
            field.AddValue("http://jabber.org/protocol/muc#roomconfig")
            data.AddField(field)
            field = New x.Field With {.Var = "muc#roomconfig_roomname"}
            field.AddValue(room.GetRoomName)
            data.AddField(field)
            field = New x.Field With {.Var = "muc#roomconfig_roomowners"}
            For Each rm As ChatRoomUser In roomUsers
                If rm.Role.Equals("O") Then field.AddValue(OM.User.UserCollection.GetUser(rm.ServerUserID).Key)
            Next
            data.AddField(field)
            field = New x.Field With {.Var = "muc#roomconfig_roomadmins"}
            For Each rm As ChatRoomUser In roomUsers
                If rm.Role.Equals("A") Then field.AddValue(OM.User.UserCollection.GetUser(rm.ServerUserID).Key)
            Next
            data.AddField(field)
            field = New x.Field With {.Var = "muc#roomconfig_roommembers"}
            For Each rm As ChatRoomUser In roomUsers
                If rm.Role.Equals("M") Then field.AddValue(OM.User.UserCollection.GetUser(rm.ServerUserID).Key)
            Next
            data.AddField(field)
            iq.Query.AddChild(data)
            ExClient.Client.Send(iq)
        Catch ex As Exception
            LogData("*** Error in SendChatRoomForm", ex)
        End Try
    End Sub

    Public Shared Sub RequestChatroomMessage(xArg As ExtendsChatArgs, roomKeyWithMessageID As String, startingDate As Date, noOfMessages As Short, Optional galleryFilter As GalleryType = GalleryType.None)
        Try
            If xArg Is Nothing Then Exit Sub
            Dim msg As New client.Message()
            msg.Id = GetUniqueAlphaNumericID()
            msg.Type = client.MessageType.groupchat
            msg.From = ExClient.Client.MyJid
            msg.To = New OM.Packet.Jid(xArg.Key)
            msg.SetAttribute("mt", 15)
            If xArg.IsChatRoom Then msg.SetAttribute("chatroom", "1")
            msg.SetAttribute("mid", roomKeyWithMessageID)
            msg.SetAttribute("dt", StringHelper.UTCFormatDate(startingDate))
            msg.SetAttribute("tmsg", noOfMessages)
            If galleryFilter <> Modcommon.GalleryType.None Then msg.SetAttribute("filter_type", Modcommon.GalleryFilterToken(galleryFilter))
            Modcommon.LOADED_PREV_MESSAGE = False
            ToDoTask.Add(ExClient.Client, msg.Id, msg, False, False, 0)
            ExClient.Client.Send(msg)
        Catch ex As Exception
            LogData("RequestChatroomMessage1", ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Refreshes an open room window's user list and send state. The pin is redrawn only when a
    ''' value is given: CreateChatRoom turns a missing pin into an empty string so that call always
    ''' runs, while DeleteChatRoom passes none and leaves the pin as it is.
    ''' </summary>
    Public Shared Sub UpdateChatRoomWindow(roomKey As String, Optional ByVal pinMessage As String = Nothing)
        Try
            Dim chatForm As ChatMaster = Nothing
            If ICHAT_TABS.IsGroupChatFormExsits(roomKey) Then chatForm = ICHAT_TABS.GetGroupChatForm(roomKey)
            If chatForm Is Nothing Then Exit Sub
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatForm, roomKey)
            ICHAT_TABS.AddChatRoomUsers(chatForm, xArg)
            ICHAT_TABS.GroupChatDisableSend(chatForm, xArg)
            If pinMessage IsNot Nothing Then
                chatForm.DisplayPinMessage(xArg, pinMessage, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Response Chat Room Information Bits"

    ''' <summary>
    ''' The room key comes from the message's To, not its From. A body of "1" turns notifications on
    ''' and any other body turns them off; a Nothing body throws and is logged before anything is
    ''' saved.
    ''' </summary>
    Public Shared Sub UpdateChatroomNotification(m As client.Message)
        Try
            Dim roomKey As String = m.To.Bare
            Dim [notify] As Boolean = m.Body.Equals("1")
            Modcommon.OMDB.UpdateChatRoomNotificationByRoomKey(roomKey, [notify])
            Dim chatForm As ChatMaster = Nothing
            If ICHAT_TABS.IsGroupChatFormExsits(roomKey) Then chatForm = ICHAT_TABS.GetGroupChatForm(roomKey)
            If chatForm Is Nothing Then Exit Sub
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatForm, roomKey)
            ICHAT_TABS.ChangeGroupChatNotification(chatForm, xArg, [notify], False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Changes only the args of an open window; with no window, nothing is stored here.
    ''' AmOwnerGroupChat is recomputed from OMDB, so the room's users must already be saved.
    ''' </summary>
    Public Shared Sub SetAdminOnlyChatToXArg(key As String, val As Boolean)
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(key)
            If xArg IsNot Nothing Then
                xArg.IsAdminOnlyChat = val
                xArg.AmOwnerGroupChat = Modcommon.OMDB.IsChatRoomOwnerAdminUser(key, ExClient.Client.UserId)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the queued acknowledgement rows, one message per remote server, since the keys are
    ''' sorted by RemoteServerID so each server's rooms are contiguous. The Is_Above_1_5_0_Server
    ''' check picks the entry form: "A|messageId|userId|roomKey|readDate" or
    ''' "roomKey|messageId|userId|messageIds". The queue is set to Nothing after the loop even when
    ''' nothing was built.
    ''' </summary>
    Public Shared Sub RequestAcknowledgedChatRoomMessageIDLog()
        Try
            Dim cRooms = Modcommon.OMDB.GetChatRooms()
            If cRooms Is Nothing Then Exit Sub
            Dim roomKeys() As String = cRooms.OrderBy(Function(c) c.RemoteServerID).Select(Function(c) c.GetRoomKey).ToArray
            Dim offLogs = ChatRoomAckLastMessageIDs
            Dim builder As New StringBuilder
            Dim isAbove_1_5_0_Server As Boolean = Modcommon.Is_Above_1_5_0_Server()
            ' The fallback read date is two months before today's date, in the same UTC format as
            ' real read dates.
            Dim olderThanAWeek As String = StringHelper.UTCFormatDate(DateAdd(DateInterval.Month, -2, Now.Date))
            Dim curRSID As Long = 0
            For Each knr As String In roomKeys
                Dim rsid As Long = 0
                Dim room As DTO.ChatRoom = cRooms.Where(Function(c) c.ChatRoomKey = knr OrElse c.NewChatRoomKey = knr).FirstOrDefault
                Dim offLog As LastChatRoomLog
                If offLogs IsNot Nothing AndAlso offLogs.Count > 0 Then
                    offLog = offLogs.Where(Function(c) c.GroupChatKey = knr).FirstOrDefault
                Else
                    offLog = Nothing
                End If
                'build room keys with last message ID
                If If(room IsNot Nothing, room.IsRemoteServer, False) Then rsid = room.RemoteServerID
                If rsid <> curRSID Then
                    If builder.Length > 0 Then
                        builder.Remove(builder.Length - 1, 1)
                        RequestAcknowledgedChatroomMessage(builder.ToString, , , curRSID)
                    End If
                    builder.Clear()
                End If
                If offLog IsNot Nothing Then
                    Dim UserID As String = String.Empty
                    ' The user ID comes from looking up the display name. An unknown or empty name
                    ' leaves the field empty, but the entry is still sent.
                    If Not String.IsNullOrEmpty(offLog.DisplayName) Then
                        Dim user = UserCollection.GetUserByName(offLog.DisplayName)
                        If user IsNot Nothing Then UserID = user.UserId
                    End If
                    Dim msgReadDate As String = String.Empty

                    If If(room IsNot Nothing, room.IsRemoteServer, False) Then rsid = room.RemoteServerID
                    If isAbove_1_5_0_Server Then
                        ' A read date in 1900 or earlier is replaced by the two-month fallback
                        ' computed above.
                        If offLog.ReadDate.Year > 1900 Then
                            msgReadDate = StringHelper.UTCFormatDate(offLog.ReadDate)
                        Else
                            msgReadDate = olderThanAWeek
                        End If
                        builder.AppendFormat("A|{0}|{1}|{2}|{3};", offLog.MessageID, UserID, offLog.GroupChatKey, msgReadDate)
                    Else
                        builder.AppendFormat("{0}|{1}|{2}|{3};", offLog.GroupChatKey, offLog.MessageID, UserID, offLog.MessageIDs)
                    End If
                End If
                curRSID = rsid
            Next
            ChatRoomAckLastMessageIDs = Nothing

            If builder.Length > 0 Then
                builder.Remove(builder.Length - 1, 1)
                RequestAcknowledgedChatroomMessage(builder.ToString, , , curRSID)
            End If
        Catch ex As Exception
            LogData("RequestAcknowledgedChatRoomMessageIDLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an acknowledgement request with mt=5 and chatroom=1. When the Is_Above_1_5_0_Server
    ''' check passes, cmd is 89 and rsid is added for remote servers; otherwise cmd is 74 with
    ''' rmtype "A" and no rsid. Dates are added only when their year is after 1900, so the default
    ''' 1900-01-01 leaves them out. The start date is sent as both dt and sdt.
    ''' </summary>
    Public Shared Sub RequestAcknowledgedChatroomMessage(roomKeysWithMessageID As String, Optional startDate As DateTime = #1900-01-01#, Optional endDate As DateTime = #1900-01-01#, Optional remoteServerID As Long = 0)
        Try
            Dim msg As New client.Message
            msg.Type = client.MessageType.groupchat
            msg.From = ExClient.Client.MyJid
            msg.SetAttribute("chatroom", "1")
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("mid", roomKeysWithMessageID)
            If Modcommon.Is_Above_1_5_0_Server Then
                msg.SetAttribute("cmd", 89)
                If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)
            Else
                msg.SetAttribute("cmd", 74)
                msg.SetAttribute("rmtype", "A")
            End If
            If startDate.Year > 1900 Then
                msg.SetAttribute("dt", StringHelper.UTCFormatDate(startDate))
                msg.SetAttribute("sdt", StringHelper.UTCFormatDate(startDate))
            End If
            If endDate.Year > 1900 Then msg.SetAttribute("edt", StringHelper.UTCFormatDate(endDate))
            ExClient.Client.Send(msg)
        Catch ex As Exception
            LogData("RequestChatroomMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies read receipts from the body: comma-separated entries with "|" fields. When the
    ''' Is_Above_1_5_0_Server check passes, the fields are type, messageId, readDate, userId,
    ''' roomKey, tableName and displayName; otherwise the room key is field 0. The rows are saved to
    ''' the log database, acknowledgements are reloaded, and open loaded windows are updated per
    ''' room.
    ''' </summary>
    Public Shared Sub UpdateReadMessages(m As client.Message)
        Try
            Dim lastSeenChatRooms As New List(Of LastChatRoomLog)

            Dim lastMIDS() As String = m.Body.Split(",")
            Dim chatRoomKey As String
            Dim isAbove_1_5_0_Server As Boolean = Modcommon.Is_Above_1_5_0_Server()

            For Each lm As String In lastMIDS
                If Not String.IsNullOrEmpty(lm) Then
                    Dim info As String() = lm.Split("|")
                    Dim UserID As Long
                    Dim displayName As String = String.Empty
                    Dim messageID As String
                    Dim readDate As Date
                    Dim tableName As String = String.Empty
                    If isAbove_1_5_0_Server Then
                        chatRoomKey = DownloadLogsHelper.ReadReplaceData(info(4))
                        ' Entries of type "RE" are skipped entirely and add no row.
                        Select Case info(0)
                            Case "RE"
                                Continue For
                        End Select
                    Else
                        chatRoomKey = DownloadLogsHelper.ReadReplaceData(info(0))
                    End If

                    messageID = info(1)
                    ' Field 2 is both the read date and the basis for the fallback table name
                    ' below.
                    readDate = ToDateTime(info(2))
                    If info.Length > 5 Then
                        tableName = DownloadLogsHelper.ReadReplaceData(info(5))
                        If info.Length > 6 AndAlso Not String.IsNullOrEmpty(info(6)) Then
                            displayName = info(6)
                        End If
                    End If

                    ' A missing table name is derived from the read date through CTableName.
                    If String.IsNullOrEmpty(tableName) Then tableName = Modcommon.OMLOGDB.CTableName(readDate)
                    Long.TryParse(info(3), UserID)
                    ' The display name is looked up from the user ID only when the entry did not
                    ' carry one; an unknown user leaves it empty.
                    If UserID > 0 AndAlso String.IsNullOrEmpty(displayName) Then
                        Dim user = UserCollection.GetUser(UserID)
                        If user IsNot Nothing Then displayName = user.Name
                    End If

                    lastSeenChatRooms.Add(New LastChatRoomLog With {.GroupChatKey = chatRoomKey, .MessageID = messageID, .ReadDate = readDate, .DisplayName = displayName, .TableName = tableName})
                End If
            Next

            If lastSeenChatRooms.Count > 0 Then
                ' Rows are sorted by room, then message ID, then read date before being written,
                ' so each room's rows stay together.
                lastSeenChatRooms = lastSeenChatRooms.OrderBy(Function(r) r.GroupChatKey).ThenBy(Function(r) r.MessageID).ThenBy(Function(r) r.ReadDate).ToList()
                Modcommon.OMLOGDB.UpdateChatRoomAcknowledgedUsers(ExClient.Client.Displayname, lastSeenChatRooms)
                AckActions.LoadAcknowledgementMessages()
                Dim chatRooms() As String = lastSeenChatRooms.Select(Function(ack) ack.GroupChatKey).Distinct.ToArray
                If chatRooms IsNot Nothing AndAlso chatRooms.Count > 0 Then
                    Dim chatRoomUserLogs As List(Of LastChatRoomLog)
                    Dim gc As ChatMaster
                    For Each ck As String In chatRooms
                        chatRoomKey = ck
                        If ICHAT_TABS.IsGroupChatFormExsits(chatRoomKey) Then
                            gc = ICHAT_TABS.GetGroupChatForm(chatRoomKey)
                            ' Only windows that exist and report IsLoaded get their
                            ' acknowledgement marks redrawn; other rooms pick the data up from the
                            ' log database.
                            If gc.IsLoaded Then
                                chatRoomUserLogs = lastSeenChatRooms.Where(Function(r) r.GroupChatKey = chatRoomKey).ToList
                                If chatRoomUserLogs IsNot Nothing AndAlso chatRoomUserLogs.Count <> 0 Then
                                    gc.ThreadUpdatAckMessages(chatRoomUserLogs)
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            ' Runs even when no entry was parsed. The recent tab reload is scheduled under the
            ' "RECENTTAB" key with 5 as its interval argument.
            NewMessageChatroomHelper.OpenChatroom()

            ToDoIntervalTask.Add("RECENTTAB", AddressOf Actions.LoadRecentTab, 5)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Group Chat Log"

    ''' <summary>
    ''' Builds "messageId|userId|messageIds" for one group chat row. The user ID comes from the
    ''' display name and is left empty when unknown; a Nothing row sends nothing.
    ''' </summary>
    Public Shared Sub RequestAcknowledgedGroupChatMessageIDLog(uLog As LastChatRoomLog)
        Try
            If uLog Is Nothing Then Exit Sub
            Dim UserID As String = String.Empty
            If Not String.IsNullOrEmpty(uLog.DisplayName) Then
                Dim user = UserCollection.GetUserByName(uLog.DisplayName)
                If user IsNot Nothing Then UserID = user.UserId
            End If

            RequestAcknowledgedGroupChatMessage(String.Format("{0}|{1}|{2}", uLog.MessageID, UserID, uLog.MessageIDs))
        Catch ex As Exception
            LogData("RequestAcknowledgedChatRoomMessageIDLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the group chat form of the acknowledgement request: mt=5, cmd=74 and rmtype "GA". It
    ''' carries no chatroom or rsid attribute.
    ''' </summary>
    Private Shared Sub RequestAcknowledgedGroupChatMessage(lastMessageIDWithUserID As String)
        Try
            Dim msg As New client.Message
            msg.Type = client.MessageType.groupchat
            msg.From = ExClient.Client.MyJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 74)
            msg.SetAttribute("mid", lastMessageIDWithUserID)
            msg.SetAttribute("rmtype", "GA")
            ExClient.Client.Send(msg)
        Catch ex As Exception
            LogData("RequestChatroomMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies group chat read receipts, whose fields are messageId, readDate, userId, groupChatKey
    ''' and, at index 5, tableName. A non-numeric user ID makes CInt throw, and the whole batch is
    ''' logged and dropped. An empty batch exits before the acknowledgement reload and the recent
    ''' tab task.
    ''' </summary>
    Public Shared Sub UpdateGroupChatReadMessages(m As client.Message)
        Try
            Dim lastSeenGroupChats As New List(Of LastChatRoomLog)
            Dim lastMIDS() As String = m.Body.Split(",")
            For Each lm As String In lastMIDS
                If Not String.IsNullOrEmpty(lm) Then
                    Dim info As String() = lm.Split("|")
                    Dim displayName As String = String.Empty
                    Dim messageID As String
                    Dim readDate As Date
                    Dim tableName As String = String.Empty
                    Dim groupChatKey As String = String.Empty
                    messageID = info(0)
                    If Not String.IsNullOrEmpty(info(2)) Then
                        Dim user As LUser = UserCollection.GetUser(CInt(info(2)))
                        If user IsNot Nothing Then displayName = user.Name
                    End If

                    If info.Length > 3 Then
                        groupChatKey = DownloadLogsHelper.ReadReplaceData(info(3))
                    End If
                    readDate = ToDateTime(info(1))
                    If info.Length > 5 Then
                        tableName = DownloadLogsHelper.ReadReplaceData(info(5))
                    End If
                    If String.IsNullOrEmpty(tableName) Then tableName = Modcommon.OMLOGDB.CTableName(readDate)
                    lastSeenGroupChats.Add(New LastChatRoomLog With {.MessageID = messageID, .ReadDate = readDate, .DisplayName = displayName, .GroupChatKey = groupChatKey, .TableName = tableName})
                End If
            Next

            If lastSeenGroupChats.Count = 0 Then Exit Sub
            lastSeenGroupChats = lastSeenGroupChats.OrderBy(Function(r) r.MessageID).ThenBy(Function(r) r.ReadDate).ToList()
            Modcommon.OMLOGDB.UpdateGroupChatAcknowledgedUsers(ExClient.Client.Displayname, lastSeenGroupChats)
            AckActions.LoadAcknowledgementMessages()
            ToDoIntervalTask.Add("RECENTTAB", AddressOf Actions.LoadRecentTab, 5)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Fills LastMessageDate only for rooms that have none, using dates from the log database. It
    ''' exits early when every room already has a date or the log has nothing.
    ''' </summary>
    Private Shared Sub UpdateMissingChatRoomLastMessageDate(cRooms As List(Of DTO.ChatRoom))
        Try
            Dim roomsWithoutKey() As String = cRooms.Where(Function(c) c.LastMessageDate Is Nothing).Select(Function(c) c.GetRoomKey).ToArray
            If roomsWithoutKey Is Nothing OrElse roomsWithoutKey.Count = 0 Then Exit Sub
            Dim meData As List(Of LastChatRoomLog) = Modcommon.OMLOGDB.GetChatRoomLastMessageDates(roomsWithoutKey)
            If meData Is Nothing OrElse meData.Count = 0 Then Exit Sub
            Modcommon.OMDB.UpdateChatRoomLastMessageDate(meData)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes every room's last message date at most once a week. It runs when the
    ''' "ChatroomMessageUpdatedDate" setting is empty or more than 6 days old: 7 days gives 7 &gt; 6
    ''' and runs, 6 days is skipped. The new timestamp is saved before the work starts, so a later
    ''' failure still waits a full week.
    ''' </summary>
    Public Shared Sub UpdateChatroomMessageDate()
        Try
            Dim updatedDate As String = Modcommon.OMDB.GetSettingsValue("ChatroomMessageUpdatedDate", "", False)
            Dim dt As Date
            Dim updateLastMessageDate As Boolean

            If Not String.IsNullOrEmpty(updatedDate) Then
                dt = ToDateTime(updatedDate)
                If DateDiff(DateInterval.Day, dt, Now.Date) > 6 Then updateLastMessageDate = True
            Else
                updateLastMessageDate = True
            End If

            If Not updateLastMessageDate Then Exit Sub
            Modcommon.OMDB.SaveSettingstoDB("ChatroomMessageUpdatedDate", Modcommon.OMLOGDB.ConvertDate(Now))
            Dim cRooms = Modcommon.OMDB.GetChatRooms()

            Dim roomKeys() As String = cRooms.Select(Function(c) c.GetRoomKey).ToArray

            Dim meData As List(Of LastChatRoomLog) = Modcommon.OMLOGDB.GetChatRoomLastMessageDates(roomKeys)
            If meData Is Nothing OrElse meData.Count = 0 Then Exit Sub

            Modcommon.OMDB.UpdateChatRoomLastMessageDate(meData)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "ChatRoom Info Bit"
    ''' <summary>
    ''' Returns True when the current user must not send: the chat is a room, the room is
    ''' admin-only, and the user is neither the room's owner or admin nor a global admin. If an
    ''' exception is logged, the function returns its default, False.
    ''' </summary>
    Public Shared Function ValidateAdminOnlyChat(xArg As ExtendsChatArgs) As Boolean
        Try
            If xArg.IsChatRoom AndAlso xArg.IsAdminOnlyChat AndAlso Not xArg.AmOwnerGroupChat AndAlso Not ExClient.Client.IsAdmin Then
                Return True
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same rule for a stored room, except that the owner or admin check is read from OMDB rather
    ''' than from open window args.
    ''' </summary>
    Public Shared Function ValidateAdminOnlyChat(cRoom As DTO.ChatRoom) As Boolean
        Try
            If (cRoom.AdminOnlyChat AndAlso Not Modcommon.OMDB.IsChatRoomOwnerAdminUser(cRoom.GetRoomKey, ExClient.Client.UserId) AndAlso Not ExClient.Client.IsAdmin) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Lazily built projection of the stored rooms for name, photo and ID lookups. Nothing means it
    ''' must be rebuilt.
    ''' </summary>
    Private Shared _chatroomInfos As List(Of ChatRoomInfo)

    ''' <summary>
    ''' Builds the cache on first use. If GetChatRooms returns Nothing, the cache stays Nothing and
    ''' the next call tries again. A room whose AdminOnlyChat or RemoteServerID is Nothing throws on
    ''' .Value, which is logged and leaves the cache unbuilt.
    ''' </summary>
    Public Shared Function GetAllChatRooms() As List(Of ChatRoomInfo)
        Try
            If _chatroomInfos Is Nothing Then
                Dim cRooms = Modcommon.OMDB.GetChatRooms()
                If cRooms IsNot Nothing Then _chatroomInfos = cRooms.Select(Function(c) New ChatRoomInfo() With {.ChatRoomID = c.ChatRoomID, .ChatRoomName = c.ChatRoomName, .ChatRoomKey = c.GetRoomKey, .PhotoPath = HtmlHelper.GetChatRoomImagePath(c.PhotoKey), .AdminOnlyChat = c.AdminOnlyChat.Value, .RemoteServerID = c.RemoteServerID.Value}).ToList
            End If
            Return _chatroomInfos
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps OMDB rows to ChatRoomUserInfo, keeping only the server user ID and display name.
    ''' Nothing from the database is passed on as Nothing.
    ''' </summary>
    Public Shared Function GetChatRoomUsersByRemoteServerKey(roomKey As String) As List(Of ChatRoomUserInfo)
        Try
            Dim results = Modcommon.OMDB.GetChatRoomUsersByRemoteServerKey(roomKey)
            If results Is Nothing Then Return Nothing

            Return results.Select(Function(cu) New ChatRoomUserInfo() With {.ServerUserID = cu.ServerUserID, .UserDisplayName = cu.UserDisplayName}).ToList
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string only when the cache is empty. An unknown key in a non-empty cache
    ''' gives FirstOrDefault's Nothing.
    ''' </summary>
    Public Shared Function GetChatRoomName(key As String) As String
        Try
            Dim cName As String = String.Empty
            GetAllChatRooms()
            If _chatroomInfos IsNot Nothing AndAlso _chatroomInfos.Count > 0 Then cName = _chatroomInfos.Where(Function(c) c.ChatRoomKey = key).Select(Function(c) c.ChatRoomName).FirstOrDefault
            Return cName
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown key or an empty cache. The object returned is the cached
    ''' instance itself.
    ''' </summary>
    Public Shared Function GetChatRoom(key As String) As ChatRoomInfo
        Try
            GetAllChatRooms()
            Dim cInfo As ChatRoomInfo
            If _chatroomInfos IsNot Nothing AndAlso _chatroomInfos.Count > 0 Then cInfo = _chatroomInfos.Where(Function(c) c.ChatRoomKey = key).Select(Function(c) c).FirstOrDefault
            Return cInfo
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The default c_hash image is used only when the cache is empty; an unknown key in a non-empty
    ''' cache returns Nothing.
    ''' </summary>
    Public Shared Function GetChatRoomPhotoPath(key As String) As String
        Try
            Dim photoPath As String = String.Empty
            GetAllChatRooms()
            If _chatroomInfos IsNot Nothing AndAlso _chatroomInfos.Count > 0 Then
                photoPath = _chatroomInfos.Where(Function(c) c.ChatRoomKey = key).Select(Function(c) c.PhotoPath).FirstOrDefault
            Else
                photoPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.c_hash, "c_hash.png")
            End If
            Return photoPath
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Drops the cache only; the next getter rebuilds it from OMDB. It is called after every room
    ''' add, rename, photo change or delete in this class.
    ''' </summary>
    Public Shared Sub ClearChatRoomsInMemory()
        _chatroomInfos = Nothing
    End Sub

#End Region

End Class
