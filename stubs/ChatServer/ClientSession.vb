' Stands in for the chat server's handling of one connected client (sign-in, roster, presence, messages, iq).
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports OM.Client
Imports OM.OMLSDB.DTO
Imports OM.Packet.protocol.iq

''' <summary>One client connection: reads its XML stream and answers or routes each packet.</summary>
Public Class ClientSession

    Public Const SASL_NS As String = "urn:ietf:params:xml:ns:xmpp-sasl"
    Public Const INVALID_LOGIN As String = "Invalid User Name or Password!"
    Public Const CODE_MISMATCH As String = "Authentication Code Mismatched!"

    Private ReadOnly _server As ChatServer
    Private ReadOnly _tcp As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _sendLock As New Object
    Private _pendingUser As User
    Private _pendingCode As String
    Private _deviceID As String = ""
    Private _thread As Thread

    Public Property User As User
    Public Property Resource As String = ""
    Public Property SessionID As String = Guid.NewGuid().ToString("N")
    Public Property LastPresence As Presence

    Public Sub New(server As ChatServer, tcp As TcpClient)
        _server = server
        _tcp = tcp
        _stream = tcp.GetStream()
    End Sub

    Public ReadOnly Property FullJid As String
        Get
            Return _server.KeyOf(User) & If(Resource = "", "", "/" & Resource)
        End Get
    End Property

    Public Sub Start()
        _thread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = "ClientSession"}
        _thread.Start()
    End Sub

    ''' <summary>Waits a little for the session's thread to end after Close.</summary>
    Public Sub Wait()
        If _thread IsNot Nothing AndAlso _thread IsNot Thread.CurrentThread Then _thread.Join(2000)
    End Sub

    Private Sub Run()
        Try
            Dim parser As New StreamParser()
            AddHandler parser.OnStreamStart, Sub(s, e) OnStart(DirectCast(e, Element))
            AddHandler parser.OnStreamElement, Sub(s, e) OnElement(DirectCast(e, Element))
            parser.Parse(_stream)
        Catch ex As Exception
            ' the client went away
        End Try
        Close()
        Try
            If User IsNot Nothing Then _server.RemoveSession(Me)
        Catch ex As Exception
            _server.Log("Session end: " & ex.Message)
        End Try
    End Sub

    Public Sub Send(el As Element)
        Send(el.ToString())
    End Sub

    Public Sub Send(xml As String)
        Try
            Dim b = Encoding.UTF8.GetBytes(xml)
            SyncLock _sendLock
                _stream.Write(b, 0, b.Length)
            End SyncLock
        Catch
        End Try
    End Sub

    Public Sub Close()
        Try
            _tcp.Close()
        Catch
        End Try
    End Sub

    Private Sub OnStart(header As Element)
        Dim sb As New StringBuilder("<stream:stream xmlns=""jabber:client"" xmlns:stream=""http://etherx.jabber.org/streams""")
        sb.AppendFormat(" from=""{0}"" id=""{1}"" version=""1.0"">", Element.Escape(_server.Domain, True), SessionID)
        Send(sb.ToString())
        Dim features As New OM.Packet.protocol.stream.Features()
        If header.HasAttribute("tempmsg") Then
            features.SetAttribute("tempmsg", TempMessage(header.GetAttribute("tempmsg")))
        Else
            Dim mechs As New Element("mechanisms", SASL_NS)
            mechs.AddChild(New Element("mechanism") With {.Value = "OM"})
            features.AddChild(mechs)
        End If
        Send(features)
    End Sub

    Private Sub OnElement(el As Element)
        Try
            If User Is Nothing Then
                Select Case el.TagName
                    Case "auth" : Authenticate(el)
                    Case "response" : CheckCode(el.Value)
                End Select
                Return
            End If
            If TypeOf el Is Message Then
                OnMessage(DirectCast(el, Message))
            ElseIf TypeOf el Is Presence Then
                OnPresence(DirectCast(el, Presence))
            ElseIf TypeOf el Is IQ Then
                OnIq(DirectCast(el, IQ))
            End If
        Catch ex As Exception
            _server.Log("Session " & SessionID & ": " & ex.ToString())
        End Try
    End Sub

