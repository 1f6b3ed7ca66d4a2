' Stands in for the chat server's Web API that ServerManager calls (ntapi/auth/signin, mtapi/admin/getmanagerrequesttype)
' and the client's Forgot Password calls (its root address), and for the site ServerManager's Check for Updates asks (api/versions).
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization
Imports OM.Packet.protocol.iq

''' <summary>Signs ServerManager in (no credentials from this machine, an admin's login, or an API key's name and key) and carries out its change notices by pushing them to the signed-in clients.</summary>
Public Class WebApi

    Private ReadOnly _server As ChatServer
    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _tokens As New Dictionary(Of String, Long)
    Private ReadOnly _json As New JavaScriptSerializer()

    Public Sub New(server As ChatServer)
        _server = server
    End Sub

    Public Sub Start(port As Integer)
        _listener.Prefixes.Add(String.Format("http://*:{0}/", port))
        _listener.Start()
        _server.ApiPort = port
        Dim t As New Thread(AddressOf Loop_) With {.IsBackground = True, .Name = "WebApi"}
        t.Start()
    End Sub

    Public Sub [Stop]()
        Try
            _listener.Stop()
        Catch
        End Try
    End Sub

    Private Sub Loop_()
        While _listener.IsListening
            Try
                Dim ctx = _listener.GetContext()
                ThreadPool.QueueUserWorkItem(Sub() Handle(ctx))
            Catch
                Exit While
            End Try
        End While
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim status As Integer = 200
        Dim body As String = ""
        Try
            Dim path = ctx.Request.Url.AbsolutePath.Trim("/"c).ToLowerInvariant()
            Select Case path
                Case "ntapi/auth/signin"
                    Dim text As String
                    Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                        text = r.ReadToEnd()
                    End Using
                    body = SignIn(_json.Deserialize(Of Dictionary(Of String, Object))(text))
                Case "mtapi/admin/getmanagerrequesttype"
                    Dim token = ctx.Request.Headers("X-Token")
                    Dim companyID As Long
                    SyncLock _tokens
                        If token Is Nothing OrElse Not _tokens.TryGetValue(token, companyID) Then status = 401
                    End SyncLock
                    If status = 200 Then
                        Dim q = ctx.Request.QueryString
                        ' Json.NET keeps "<" and ">" as they are; ServerManager splits the status on "<D>".
                        body = Newtonsoft.Json.JsonConvert.SerializeObject(ManagerRequest(q("type"), q("arg1"), q("arg2"), q("arg3")))
                    End If
                Case "api/versions"
                    body = Newtonsoft.Json.JsonConvert.SerializeObject(Versions())
                Case ""
                    ' the client's Forgot Password: ?type=sendcode or validatecode (arg1 email, arg2 code), then a POST of email, code and newpassw
                    Dim q = ctx.Request.QueryString
                    Dim r As Tuple(Of Boolean, String) = Nothing
                    If ctx.Request.HttpMethod = "POST" Then
                        Dim req As Dictionary(Of String, Object)
                        Using rd As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                            req = _json.Deserialize(Of Dictionary(Of String, Object))(rd.ReadToEnd())
                        End Using
                        r = ClientSession.ForgotPasswordStep(_server, "3", CStr(req("email")), CStr(req("code")), CStr(req("newpassw")))
                    ElseIf q("type") = "sendcode" OrElse q("type") = "validatecode" Then
                        r = ClientSession.ForgotPasswordStep(_server, If(q("type") = "sendcode", "1", "2"), q("arg1"), q("arg2"), "")
                    Else
                        status = 404
                    End If
                    If r IsNot Nothing Then body = _json.Serialize(New Dictionary(Of String, Object) From {{"success", r.Item1}, {"message", r.Item2}})
                Case Else
                    status = 404
            End Select
        Catch ex As Exception
            status = 500
            body = _json.Serialize(ex.Message)
        End Try
        Try
            Dim b = Encoding.UTF8.GetBytes(body)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json"
            ctx.Response.ContentLength64 = b.Length
            ctx.Response.OutputStream.Write(b, 0, b.Length)
            ctx.Response.Close()
        Catch
        End Try
    End Sub

    ''' <summary>The newest versions this server offers: its own, and the newest client patch (&lt;name&gt;_wpatch_&lt;version&gt;.zip) in its ClientUpdates folder.</summary>
    Private Function Versions() As OM.OMLS.ClientServerVersionResponse
        Dim result As New OM.OMLS.ClientServerVersionResponse With {.ServerVersion = GetType(WebApi).Assembly.GetName().Version.ToString(), .ClientVersion = "0.0"}
        Dim folder = Path.Combine(_server.DataDir, "ClientUpdates")
        If Not Directory.Exists(folder) Then Return result
        For Each file In Directory.GetFiles(folder, "*_wpatch_*.zip")
            Dim v As System.Version = Nothing
            If System.Version.TryParse(Path.GetFileNameWithoutExtension(file).Split("_"c).Last(), v) AndAlso v > New System.Version(result.ClientVersion) Then
                result.ClientVersion = v.ToString()
                result.ClientPath = New Uri(file).AbsoluteUri
            End If
        Next
        Return result
    End Function

    Private Function SignIn(cred As Dictionary(Of String, Object)) As String
        Dim name = CStr(If(cred.ContainsKey("UserName"), cred("UserName"), ""))
        Dim pass = CStr(If(cred.ContainsKey("Password"), cred("Password"), ""))
        Dim result As New Dictionary(Of String, Object) From {{"Successeded", False}}
        Dim u = _server.Db(Function(r) r.GetUserByLoginName(name))
        If name = "" AndAlso pass = "" Then
            ' ServerManager on this machine signs in without credentials (the API listens on loopback only)
            Dim companyID As Long = 0
            Dim company = _server.Db(Function(r) r.GetDefaultCompany(companyID))
            If company IsNot Nothing Then result = NewToken(company.CompanyID, "Server Manager", "A")
        ElseIf u IsNot Nothing AndAlso u.Active AndAlso (u.Role = "A" OrElse u.Role = "M") AndAlso u.Password = _server.Db(Function(r) r.SaltMd5AddSecret(pass)) Then
            result = NewToken(u.CompanyID, u.DisplayName, u.Role)
        Else
            Dim companyID As Long = 0
            Dim company = _server.Db(Function(r) r.GetDefaultCompany(companyID))
            If company IsNot Nothing Then
                Dim key = _server.Db(Function(r) r.GetAPIList(company.CompanyID)).FirstOrDefault(Function(a) a.Name = name AndAlso a.Apikey = pass)
                If key IsNot Nothing AndAlso pass <> "" Then result = NewToken(company.CompanyID, key.Name, "A")
            End If
        End If
        Return _json.Serialize(result)
    End Function

    Private Function NewToken(companyID As Long, displayName As String, role As String) As Dictionary(Of String, Object)
        Dim token = Guid.NewGuid().ToString("N")
        SyncLock _tokens
            _tokens(token) = companyID
        End SyncLock
        Return New Dictionary(Of String, Object) From {{"Successeded", True}, {"Token", token}, {"CompanyID", companyID}, {"DisplayName", displayName}, {"Photo", ""}, {"Role", role}}
    End Function

    ''' <summary>What ServerManager asks after changing the database; the answer is a JSON string.</summary>
    Public Function ManagerRequest(type As String, arg1 As String, arg2 As String, arg3 As String) As String
        Select Case type
            Case "serverstatus"
                Return "Running<D><D>"
            Case "updateuser"
                ' DisplayName^UserKey[/Resource]^GroupName^PhotoKey
                Dim p = If(arg2, "").Split("^"c)
                Dim id = ChatServer.UserIdOf(New Jid(If(p.Length > 1, p(1), "")))
                Dim u = _server.Db(Function(r) r.GetUser(id))
                If u Is Nothing Then Return "0"
                Dim item = _server.RosterItemOf(u)
                If Not u.Active Then item.Subscription = SubscriptionType.remove
                _server.PushRoster(New List(Of KeyValuePair(Of Long, RosterItem)) From {New KeyValuePair(Of Long, RosterItem)(id, item)})
                Return "1"
            Case "deleteuser"
                Dim items As New List(Of KeyValuePair(Of Long, RosterItem))
                For Each key In If(arg2, "").Split("^"c).Where(Function(k) k.Trim() <> "")
                    Dim jid As New Jid(key)
                    items.Add(New KeyValuePair(Of Long, RosterItem)(ChatServer.UserIdOf(jid), New RosterItem With {.Jid = jid.BareJid, .Subscription = SubscriptionType.remove}))
                    For Each s In _server.SessionsOf(ChatServer.UserIdOf(jid))
                        s.Close()
                    Next
                Next
                _server.PushRoster(items)
                Return "1"
            Case "updategroup"
                Dim groupID As Long
                Long.TryParse(arg2, groupID)
                Dim companyID As Long
                Long.TryParse(arg1, companyID)
                Dim users = _server.Db(Function(r) r.GetUserList(companyID)).Where(Function(u) u.GroupId = groupID)
                _server.PushRoster(users.Select(Function(u) New KeyValuePair(Of Long, RosterItem)(u.UserID, _server.RosterItemOf(u))).ToList())
                Return "1"
            Case "chatroomupdate", "chatroomdelete"
                ' members get the room's form again; removed users (arg3, comma-separated keys; on delete all members) get its presence unavailable
                Dim room As New Jid(If(arg2, ""))
                Dim removed = If(arg3, "").Split(","c).Where(Function(k) k.Trim() <> "").Select(Function(k) ChatServer.UserIdOf(New Jid(k))).ToList()
                Dim members = If(type = "chatroomdelete", New List(Of Long), _server.RoomMembers(room))
                Dim dbRoom = _server.Db(Function(r) r.GetChatRoomByRoomKey(room.Bare))
                If dbRoom IsNot Nothing AndAlso type = "chatroomupdate" Then
                    For Each id In members
                        For Each s In _server.SessionsOf(id)
                            s.Send(_server.RoomConfigIq(dbRoom, s.FullJid))
                        Next
                    Next
                End If
                For Each id In removed
                    _server.SendRoomRemoved(room, id, type = "chatroomdelete")
                Next
                Return "1"
            Case "updateclient"
                ' the clients check their version: mt 5, cmd 53, body om_wpatch_<version>
                Dim name = IO.Path.GetFileNameWithoutExtension(If(arg2, ""))
                For Each s In _server.Sessions()
                    Dim m As New Message With {.Type = MessageType.headline, .To = New Jid(s.FullJid), .From = New Jid(_server.Domain), .Body = name}
                    m.SetAttribute("mt", "5")
                    m.SetAttribute("cmd", "53")
                    s.Send(m)
                Next
                Return "1"
            Case "userinfo"
                ' each client answers a vCard get with its user and machine details, which go on to the admin channel
                For Each s In _server.Sessions()
                    s.Send(New VcardIq(IqType.get) With {.From = New Jid(_server.Domain), .To = New Jid(s.FullJid)})
                Next
                Return "1"
            Case "clientsettings"
                ' the settings are read from the database at each sign-in; the signed-in clients of the company get the same fields again
                Dim companyID As Long
                Long.TryParse(arg1, companyID)
                For Each s In _server.Sessions().Where(Function(x) x.User IsNot Nothing AndAlso x.User.CompanyID = companyID)
                    Dim m As New Message With {.Type = MessageType.headline, .To = New Jid(s.FullJid), .From = New Jid(_server.Domain), .Body = String.Join(ControlChars.NullChar, s.SignInDetails())}
                    m.SetAttribute("mt", "5")
                    m.SetAttribute("cmd", CInt(OM.Common.Commands.CAD.ClientSettings))
                    s.Send(m)
                Next
                Return "1"
        End Select
        Throw New ArgumentException("Unknown request type " & type)
    End Function

End Class
