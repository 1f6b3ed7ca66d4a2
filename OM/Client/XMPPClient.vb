Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq

Namespace Client

    ''' <summary>
    ''' The chat client: signs in over the XMPPConnection, fills the user's details from the server's sign-in reply,
    ''' and raises the roster, presence, message and iq events.
    ''' </summary>
    Public Class XMPPClient
        Inherits XMPPConnection

        Public Const SASL_NS As String = "urn:ietf:params:xml:ns:xmpp-sasl"

        Public Event OnLogin(sender As Object)
        ''' <summary>A failure (its text is the reason shown) or, for the authentication-code step, a challenge whose Value is where the code was sent.</summary>
        Public Event OnAuthError(sender As Object, e As Element)
        Public Event OnMessage(sender As Object, msg As Message)
        Public Event OnPresence(sender As Object, pres As Presence)
        Public Event OnIq(sender As Object, iq As IQ)
        Public Event OnRoster(sender As Object, iq As IQ)
        Public Event OnRosterStart(sender As Object)
        Public Event OnRosterItem(sender As Object, item As RosterItem)
        Public Event OnRosterEnd(sender As Object)
        Public Event OnFeatures(sender As XMPPClient, feat As stream.Features)

        Private _iqGrabber As IqGrabber
        Private _presenceGrabber As PresenceGrabber

        Public Sub New()
            _iqGrabber = New IqGrabber(Me)
            _presenceGrabber = New PresenceGrabber(Me)
        End Sub

#Region "Sign-in"
        Public Property Username As String = ""
        Public Property Password As String = ""
        Public Property AccessKey As String = ""
        Public Property DeviceID As String = ""
        Public Property DeviceInfo As String = ""
        Public Property IsWinAuth As Boolean
        Public Property ADName As String = ""
        Public Property KerberosSpn As String = ""
        Public Property IsKeepMeSignedIn As Boolean
        Public Property NeedTwoWayAuthentication As Boolean
        Public Property ManualConnect As Boolean
        Public Property IsReconnection As Boolean
        Public Property Authenticated As Boolean
        Public Property LoggedInTime As DateTime
        ''' <summary>The NUL-separated fields of the server's sign-in reply (frmMain.SuccessMessageDetail order).</summary>
        Public Property LoginDetails As String() = New String() {}
#End Region

#Region "User"
        Public Property UserId As Long
        Public Property UserKey As String = ""
        Public Property MyJid As Jid
        Public Property Displayname As String = ""
        Public Property Groupname As String = ""
        Public Property Role As String = ""
        Public Property PersonalMessage As String = ""
        Public Property Status As String = ""
        Public Property UserStatus As ShowType = ShowType.NONE

        Public ReadOnly Property IsAdmin As Boolean
            Get
                Return Role = "A"
            End Get
        End Property

        Public ReadOnly Property IsManager As Boolean
            Get
                Return Role = "M"
            End Get
        End Property
#End Region

#Region "Session flags kept for the program"
        Public Property IsPeerClient As Boolean
        Public Property IsActive As Boolean
        Public Property ReceivedPresense As Boolean
        Public Property IsUsersLoaded As Boolean
        Public Property IsRosterEnd As Boolean
        Public Property IsRefreshRoster As Boolean
        Public Property IsFullRefresh As Boolean
        Public Property IsUsersAsFile As Boolean
        Public Property IsDonotFileAutoDownload As Boolean
        Public Property IsTerminalClient As Boolean
        Public Property IsSystemLocked As Boolean
