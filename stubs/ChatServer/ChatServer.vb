' Stands in for the chat server: accounts, roster, presence, routing of chat/room/command messages, offline messages.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports OM.OMLSDB.DTO
Imports OM.Packet.protocol.iq

''' <summary>Accepts client connections and routes their packets between them; users, groups and rooms come from ServerManager's database.</summary>
Public Class ChatServer

    Public ReadOnly Repository As LSRepository
    Public ReadOnly DataDir As String
    ''' <summary>The server part of the users' keys (userId@Domain).</summary>
    Public ReadOnly Domain As String
    ''' <summary>The Obo bot server's port (0: none), given in the server plug-in list.</summary>
    Public Property OboPort As Integer
    ''' <summary>The web API's port (0: none), given to the clients at sign-in.</summary>
    Public Property ApiPort As Integer
    Public Event VcardReceived(iq As IQ)

    Private _listener As TcpListener
    Private _acceptThread As Thread
    Private ReadOnly _sessions As New List(Of ClientSession)
    ''' <summary>Members of group chats that are not rooms of the database: room jid to user ids (joined by presence).</summary>
    Private ReadOnly _adhocRooms As New Dictionary(Of String, HashSet(Of Long))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _personalMessages As New Dictionary(Of Long, String)
    Private ReadOnly _dbLock As New Object

    Public Sub New(repository As LSRepository, dataDir As String, Optional domain As String = "")
        Me.Repository = repository
        Me.DataDir = dataDir
        Me.Domain = If(String.IsNullOrEmpty(domain), Dns.GetHostName(), domain)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Listens on every address of this machine, where the discovery answer sends the clients (port 0 takes a free one).</summary>
    Public Sub Start(port As Integer)
        _listener = New TcpListener(IPAddress.Any, port)
        _listener.Start()
        _acceptThread = New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "ChatServer.Accept"}
        _acceptThread.Start()
    End Sub

    ''' <summary>Stops listening and closes every session, waiting for their threads to end.</summary>
    Public Sub [Stop]()
        Try
            _listener.Stop()
        Catch
        End Try
        _acceptThread?.Join(2000)
        For Each s In Sessions()
            s.Close()
            s.Wait()
        Next
    End Sub

    Private Sub AcceptLoop()
        Do
            Try
                Dim tcp = _listener.AcceptTcpClient()
                Dim s As New ClientSession(Me, tcp)
                s.Start()
            Catch ex As ObjectDisposedException
                Exit Do
            Catch ex As SocketException
                Exit Do
            Catch ex As Exception
                Log(ex.ToString())
            End Try
        Loop
    End Sub

    Public Sub Log(text As String)
        Console.WriteLine("{0:HH:mm:ss} {1}", Now, text)
    End Sub

    ''' <summary>Runs a database call; the repository is shared by all sessions.</summary>
    Public Function Db(Of T)(f As Func(Of LSRepository, T)) As T
        SyncLock _dbLock
            Return f(Repository)
        End SyncLock
    End Function

    ''' <summary>The folder of an owner's (user id or room key) month logs: under the chat-log path set in ServerManager
    ''' (setting LP, read there as LP\company id\user id), else ChatLogs in the data folder.</summary>
    Public Function ChatLogDir(owner As String) As String
        Dim lp = Db(Function(r)
                        Dim id As Long = 0
                        Dim c = r.GetDefaultCompany(id)
                        Return If(c Is Nothing, Nothing, r.GetSettings(c.CompanyID, "LP"))
                    End Function)
        If lp Is Nothing OrElse String.IsNullOrEmpty(lp.Value) Then Return Path.Combine(DataDir, "ChatLogs", owner)
        Return Path.Combine(lp.Value, lp.CompanyID.ToString(), owner)
    End Function

    Public Function KeyOf(u As User) As String
        If Not String.IsNullOrEmpty(u.UserKey) AndAlso Not u.UserKey.EndsWith("@ ") Then Return u.UserKey
        Return u.UserID & "@" & Domain
    End Function

#Region "Sessions"
    Public Sub AddSession(s As ClientSession)
        SyncLock _sessions
            _sessions.Add(s)
        End SyncLock
    End Sub

    Public Sub RemoveSession(s As ClientSession)
        Dim wasOnline As Boolean
        SyncLock _sessions
            wasOnline = _sessions.Remove(s)
        End SyncLock
        If wasOnline AndAlso s.LastPresence IsNot Nothing Then
            Dim off As New Presence With {.Type = PresenceType.unavailable, .From = New Jid(s.FullJid)}
            BroadcastPresence(s, off)
            ' A dropped connection signs the user out too (work time report).
            Db(Function(r)
                   r.AddUserStatusHistory(s.User.UserID, "Offline")
                   Return True
               End Function)
        End If
        LeaveAdhocRooms(s.User.UserID)
    End Sub

    Public Function Sessions() As List(Of ClientSession)
        SyncLock _sessions
            Return _sessions.ToList()
        End SyncLock
    End Function

    Public Function SessionsOf(userID As Long) As List(Of ClientSession)
        Return Sessions().Where(Function(s) s.User.UserID = userID).ToList()
    End Function

    ''' <summary>The user id of a key userId@server[/resource], or 0.</summary>
    Public Shared Function UserIdOf(jid As Jid) As Long
        Dim id As Long
        If jid IsNot Nothing AndAlso Long.TryParse(jid.User, id) Then Return id
        Return 0
    End Function

    Public Shared Function IsRoom(jid As Jid) As Boolean
        Return jid IsNot Nothing AndAlso jid.Bare.ToLowerInvariant().Contains("conference.")
    End Function

    ''' <summary>Gives an answer the request's attributes of these names that it has (the client matches answers by them).</summary>
    Public Shared Sub CopyAttributes(request As OM.Packet.protocol.Element, answer As OM.Packet.protocol.Element, ParamArray names As String())
        For Each name In names
            If request.HasAttribute(name) Then answer.SetAttribute(name, request.GetAttribute(name))
        Next
    End Sub
#End Region

#Region "Roster"
    ''' <summary>Users of the same company that this user may see (group Grant "GG" / Deny "DG" lists), without the user himself.</summary>
    Public Function VisibleUsers(viewer As User) As List(Of User)
        Return Db(Function(r)
                      Dim all = r.GetUserList(viewer.CompanyID).Where(Function(u) u.Active AndAlso u.UserID <> viewer.UserID).ToList()
                      Dim g = If(viewer.GroupId > 0, r.GetGroup(viewer.GroupId), Nothing)
                      If g Is Nothing OrElse g.RestrictionGroups Is Nothing OrElse g.RestrictionGroups.Count = 0 Then Return all
                      Dim ids = g.RestrictionGroups.Select(Function(x) x.RestrictionGroupID).ToList()
                      Select Case g.FilterType
                          Case "GG" : Return all.Where(Function(u) u.GroupId = viewer.GroupId OrElse ids.Contains(u.GroupId)).ToList()
                          Case "DG" : Return all.Where(Function(u) Not ids.Contains(u.GroupId)).ToList()
                      End Select
                      Return all
                  End Function)
    End Function

    Public Function CanSee(viewer As User, target As Long) As Boolean
        Return VisibleUsers(viewer).Any(Function(u) u.UserID = target)
    End Function

    Public Function RosterItemOf(u As User) As RosterItem
        Dim item As New RosterItem With {.Jid = New Jid(KeyOf(u)), .Name = u.DisplayName, .Subscription = SubscriptionType.both}
        If Not String.IsNullOrEmpty(u.GroupName) Then item.AddGroup(u.GroupName)
        Dim pk = Db(Function(r) r.GetPhotoKey(u.UserID))
        If Not String.IsNullOrEmpty(pk) Then item.SetAttribute("pk", pk)
        Dim pmsg As String = Nothing
        SyncLock _personalMessages
            _personalMessages.TryGetValue(u.UserID, pmsg)
        End SyncLock
        If Not String.IsNullOrEmpty(pmsg) Then item.SetAttribute("pmsg", pmsg)
        Return item
    End Function

    ''' <summary>Sends a roster push (iq set) with these items to every signed-in user who may see them.</summary>
    Public Sub PushRoster(items As List(Of KeyValuePair(Of Long, RosterItem)))
        For Each s In Sessions()
            Dim visible = VisibleUsers(s.User).Select(Function(u) u.UserID).ToList()
            visible.Add(s.User.UserID)
            Dim riq As New RosterIq(IqType.set)
            For Each it In items
                If visible.Contains(it.Key) OrElse it.Value.Subscription = SubscriptionType.remove Then riq.Roster.AddRosterItem(it.Value)
            Next
            If riq.Roster.Items.Count > 0 Then s.Send(riq)
        Next
    End Sub
#End Region

#Region "Presence"
    Public Function PersonalMessageOf(userID As Long) As String
        Dim text As String = Nothing
        SyncLock _personalMessages
            _personalMessages.TryGetValue(userID, text)
        End SyncLock
        Return If(text, "")
    End Function

    Public Sub SetPersonalMessage(userID As Long, text As String)
        SyncLock _personalMessages
            _personalMessages(userID) = text
        End SyncLock
    End Sub

    ''' <summary>Sends a user's presence to everyone signed in who may see him.</summary>
    ''' <summary>
    ''' The presence goes to everyone who may see the user and, as XMPP servers do, back to the user's own
    ''' sessions (the sender included): PrivoRio's first own presence finishes its initial load (ReceivedPresense).
    ''' </summary>
    Public Sub BroadcastPresence(from As ClientSession, pres As Presence)
        For Each s In Sessions()
            If s Is from OrElse s.User.UserID = from.User.UserID OrElse CanSee(s.User, from.User.UserID) Then s.Send(pres)
        Next
    End Sub

    ''' <summary>The last presence of every user that the viewer may see and who is signed in.</summary>
    Public Function OnlinePresences(viewer As ClientSession) As List(Of Presence)
        Dim list As New List(Of Presence)
        Dim visible = VisibleUsers(viewer.User).Select(Function(u) u.UserID).ToList()
        For Each s In Sessions()
            If s.User.UserID = viewer.User.UserID OrElse s.LastPresence Is Nothing Then Continue For
            If visible.Contains(s.User.UserID) Then list.Add(s.LastPresence)
        Next
        Return list
    End Function

    Public Sub JoinAdhocRoom(room As String, userID As Long)
        SyncLock _adhocRooms
            If Not _adhocRooms.ContainsKey(room) Then _adhocRooms(room) = New HashSet(Of Long)
            _adhocRooms(room).Add(userID)
        End SyncLock
    End Sub

    Public Sub LeaveAdhocRoom(room As String, userID As Long)
        SyncLock _adhocRooms
            If _adhocRooms.ContainsKey(room) Then _adhocRooms(room).Remove(userID)
        End SyncLock
    End Sub

    Private Sub LeaveAdhocRooms(userID As Long)
        If SessionsOf(userID).Count > 0 Then Return
        SyncLock _adhocRooms
            For Each members In _adhocRooms.Values
                members.Remove(userID)
            Next
        End SyncLock
    End Sub
#End Region

#Region "Routing"
    ''' <summary>The user ids of a room: members in the database, else those who joined it.</summary>
    Public Function RoomMembers(room As Jid) As List(Of Long)
        Dim dbRoom = Db(Function(r) r.GetChatRoomByRoomKey(room.Bare))
        If dbRoom IsNot Nothing AndAlso dbRoom.ChatRoomUserList IsNot Nothing Then
            Return dbRoom.ChatRoomUserList.Where(Function(m) m.UserID.HasValue).Select(Function(m) m.UserID.Value).ToList()
        End If
        SyncLock _adhocRooms
            If _adhocRooms.ContainsKey(room.Bare) Then Return _adhocRooms(room.Bare).ToList()
        End SyncLock
        Return New List(Of Long)
    End Function

    ''' <summary>The rooms of the database the user belongs to.</summary>
    Public Function RoomsOf(u As User) As List(Of ChatRoom)
        Return Db(Function(r) r.GetChatRoomList(u.CompanyID).Select(Function(c) r.GetChatRoomByRoomID(c.ChatRoomID)).
                      Where(Function(c) c.ChatRoomUserList IsNot Nothing AndAlso c.ChatRoomUserList.Any(Function(m) m.UserID = u.UserID)).ToList())
    End Function

    ''' <summary>A room's name and members by role (O owners, A admins, M members) as the muc#owner form the client reads.</summary>
    Public Function RoomConfigIq(room As ChatRoom, toJid As String) As IQ
        Dim iq As New IQ(IqType.set) With {.From = New Jid(room.RoomKey), .To = New Jid(toJid)}
        If room.UpdatedDate.HasValue Then iq.SetAttribute("dt", OM.Packet.util.Time.ISO_8601Date(room.UpdatedDate.Value))
        Dim form As New x.Data With {.Type = x.XDataFormType.submit}
        Dim name As New x.Field With {.Var = "muc#roomconfig_roomname"}
        name.AddValue(room.RoomName)
        form.AddField(name)
        For Each kv In {New KeyValuePair(Of String, String)("O", "muc#roomconfig_roomowners"), New KeyValuePair(Of String, String)("A", "muc#roomconfig_roomadmins"), New KeyValuePair(Of String, String)("M", "muc#roomconfig_roommembers")}
            Dim f As New x.Field With {.Var = kv.Value}
            For Each m In room.ChatRoomUserList.Where(Function(cu) cu.Role = kv.Key AndAlso cu.UserID.HasValue)
                f.AddValue(If(String.IsNullOrEmpty(m.UserKey) OrElse m.UserKey.EndsWith("@ "), m.UserID & "@" & Domain, m.UserKey))
            Next
            form.AddField(f)
        Next
        Dim q As New Element("query", "http://jabber.org/protocol/muc#owner")
        q.AddChild(form)
        iq.Query = q
        Return iq
    End Function

    ''' <summary>Tells the user's clients that he is out of the room (destroy: the room was deleted).</summary>
    Public Sub SendRoomRemoved(room As Jid, userID As Long, destroy As Boolean)
        Dim pres As New Presence With {.From = room.BareJid, .Type = PresenceType.unavailable}
        Dim x As New Element("x", "http://jabber.org/protocol/muc#user")
        If destroy Then x.AddChild(New Element("destroy"))
        pres.AddChild(x)
        pres.SetAttribute("chatroom", "1")
        For Each s In SessionsOf(userID)
            s.Send(pres)
        Next
    End Sub

    ''' <summary>Delivers to every session of the user, or stores it for the next sign-in; True when delivered now.</summary>
    Public Function Deliver(userID As Long, el As Element, Optional except As ClientSession = Nothing) As Boolean
        Dim targets = SessionsOf(userID).Where(Function(s) s IsNot except).ToList()
        For Each s In targets
            s.Send(el)
        Next
        If targets.Count > 0 Then Return True
        If TypeOf el Is Message Then StoreOffline(userID, DirectCast(el, Message))
        Return False
    End Function

    Private Function OfflineDir(userID As Long) As String
        Return Path.Combine(DataDir, "OfflineMessages", userID.ToString())
    End Function

    ''' <summary>Keeps a message for a user who is not signed in, stamped with the time it arrived.</summary>
    Private Sub StoreOffline(userID As Long, msg As Message)
        Try
            If msg.Body Is Nothing AndAlso Not msg.HasAttribute("mt") Then Return
            If msg.XDelay Is Nothing Then msg.XDelay = New x.Delay With {.Stamp = Now}
            Dim dir = OfflineDir(userID)
            Directory.CreateDirectory(dir)
            File.WriteAllText(Path.Combine(dir, DateTime.UtcNow.Ticks.ToString("D20") & "_" & Guid.NewGuid().ToString("N").Substring(0, 6) & ".xml"), msg.ToString())
        Catch ex As Exception
            Log("StoreOffline: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Hands the stored messages to the user in the order they came, and forgets them; plain chat waits for his sync (ActivityLogRequests).</summary>
    Public Sub FlushOffline(s As ClientSession)
        Dim dir = OfflineDir(s.User.UserID)
        If Not Directory.Exists(dir) Then Return
        For Each f In Directory.GetFiles(dir, "*.xml").OrderBy(Function(x) x)
            Try
                Dim el = StreamParser.ParseElement(File.ReadAllText(f))
                If ActivityLogRequests.ComesWithSync(el) Then Continue For
                If el IsNot Nothing Then s.Send(el)
                File.Delete(f)
            Catch ex As Exception
                Log("FlushOffline: " & ex.Message)
            End Try
        Next
    End Sub
#End Region

    Private ReadOnly _systemInfo As New Dictionary(Of Long, IQ)

    ''' <summary>A client's user and machine details: kept while he is signed in, and passed to ServerManager.</summary>
    Public Sub RaiseVcard(iq As IQ)
        SyncLock _systemInfo
            _systemInfo(UserIdOf(iq.From)) = iq
        End SyncLock
        RaiseEvent VcardReceived(iq)
    End Sub

    ''' <summary>The details of the users signed in now.</summary>
    Public Function OnlineSystemInfo() As List(Of IQ)
        Dim online = Sessions().Select(Function(s) s.User.UserID).ToList()
        SyncLock _systemInfo
            Return _systemInfo.Where(Function(kv) online.Contains(kv.Key)).Select(Function(kv) kv.Value).ToList()
        End SyncLock
    End Function

End Class