#Region "Sign-in"
    Private Sub Authenticate(auth As Element)
        Dim f As String()
        Try
            f = SaslHandler.ReadAuthMessage(auth.Value)
        Catch
            Refuse(INVALID_LOGIN)
            Return
        End Try
        Dim loginName = Field(f, 0), password = Field(f, 1), accessKey = Field(f, 2)
        _deviceID = Field(f, 4)
        If auth.GetAttribute("mechanism") = "WINAUTH" Then
            Refuse("Windows authentication is not available on this server.")
            Return
        End If
        Dim u = _server.Db(Function(r) r.GetUserByLoginName(loginName))
        Dim ok As Boolean = False
        If u IsNot Nothing AndAlso u.Active Then
            If password <> "" Then
                ok = (u.Password = _server.Db(Function(r) r.SaltMd5AddSecret(password)))
            ElseIf accessKey <> "" Then
                ok = (accessKey = MakeAccessKey(u))
            End If
        End If
        If Not ok Then
            _server.Log("Sign-in refused for " & loginName)
            Refuse(INVALID_LOGIN)
            Return
        End If
        If auth.GetAttribute("twoway") = "1" Then
            _pendingUser = u
            _pendingCode = New Random().Next(100000, 999999).ToString()
            SendCode(u)
            Send(New Element("challenge", SASL_NS) With {.Value = If(u.Email, "")})
            Return
        End If
        Accept(u)
    End Sub

    ''' <summary>Stands in for the mail with the authentication code: the code is written to AuthCodes.log in the data folder.</summary>
    Private Sub SendCode(u As User)
        Try
            File.AppendAllText(Path.Combine(_server.DataDir, "AuthCodes.log"), String.Format("{0:s} {1} {2} {3}{4}", Now, u.LoginName, u.Email, _pendingCode, Environment.NewLine))
        Catch ex As Exception
            _server.Log("SendCode: " & ex.Message)
        End Try
    End Sub

    Private Sub CheckCode(code As String)
        If _pendingUser Is Nothing Then Return
        If code IsNot Nothing AndAlso code.Trim() = _pendingCode Then
            Dim u = _pendingUser
            _pendingUser = Nothing
            Accept(u)
        Else
            Dim fail As New Element("failure", SASL_NS)
            fail.SetAttribute("retry", "1")
            fail.SetTag("text", CODE_MISMATCH)
            Send(fail)
        End If
    End Sub

    Private Sub Refuse(reason As String)
        Dim fail As New Element("failure", SASL_NS)
        fail.AddChild(New Element("not-authorized"))
        fail.SetTag("text", reason)
        Send(fail)
    End Sub

    ''' <summary>The key that lets "keep me signed in" sign in without the password; it stops working when the password changes.</summary>
    Private Function MakeAccessKey(u As User) As String
        Return _server.Db(Function(r) r.SaltMd5AddSecret(u.LoginName & ":" & u.Password & ":" & _deviceID))
    End Function

    Private Sub Accept(u As User)
        Resource = If(String.IsNullOrEmpty(_deviceID), SessionID.Substring(0, 8), _deviceID)
        If String.IsNullOrEmpty(u.UserKey) OrElse u.UserKey.EndsWith("@ ") Then u.UserKey = u.UserID & "@" & _server.Domain
        u.Resource = Resource
        u.LastLoggedIN = Now
        _server.Db(Function(r)
                       r.UpdateUser(u, True)
                       Return True
                   End Function)
        User = _server.Db(Function(r) r.GetUser(u.UserID))
        _server.AddSession(Me)
        Send(New Element("success", SASL_NS) With {.Value = String.Join(ControlChars.NullChar, SignInDetails())})
        _server.Log("Signed in: " & User.LoginName & " (" & FullJid & ")")
    End Sub

    ''' <summary>The sign-in reply, in the order of the client's frmMain.SuccessMessageDetail.</summary>
    Friend Function SignInDetails() As String()
        Dim u = User
        Dim companyID = u.CompanyID
        Dim company = _server.Db(Function(r) r.GetDefaultCompany(companyID))
        Dim cs = _server.Db(Function(r) r.GetClientSettings(u.CompanyID))
        Dim g = If(u.GroupId > 0, _server.Db(Function(r) r.GetGroup(u.GroupId)), Nothing)
        Dim b = Function(v As Boolean?, dflt As Boolean) If(v.GetValueOrDefault(dflt), "1", "0")
        Dim d As New List(Of String) From {
            u.CompanyID.ToString(), u.UserID.ToString(), u.UserKey, u.LoginName, u.DisplayName, If(u.GroupName, ""),
            If(u.Gender, ""), If(u.Email, ""), If(u.MobilePhone, ""), _server.PersonalMessageOf(u.UserID), "", If(company Is Nothing, "", company.CompanyName), If(u.Role, "U"),
            b(If(g Is Nothing, Nothing, g.BlockFile), False), "127.0.0.1",
            If(cs IsNot Nothing AndAlso cs.Idle, cs.IdleMinutes.ToString(), "0"),
            b(If(cs Is Nothing, Nothing, CType(cs.ChangePassword, Boolean?)), True), b(If(cs Is Nothing, Nothing, CType(cs.ChangePhone, Boolean?)), True),
            b(cs?.RemoteDesktop, True), b(cs?.VoiceChat, True), b(cs?.VideoChat, True), b(cs?.ConfidenticalMessage, True),
            b(cs?.DisplayMobileStatusOnline, True), b(cs?.ChangeProfilePicture, True), b(cs?.DisableSignout, False),
            Now.ToString("yyyy-MM-dd HH:mm:ss"), GetType(ClientSession).Assembly.GetName().Version.ToString(),
            "1", b(cs?.BuzzMessage, True), b(cs?.PreviousGroupChatMessage, True), b(cs?.ServerLessCommunication, False),
            "1", b(cs?.AcknowledgementMessage, True), "1", "1", "1", "", "0", "0", "1", "1", "0", "1", "0", "0", _server.ApiPort.ToString(), "0", "1",
            _deviceID, MakeAccessKey(u), "", "0", "0", "0", "", "1", TimeZoneInfo.Local.Id, "1", "0"}
        Return d.ToArray()
    End Function

    Private Shared Function Field(f As String(), i As Integer) As String
        Return If(i < f.Length, f(i), "")
    End Function

    ''' <summary>Answers a connection that only carries a request (the forgot-password steps): NUL-separated tag, step, success flag, text.</summary>
    Private Function TempMessage(request As String) As String
        Dim p = request.Split(ControlChars.NullChar)
        If p(0) <> "FORGOTPASSW" OrElse p.Length < 3 Then Return ""
        Dim r = ForgotPasswordStep(_server, p(1), p(2), Field(p, 3), Field(p, 4))
        Return String.Join(ControlChars.NullChar, {"FORGOTPASSW", p(1), If(r.Item1, "1", "0"), r.Item2})
    End Function

    ''' <summary>A forgot-password step (1 sends a code, 2 checks it, 3 sets the new password) for the user of the email: success and the text to show.</summary>
    Friend Shared Function ForgotPasswordStep(server As ChatServer, stepNo As String, email As String, code As String, newPassword As String) As Tuple(Of Boolean, String)
        Dim u = server.Db(Function(r) AllUsers(r).FirstOrDefault(Function(x) String.Equals(x.Email, email, StringComparison.OrdinalIgnoreCase)))
        If u Is Nothing Then Return Tuple.Create(False, "No user has this email address.")
        Dim codeFile = Path.Combine(server.DataDir, "ResetCodes", u.UserID & ".txt")
        Select Case stepNo
            Case "1"
                Dim newCode = New Random().Next(100000, 999999).ToString()
                Directory.CreateDirectory(Path.GetDirectoryName(codeFile))
                File.WriteAllText(codeFile, newCode)
                File.AppendAllText(Path.Combine(server.DataDir, "AuthCodes.log"), String.Format("{0:s} {1} {2} {3}{4}", Now, u.LoginName, u.Email, newCode, Environment.NewLine))
                Return Tuple.Create(True, "The code was sent to your email.")
            Case "2", "3"
                If Not File.Exists(codeFile) OrElse File.ReadAllText(codeFile) <> code Then Return Tuple.Create(False, CODE_MISMATCH)
                If stepNo = "2" Then Return Tuple.Create(True, "")
                u.Password = server.Db(Function(r) r.SaltMd5AddSecret(newPassword))
                server.Db(Function(r)
                              r.UpdateUser(u, False)
                              Return True
                          End Function)
                File.Delete(codeFile)
                Return Tuple.Create(True, "The password was changed.")
        End Select
        Return Tuple.Create(False, "")
    End Function

    ''' <summary>The status name the history keeps for a presence show value, as the status menu names it (ServerManager's Status History filters by these names).</summary>
    Private Shared Function StatusName(show As ShowType) As String
        Select Case show
            Case ShowType.NONE, ShowType.Available, ShowType.Online : Return "Online"
            Case ShowType.away : Return "Idle"
            Case ShowType.xa : Return "Stepped Out"
            Case ShowType.dnd : Return "Busy"
            Case Else : Return show.ToString()
        End Select
    End Function

    Private Shared Function AllUsers(r As LSRepository) As IEnumerable(Of User)
        Dim id As Long = 0
        Dim c = r.GetDefaultCompany(id)
        If c Is Nothing Then Return New List(Of User)
        Return r.GetUserList(c.CompanyID)
    End Function
#End Region

#Region "Presence and messages"
    Private Sub OnPresence(pres As Presence)
        If ChatRoomRequests.HandlePresence(_server, Me, pres) Then Return
        pres.From = New Jid(FullJid)
        If pres.To IsNot Nothing AndAlso ChatServer.IsRoom(pres.To) Then
            ' joining or leaving a group chat
            Dim room = pres.To.BareJid
            If pres.Type = PresenceType.unavailable Then _server.LeaveAdhocRoom(room.Bare, User.UserID) Else _server.JoinAdhocRoom(room.Bare, User.UserID)
            pres.From = New Jid(room.Bare & "/" & _server.KeyOf(User))
            For Each id In _server.RoomMembers(room)
                If id <> User.UserID Then
                    Dim copy = StreamParser.ParseElement(pres.ToString())
                    copy.SetAttribute("to", _server.Db(Function(r) _server.KeyOf(r.GetUser(id))))
                    For Each s In _server.SessionsOf(id)
                        s.Send(copy)
                    Next
                End If
            Next
            Return
        End If
        If pres.To IsNot Nothing Then
            ' directed presence to one user
            _server.Deliver(ChatServer.UserIdOf(pres.To), pres)
            Return
        End If
        If pres.Type = PresenceType.unavailable Then
            LastPresence = Nothing
            ' The sign-out time, for the work time report.
            _server.Db(Function(r)
                           r.AddUserStatusHistory(User.UserID, "Offline")
                           Return True
                       End Function)
        Else
            Dim first = LastPresence Is Nothing
            LastPresence = pres
            If pres.Status IsNot Nothing Then _server.SetPersonalMessage(User.UserID, pres.Status)
            _server.Db(Function(r)
                           r.AddUserStatusHistory(User.UserID, StatusName(pres.Show))
                           Return True
                       End Function)
            If first Then
                _server.FlushOffline(Me)
                OfflineFiles.Offer(_server, Me)
            End If
        End If
        _server.BroadcastPresence(Me, pres)
    End Sub

    Private Sub OnMessage(msg As Message)
        msg.From = New Jid(FullJid)
        If PluginRequests.Handle(_server, Me, msg) Then Return
        If StatusHistoryRequests.Handle(_server, Me, msg) Then Return
        If LogDownloadRequests.Handle(_server, Me, msg) Then Return
        If CustomGroups.Handle(_server, Me, msg) Then Return
        If ServerPluginRequests.Handle(_server, Me, msg) Then Return
        If UpdateRequests.Handle(_server, Me, msg) Then Return
        If VoiceCodecRequests.Handle(_server, Me, msg) Then Return
        If ActivityLogRequests.Handle(_server, Me, msg) Then Return
        If ClientSettingsRequests.Handle(_server, Me, msg) Then Return
        If msg.To Is Nothing Then Return
        Dim ev = msg.XEvent
        If ChatServer.IsRoom(msg.To) Then
            Dim room = msg.To.BareJid
            Dim invites = msg.SelectElements("x").SelectMany(Function(xx) xx.SelectElements(Of Invite)()).ToList()
            If invites.Count > 0 Then
                ' a mediated invitation: the invitee joins the group chat and gets the invitation from the room
                _server.JoinAdhocRoom(room.Bare, User.UserID)
                For Each inv In invites
                    Dim invitee = ChatServer.UserIdOf(inv.To)
                    _server.JoinAdhocRoom(room.Bare, invitee)
                    Dim fwd = DirectCast(StreamParser.ParseElement(msg.ToString()), Message)
                    fwd.To = inv.To
                    fwd.From = room
                    For Each forwardedInvite In fwd.SelectElements("x").SelectMany(Function(xx) xx.SelectElements(Of Invite)())
                        forwardedInvite.From = New Jid(FullJid)
                    Next
                    _server.Deliver(invitee, fwd)
                Next
                Return
            End If
            Dim members = _server.RoomMembers(room)
            If Not members.Contains(User.UserID) Then
                Dim err = StreamParser.ParseElement(msg.ToString())
                err.SetAttribute("type", "error")
                err.SetAttribute("to", FullJid)
                err.SetAttribute("from", room.Bare)
                err.AddChild(New [Error](403, "You are not a member of this room."))
                Send(err)
                Return
            End If
            ' from the room, named by the sender's display name (the client's log reads the resource so), to every member
            ' signed in, the sender too (his client logs his room message from it); the others get it with their sync
            msg.From = New Jid(room.Bare & "/" & User.DisplayName)
            For Each id In members
                If _server.SessionsOf(id).Count > 0 Then _server.Deliver(id, StreamParser.ParseElement(msg.ToString()))
            Next
            PluginRequests.LogChat(_server, User, msg)
            Return
        End If
        Dim target = ChatServer.UserIdOf(msg.To)
        Dim targetUser = _server.Db(Function(r) r.GetUser(target))
        If targetUser Is Nothing Then
            Dim err As New Message With {.Type = MessageType.error, .To = New Jid(FullJid), .From = msg.To, .Id = msg.Id}
            err.AddChild(New [Error](404, "No such user."))
            Send(err)
            Return
        End If
        ' to himself: to his other devices only
        Dim delivered = _server.Deliver(target, msg, Me)
        PluginRequests.LogChat(_server, User, msg)
        ' a requested server receipt: delivered now, or kept for later
        If ev IsNot Nothing AndAlso msg.Id IsNot Nothing AndAlso (ev.ServerDelivered OrElse ev.Offline) Then
            Dim receipt As New Message With {.To = New Jid(FullJid), .From = msg.To}
            receipt.XEvent = New x.Event With {.Id = msg.Id, .ServerDelivered = delivered OrElse ev.ServerDelivered, .Offline = Not delivered AndAlso ev.Offline}
            Send(receipt)
        End If
    End Sub
#End Region

#Region "iq"
    Private Sub OnIq(iq As IQ)
        If LogDownloadRequests.HandleIq(Me, iq) Then Return
        If ChatRoomRequests.HandleIq(_server, Me, iq) Then Return
        If OfflineFiles.HandleIq(_server, Me, iq) Then Return
        iq.From = New Jid(FullJid)
        Dim q = iq.Query
        If TypeOf q Is Roster AndAlso iq.Type = IqType.get Then
            SendRoster(iq)
        ElseIf q IsNot Nothing AndAlso q.Namespace = "jabber:iq:register" AndAlso iq.Type = IqType.set Then
            ChangePassword(iq)
        ElseIf iq.SelectSingleElement(Of Vcard)() IsNot Nothing AndAlso (iq.To Is Nothing OrElse iq.To.Bare = _server.Domain OrElse iq.GetAttribute("dest") <> "") Then
            OnVcard(iq)
        ElseIf iq.SelectSingleElement(Of Vcard)() IsNot Nothing AndAlso iq.Type = IqType.get Then
            OnVcard(iq)
        ElseIf iq.To IsNot Nothing AndAlso ChatServer.UserIdOf(iq.To) > 0 Then
            ' between two clients (file transfer, remote desktop...)
            If _server.SessionsOf(ChatServer.UserIdOf(iq.To)).Count = 0 Then
                ReplyError(iq, 503, "The user is not signed in.")
            Else
                _server.Deliver(ChatServer.UserIdOf(iq.To), iq)
            End If
        ElseIf iq.Type = IqType.get OrElse iq.Type = IqType.set Then
            ReplyError(iq, 501, "Not served by this server.")
        End If
    End Sub

    Private Sub SendRoster(request As IQ)
        Dim riq As New RosterIq(IqType.result) With {.Id = request.Id, .To = New Jid(FullJid)}
        ' the user himself first (the client fills its own row from it), then whom he may see
        riq.Roster.AddRosterItem(_server.RosterItemOf(User))
        For Each u In _server.VisibleUsers(User)
            riq.Roster.AddRosterItem(_server.RosterItemOf(u))
        Next
        If request.HasAttribute("skippresence") Then riq.SetAttribute("skippresence", "1")
        Send(riq)
        If Not request.HasAttribute("skippresence") Then
            For Each p In _server.OnlinePresences(Me)
                Send(p)
            Next
            For Each room In _server.RoomsOf(User)
                Send(_server.RoomConfigIq(room, FullJid))
            Next
        End If
    End Sub

    Private Sub ChangePassword(iq As IQ)
        Dim q = iq.Query
        Dim oldPass = q.GetTag("oldpassword"), newPass = q.GetTag("password")
        If User.Password <> _server.Db(Function(r) r.SaltMd5AddSecret(If(oldPass, ""))) OrElse String.IsNullOrEmpty(newPass) Then
            Dim err As New IQ(IqType.error) With {.Id = iq.Id, .To = New Jid(FullJid)}
            err.Query = New Element("query", "jabber:iq:register")
            err.AddChild(New [Error](406, "Invalid Old Password!"))
            Send(err)
            Return
        End If
        User.Password = _server.Db(Function(r) r.SaltMd5AddSecret(newPass))
        _server.Db(Function(r)
                       r.UpdateUser(User, False)
                       Return True
                   End Function)
        Send(New IQ(IqType.result) With {.Id = iq.Id, .To = New Jid(FullJid)})
    End Sub

    Private Sub OnVcard(iq As IQ)
        Dim viq As New VcardIq(iq)
        If iq.Type = IqType.get Then
            Dim id = If(iq.To Is Nothing, User.UserID, ChatServer.UserIdOf(iq.To))
            Dim u = _server.Db(Function(r) r.GetUser(id))
            If u Is Nothing Then
                Dim notFound As New VcardIq(IqType.result) With {.Id = iq.Id, .To = New Jid(FullJid), .From = iq.To}
                notFound.SetAttribute("err", "1")
                Send(notFound)
                Return
            End If
            Dim reply As New VcardIq(IqType.result) With {.Id = iq.Id, .To = New Jid(FullJid), .From = New Jid(_server.KeyOf(u))}
            If iq.HasAttribute("dest") Then reply.SetAttribute("dest", iq.GetAttribute("dest"))
            Dim filter = viq.Vcard.SelectSingleElement("filter")
            Dim fields As New Dictionary(Of String, String) From {
                {"NICKNAME", u.DisplayName}, {"GENDER", u.Gender}, {"GROUPNAME", u.GroupName}, {"MOBILE_PHONE", u.MobilePhone},
                {"EMAIL", u.Email}, {"USERNAME", u.LoginName}, {"ROLE", u.Role}, {"PHOTOKEY", If(u.UserPhoto Is Nothing, "", u.UserPhoto.PhotoKey)}}
            For Each kv In fields
                If filter Is Nothing OrElse filter.ChildNodes.Count = 0 OrElse filter.HasTag(kv.Key) Then reply.Vcard.SetTag(kv.Key, If(kv.Value, ""))
            Next
            ' the photo as ServerManager stores it: Client\Profile\Photos\<company>\<key>.jpg; asked for by itself or with its key (the client's photo request names PHOTOKEY)
            If u.UserPhoto IsNot Nothing AndAlso (filter Is Nothing OrElse filter.ChildNodes.Count = 0 OrElse filter.HasTag("PHOTO") OrElse filter.HasTag("PHOTOKEY")) Then
                Dim file = Path.Combine(_server.DataDir, "Client", "Profile", "Photos", u.CompanyID.ToString(), u.UserPhoto.PhotoKey & ".jpg")
                If IO.File.Exists(file) Then
                    Dim photo As New OM.Packet.protocol.iq.Photo()
                    photo.SetTag("TYPE", "image/jpeg")
                    photo.SetTag("BINVAL", Convert.ToBase64String(IO.File.ReadAllBytes(file)))
                    reply.Vcard.Photo = photo
                End If
            End If
            Send(reply)
            Return
        End If
        ' a set: the user's own profile, and the machine details ServerManager shows
        Dim v = viq.Vcard
        Dim account = User
        If v.HasTag("EMAIL") Then account.Email = v.GetTag("EMAIL")
        If v.HasTag("MOBILE_PHONE") Then account.MobilePhone = v.GetTag("MOBILE_PHONE")
        _server.Db(Function(r)
                       r.UpdateUser(account, False)
                       Dim photo = v.Photo
                       If photo IsNot Nothing AndAlso Not photo.HasTag("BINVAL") Then r.DeletePhoto(account.UserID)
                       Return True
                   End Function)
        If v.HasTag("HOSTNAME") OrElse v.HasTag("OS") Then
            Dim info As New VcardIq(iq)
            info.SetAttribute("from", FullJid)
            If Not info.Vcard.HasTag("ROLE") Then info.Vcard.SetTag("ROLE", If(User.Role, "U"))
            _server.RaiseVcard(info)
        End If
        Send(New IQ(IqType.result) With {.Id = iq.Id, .To = New Jid(FullJid)})
    End Sub

    Private Sub ReplyError(iq As IQ, code As Integer, text As String)
        Dim err As New IQ(IqType.error) With {.Id = iq.Id, .To = New Jid(FullJid)}
        If iq.To IsNot Nothing Then err.From = iq.To
        err.AddChild(New [Error](code, text))
        Send(err)
    End Sub
#End Region

End Class