#End Region

        Public ReadOnly Property IqGrabber As IqGrabber
            Get
                Return _iqGrabber
            End Get
        End Property

        Public ReadOnly Property PresenceGrabber As PresenceGrabber
            Get
                Return _presenceGrabber
            End Get
        End Property

        Public Overrides Sub Connect()
            Authenticated = False
            IsRosterEnd = False
            ReceivedPresense = False
            MyBase.Connect()
        End Sub

        Public Overrides Sub CloseConnection()
            Authenticated = False
            MyBase.CloseConnection()
        End Sub

        Protected Overrides Sub LostConnection(reason As String)
            Authenticated = False
            MyBase.LostConnection(reason)
        End Sub

        ''' <summary>Asks for the user list; with skipPresence the server sends no presences after it.</summary>
        Public Sub RequestRoster(skipPresence As Boolean)
            Dim riq As New RosterIq(IqType.get)
            If skipPresence Then riq.SetAttribute("skippresence", "1")
            IsRosterEnd = False
            Send(riq)
        End Sub

        ''' <summary>Sends the authentication code of the two-step sign-in.</summary>
        Public Sub SuccessAuthenticateCode(code As String)
            Dim r As New Element("response", SASL_NS) With {.Value = code}
            Send(r)
        End Sub

        Protected Overrides Sub OnStreamStarted()
            SetState(ConnectionState.Authenticating, "")
        End Sub

        Protected Overrides Sub OnElement(e As Element)
            If e Is Nothing Then Return
            If TypeOf e Is stream.Features Then
                If IsTempConnection Then
                    RaiseEvent OnFeatures(Me, DirectCast(e, stream.Features))
                Else
                    SendAuth()
                End If
            ElseIf TypeOf e Is Message Then
                RaiseEvent OnMessage(Me, DirectCast(e, Message))
            ElseIf TypeOf e Is Presence Then
                Dim pres = DirectCast(e, Presence)
                If Not _presenceGrabber.Handle(pres) Then RaiseEvent OnPresence(Me, pres)
            ElseIf TypeOf e Is IQ Then
                HandleIq(DirectCast(e, IQ))
            ElseIf e.TagName = "success" Then
                HandleSuccess(e)
            ElseIf e.TagName = "failure" Then
                Authenticated = False
                RaiseEvent OnAuthError(Me, e)
                ' retry="1": a wrong authentication code; the code may be sent again on this connection.
                If e.GetAttribute("retry") = "1" Then Return
                Dim reason = If(e.GetTag("text"), e.Value)
                EndLink()
                SetState(ConnectionState.HandShakeFailed, reason)
            ElseIf e.TagName = "challenge" Then
                RaiseEvent OnAuthError(Me, e)
            End If
        End Sub

        Private Sub SendAuth()
            Dim auth As New Element("auth", SASL_NS)
            auth.SetAttribute("mechanism", If(IsWinAuth, "WINAUTH", "OM"))
            If NeedTwoWayAuthentication Then auth.SetAttribute("twoway", "1")
            If IsReconnection Then auth.SetAttribute("reconnect", "1")
            If Not String.IsNullOrEmpty(DeviceInfo) Then auth.SetAttribute("deviceinfo", DeviceInfo)
            auth.Value = New SaslHandler().CustomAuthMessage(Username, Password, AccessKey, ADName, True, DeviceID, KerberosSpn)
            Send(auth)
        End Sub

        Private Sub HandleSuccess(e As Element)
            Dim f = If(e.Value, "").Split(ControlChars.NullChar)
            LoginDetails = f
            ' the same user's sign-in again keeps his personal message where the answer has none; another user's takes his own
            If Field(f, 9) <> "" OrElse CLng(Val(Field(f, 1))) <> UserId Then PersonalMessage = Field(f, 9)
            UserId = CLng(Val(Field(f, 1)))
            UserKey = Field(f, 2)
            If Field(f, 3) <> "" Then Username = Field(f, 3)
            Displayname = Field(f, 4)
            Groupname = Field(f, 5)
            If Field(f, 10) <> "" Then Status = Field(f, 10)
            Role = Field(f, 12)
            If Field(f, 49) <> "" Then AccessKey = Field(f, 49)
            MyJid = New Jid(UserKey)
            Authenticated = True
            LoggedInTime = Now
            IsReconnection = False
            SetState(ConnectionState.Authenticated, "")
            RaiseEvent OnLogin(Me)
        End Sub

        Private Shared Function Field(f As String(), i As Integer) As String
            If i < f.Length Then Return f(i)
            Return ""
        End Function

        ''' <summary>
        ''' Raises the roster events for a user list the server sent as a file (items with Jid, Name, Group, PhotoKey,
        ''' PersonalMessage, Hidden), as if the roster had come as an iq.
        ''' </summary>
        Public Sub sendRoster(users As IEnumerable, onServerAt As Object)
            Dim riq As New RosterIq(IqType.result)
            riq.SetAttribute("usersasfile", "1")
            If onServerAt IsNot Nothing Then riq.SetAttribute("dt", onServerAt.ToString())
            For Each u As Object In users
                Dim item As New RosterItem With {.Jid = New Jid(CStr(u.Jid)), .Name = CStr(u.Name), .Subscription = SubscriptionType.both}
                If Not String.IsNullOrEmpty(CStr(u.Group)) Then item.AddGroup(CStr(u.Group))
                If Not String.IsNullOrEmpty(CStr(u.PhotoKey)) Then item.SetAttribute("pk", CStr(u.PhotoKey))
                If Not String.IsNullOrEmpty(CStr(u.PersonalMessage)) Then item.SetAttribute("pmsg", CStr(u.PersonalMessage))
                If CBool(u.Hidden) Then item.SetAttribute("hd", "1")
                riq.Roster.AddRosterItem(item)
            Next
            HandleIq(riq)
        End Sub

        Private Sub HandleIq(iq As IQ)
            Dim roster = TryCast(iq.Query, Roster)
            If roster IsNot Nothing AndAlso (iq.Type = IqType.result OrElse iq.Type = IqType.set) Then
                RaiseEvent OnRoster(Me, iq)
                RaiseEvent OnRosterStart(Me)
                For Each item In roster.Items
                    RaiseEvent OnRosterItem(Me, item)
                Next
                RaiseEvent OnRosterEnd(Me)
                Return
            End If
            If _iqGrabber.Handle(iq) Then Return
            RaiseEvent OnIq(Me, iq)
        End Sub

    End Class

End Namespace
