' Keeps a manager connection to the contact server and turns its replies into status events and
' VCard data. CSBaseConnection.Connect picks an address from configuration and starts an
' asynchronous socket connect. CSClient then reacts through socket events: it sends a handshake on
' connect and treats a reply whose first character code is 31 as acceptance. Received stream
' elements go to the thread pool, where VCard IQs become VCardInfo events. The CSConnection module
' owns the one shared client and schedules reconnects from its status events.
Imports OM
Imports OM.PluginService
Imports OM.Packet.iq
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client.iq.muc
Imports OM.Packet.protocol.client
Imports OM.OMLS
Imports OM.OMUser
Imports OM.Packet.active
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports OM.OMSockets
Imports OM.OMLS.OMClientSockets

Public MustInherit Class CSBaseConnection
    Inherits XUser
    Protected _received As Byte()
    ''' <summary>
    ''' Chooses the target of the next Connect: 1 means the ContactServer option and 2 the secondary
    ''' turn. Each call flips it.
    ''' </summary>
    Protected ConnectingCounter As Int16 = 1

    Protected MustOverride Sub ServerConnected(ByVal s As Object)
    Protected MustOverride Sub OnReceived_Anonymous(ByVal s As OMConnection, ByVal bF As Byte())
    Protected MustOverride Sub OnServerErrorConnecttion(ByVal s As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Returns True once the connect has been started, and the outcome arrives later through
    ''' ServerConnected or OnServerErrorConnecttion. Any exception while resolving or wiring returns
    ''' False instead of propagating.
    ''' </summary>
    Public Overridable Function Connect() As Boolean
        Try
            ' The first IPv4 address of this host is the fallback when no server address is
            ' configured. It stays empty if the host has none.
            Dim localIPv4 = ""
            For Each ip In System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName())
                If ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    localIPv4 = ip.ToString()
                    Exit For
                End If
            Next

            ' Each call creates a new socket and hands it to setConnection, so every retry runs on
            ' a fresh socket object.
            Dim clientSocket = New XmppClientSocket()
            Me.setConnection(clientSocket)
            AddHandler clientSocket.Connected, AddressOf ServerConnected
            AddHandler clientSocket.Received_Anonymous, AddressOf OnReceived_Anonymous
            AddHandler clientSocket.ErrorConnection, AddressOf OnServerErrorConnecttion

            Dim serverAddress = ""
            Dim secondServer = ""

            If ConnectingCounter = 1 Then
                serverAddress = ConfigOpt.GetOption("ContactServer", "")
                ConnectingCounter = 2
            Else
                ' Options are reloaded only on the secondary turn, so an edited ContactServer2 is
                ' picked up by the next retry. Example: with ContactServer2 empty, both turns dial
                ' ContactServer; with it set, attempts go primary, secondary, primary.
                ConfigOpt.Reload()
                secondServer = ConfigOpt.GetOption("ContactServer2", "")
                If String.IsNullOrEmpty(secondServer) Then
                    serverAddress = ConfigOpt.GetOption("ContactServer", "")
                Else
                    serverAddress = secondServer
                End If
                ConnectingCounter = 1
            End If

            LSConfigure.ContactServer = ModConnection.ServerIP(serverAddress)
            LSConfigure.ContactServerPort = ModConnection.ServerPort(serverAddress)

            Dim strIPAddress = ""
            Dim strPort = ""
            If String.IsNullOrEmpty(LSConfigure.ContactServer) Then
                strIPAddress = localIPv4
            Else
                strIPAddress = LSConfigure.ContactServer
            End If
            ' An empty port falls back to 14127, held as the string "14127" because strPort is a
            ' String.
            If String.IsNullOrEmpty(LSConfigure.ContactServerPort) Then
                strPort = 14127
            Else
                strPort = LSConfigure.ContactServerPort
            End If

            ' The resolved host and port are written back so LSConfigure holds the address
            ' actually dialled.
            LSConfigure.ContactServer = strIPAddress
            LSConfigure.ContactServerPort = strPort


            Console.WriteLine("Connecting Contact Server: {0}:{1}", strIPAddress, strPort)
            clientSocket.Connect(strIPAddress, strPort, Nothing)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

Public Class CSClient
    Inherits CSBaseConnection

    Private Class CSMessage
        Public flag As UInt16
        Public dest As String
        Public data As Byte()
        Public decryptData As Byte()
    End Class


    Public Event ContactServer_StatusChange(ByVal s As ConnectionStatus, ByVal details As String)
    Public Event VCardEvent(info As VCardInfo)

    ''' <summary>
    ''' CONNECTING is raised first. CONNECTION_FAILED follows here only when the base call throws;
    ''' failures found later by the socket are reported from OnServerErrorConnecttion.
    ''' </summary>
    Public Overrides Function Connect() As Boolean
        RaiseEvent ContactServer_StatusChange(ConnectionStatus.CONNECTING, "")
        If Not MyBase.Connect() Then
            RaiseEvent ContactServer_StatusChange(ConnectionStatus.CONNECTION_FAILED, "")
            Return False
        End If
        Return True
    End Function

    Protected Sub RaiseContactServerStatusChange(ByVal s As ConnectionStatus, ByVal details As String)
        RaiseEvent ContactServer_StatusChange(s, details)
    End Sub

    Protected Overrides Sub ServerConnected(ByVal sender As Object)
        RaiseEvent ContactServer_StatusChange(ConnectionStatus.CONNECTED, "")
        ' Sends control character 30 followed by ^MGR as soon as the socket connects. The server's
        ' answer comes back through OnReceived_Anonymous.
        Me.Send(OM.OMCommon.Func.StringToBytes(Convert.ToChar(30) & "^MGR"))
    End Sub


    ''' <summary>
    ''' Bytes are dropped without error while no connection is set.
    ''' </summary>
    Public Overrides Sub Send(ByVal b As Byte())
        If Me._userConnection IsNot Nothing Then
            Me._userConnection.Send(b)
        End If
    End Sub

    Public Overrides Sub Send(ByVal el As Packet.protocol.Element)
        Me.Send(OM.OMCommon.Func.StringToBytes(el.ToString()))
    End Sub

    Protected Overrides Sub OnStreamStart(ByVal sender As OM.OMSockets.OMConnection, ByVal e As OM.Packet.protocol.Node)

    End Sub

    Protected Overrides Sub OnStreamError(ByVal sender As OM.OMSockets.OMConnection, ByVal ex As Exception)

    End Sub

    Protected Overrides Sub OnStreamEnd(ByVal sender As OM.OMSockets.OMConnection, ByVal e As OM.Packet.protocol.Node)

    End Sub

    Protected Overrides Sub OnStreamElement(ByVal sender As OM.OMSockets.OMConnection, ByVal e As OM.Packet.protocol.Node)
        ' Parsing runs on a thread pool worker, so VCardEvent handlers run off the socket thread
        ' and elements may be handled concurrently or out of order.
        ThreadPool.QueueUserWorkItem(AddressOf ProcessData, e)
    End Sub

    ''' <summary>
    ''' Passing Nothing as sender is harmless because only the element is queued for ProcessData.
    ''' </summary>
    Public Sub ProcessStreamElement(ByVal e As Packet.protocol.Node)
        OnStreamElement(Nothing, e)
    End Sub

    Protected Overrides Sub OnReceived_Anonymous(ByVal s As OMConnection, ByVal b As Byte())
        ' The connection is switched to push-stream mode before the handshake reply is parsed. The
        ' cast requires the connection to be an XmppConnection.
        CType(_userConnection, XmppConnection).StartPushStream()
        ProcessAnonymousData(b)
    End Sub

    Protected Overrides Sub OnServerErrorConnecttion(ByVal s As Object, ByVal e As EventArgs)
        ModConnection.CSCONNECTED = False
        ' Precondition: e must be a SocketAsyncEventArgs or the cast throws. Its SocketError name
        ' becomes the details text.
        RaiseEvent ContactServer_StatusChange(ConnectionStatus.CONNECTION_FAILED, CType(e, SocketAsyncEventArgs).SocketError.ToString)
    End Sub

    Protected Overrides Sub OnReceived(ByVal s As OMConnection, ByVal b As Byte())

    End Sub

    Protected Overrides Sub onDisconnected(ByVal s As OMConnection, ByVal e As System.EventArgs)
        ' CSCONNECTED is cleared before DISCONNECTED is raised, so handlers already see the link
        ' as down.
        ModConnection.CSCONNECTED = False
        RaiseEvent ContactServer_StatusChange(ConnectionStatus.DISCONNECTED, "")
    End Sub

    Private Sub ProcessData(ByVal e As Node)
        Try
            ' Matching is on the exact runtime type, so only IQ and VcardIq instances reach the
            ' VCard check and other elements are ignored.
            Select Case e.GetType
                Case GetType(IQ), GetType(Packet.protocol.iq.VcardIq)
                    Dim iq = TryCast(e, IQ)
                    Dim vcardns = iq.SelectSingleElement(Of Packet.protocol.iq.Vcard)()
                    If (vcardns IsNot Nothing) Then
                        Dim viq = New Packet.protocol.iq.VcardIq(iq)
                        Me.ProcessVCard(viq)
                    End If
            End Select
        Catch ex As Exception
            Func.AppendFile("ProcessData", ex)
        End Try
    End Sub

    Private Sub ProcessVCard(ByVal viq As Packet.protocol.iq.VcardIq)
        Try
            ' A missing element comes back as an empty string, so every VCardInfo field is set
            ' even for a sparse VCard.
            Dim dname = ReadVCardElement(viq, "NICKNAME")
            Dim role = ReadVCardElement(viq, "ROLE")
            Dim uname = ReadVCardElement(viq, "USERNAME")
            Dim hostname = ReadVCardElement(viq, "HOSTNAME")
            Dim hostip = ReadVCardElement(viq, "HOSTIP")
            Dim os = ReadVCardElement(viq, "OS")
            Dim ram = ReadVCardElement(viq, "RAM")
            Dim proc = ReadVCardElement(viq, "PROCESSOR")
            Dim osBit = ReadVCardElement(viq, "OSBIT")
            Dim sdrive = ReadVCardElement(viq, "SYSTEMDRIVE")
            Dim rprocess = ReadVCardElement(viq, "RUNNINGPROCESS")
            Dim clientVersion = ReadVCardElement(viq, "VERSION")

            Dim info As New VCardInfo()
            info.Displayname = dname
            info.UserDomainname = hostname
            info.Username = uname
            info.HostIP = hostip
            info.OS = os
            info.RAM = ram
            info.Processor = proc
            info.SystemDrive = sdrive
            info.NoOfRunningProcess = rprocess
            info.Version = clientVersion
            info.OSBit = osBit
            ' A missing or empty ROLE defaults to "U".
            If String.IsNullOrEmpty(role) Then role = "U"
            info.Role = role
            RaiseEvent VCardEvent(info)
        Catch ex As Exception
            Func.AppendFile("ProcessVCard", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the element's text, or an empty string when the key is absent or reading throws. The
    ''' lookup runs twice, once to test and once to read.
    ''' </summary>
    Private Function ReadVCardElement(ByVal viq As Packet.protocol.iq.VcardIq, ByVal key As String) As String
        Dim retVal = String.Empty
        Try
            If viq.Vcard.SelectSingleElement(key) IsNot Nothing Then
                retVal = viq.Vcard.SelectSingleElement(key).Value
            End If
        Catch ex As Exception
            Func.AppendFile("ReadVCardElement", ex)
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Nothing closes the connection. Otherwise only the text between the leading character and the
    ''' first ';' is kept; any leading code other than 31 clears CSCONNECTED and closes.
    ''' </summary>
    Public Sub ProcessAnonymousData(ByVal bdata As Byte())
        Try
            If bdata Is Nothing Then
                Me.CloseConnection()
                Return
            End If
            Dim strread As String = OM.OMCommon.Func.BytesToString(bdata)
            ' An empty reply makes Left return an empty string, Convert.ToChar then throws, and
            ' the catch logs it.
            Dim c As Int16 = Convert.ToInt32(Convert.ToChar(Left(strread, 1)))
            Dim data As String = strread.Substring(1)
            data = data.Split(";")(0)
            If c = 31 Then ' Contact Server: (#ACCEPTED;Contact_Server_App_ID;CS_GUID;Protocol;SyncKey;^<SessionKey>^
                Dim indata() = data.Split("^")
                CSCONNECTED = True
                Authenticated = True
                If _userConnection IsNot Nothing Then
                    _userConnection.Authenticated = True
                End If

                RaiseEvent ContactServer_StatusChange(ConnectionStatus.SUCCESS, "")
            Else
                CSCONNECTED = False
                Me.CloseConnection()
            End If

        Catch ex As Exception
            Func.AppendFile("ProcessAnonymousData-CSConnection", ex)
        End Try
    End Sub

End Class

''' <summary>
''' Keeps the admin channel to the contact server: one CSClient, reconnected every 30 seconds
''' after a failure or disconnect (attempts alternate between ContactServer and ContactServer2).
''' </summary>
Public Module CSConnection

    ''' <summary>
    ''' Created on the first ConnectToContactServer and reused afterwards, so the status handler is
    ''' attached exactly once.
    ''' </summary>
    Public Client As CSClient
    ''' <summary>
    ''' Keeps the pending retry timer referenced until it fires. Each failure or disconnect replaces
    ''' it with a new one.
    ''' </summary>
    Private _retryTimer As System.Threading.Timer

    ''' <summary>
    ''' Exceptions are logged rather than thrown, which matters because retries call this from a
    ''' timer thread.
    ''' </summary>
    Public Sub ConnectToContactServer()
        Try
            If Client Is Nothing Then
                Client = New CSClient()
                AddHandler Client.ContactServer_StatusChange, AddressOf Client_StatusChange
            End If
            Client.Connect()
        Catch ex As Exception
            Func.AppendFile("ConnectToContactServer", ex)
        End Try
    End Sub

    Private Sub Client_StatusChange(s As ConnectionStatus, details As String)
        Console.WriteLine("Contact Server: {0} {1}", s, details)
        If s = ConnectionStatus.CONNECTION_FAILED OrElse s = ConnectionStatus.DISCONNECTED Then
            ' Due time 30000 ms with an Infinite period makes this a one-shot timer. A further
            ' retry is scheduled only if that attempt fails or drops too.
            _retryTimer = New System.Threading.Timer(Sub(state) ConnectToContactServer(), Nothing, 30000, System.Threading.Timeout.Infinite)
        End If
    End Sub

End Module
