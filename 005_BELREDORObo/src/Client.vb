Imports OM.Client
Imports OM.Common
Imports System.Timers
Imports OM.OMDB
Imports OM.Packet


Public Class OboClient
    Private _socket As FullSSLClientSocket

#Region "Event"

    Public Event ServerStatusChange(sender As OboClient, socket As ClientSocket, s As ConnectionState, details As String)
    Public Event MessageReceived(response As OboDataDetails)
    Public Event ClientDisconnect()
    Public Event ClientSigin()
#End Region
    Public ServerIP As String
    Public CurrentServerIP As String
    Public ServerPort As Integer = OBO_PORT
    Public AccessToken, Token As String
    Public IsAuthenticationFailed As Boolean = False
    Public IsManualLogin As Boolean
    Public Authenticated As Boolean = False
    Public IsSignout As Boolean
    Public ConnectionStatus As ConnectionState
    Private _jParser As JsonParser
    ''' <summary>
    ''' -1 means no host in the list has completed a socket connect yet. Otherwise it holds the
    ''' index of the last host that did, and Connect goes back to it in preference to
    ''' _currentIPIndex.
    ''' </summary>
    Private _successIPIndex As Short = -1
    ''' <summary>
    ''' Index into the split ServerIP list. Each connection error adds one, so the next Connect
    ''' tries the following host, and Connect wraps it back to 0 once it runs past the end.
    ''' </summary>
    Private _currentIPIndex As Short

    Private Shared _lock As New Object

    Public ReadOnly Property SuccessIPIndex As Short
        Get
            Return _successIPIndex
        End Get
    End Property

    Public ReadOnly Property CurrentIPIndex As Short
        Get
            Return _currentIPIndex
        End Get
    End Property


    ''' <summary>
    ''' Forgets the remembered good host so the next Connect starts again from the first entry;
    ''' OboReconnectTimer calls this after repeated failed attempts.
    ''' </summary>
    Public Sub RestSuccessIpIndex()
        Try
            _successIPIndex = -1
            _currentIPIndex = 0
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub Connect()
        Try
            ServerIP = PLUGIN_HOST.GetServerIpOnly
            ' Example: "a:1;b:2" splits into two entries. After errors on both, _currentIPIndex is
            ' 2, which is not less than the length, so both indexes reset and host a is retried.
            Dim ipList = ServerIP.Split(";")
            If ipList.Length > 1 Then
                ' A host that has worked before wins over the index advanced by errors, so errors
                ' do not move on to other hosts until RestSuccessIpIndex clears it.
                If _successIPIndex <> -1 Then
                    _currentIPIndex = _successIPIndex
                End If
                If _currentIPIndex >= ipList.Length Then
                    RestSuccessIpIndex()
                End If
            Else
                _currentIPIndex = 0
            End If

            ' Only the part before the first colon is used as the host. The port comes from
            ' OBO_PORT, and ServerPort is used only when OBO_PORT is 0.
            Dim ip = ipList(_currentIPIndex).Trim.Split(":")(0)

            Dim port As Integer = OBO_PORT
            If port = 0 Then port = ServerPort

            ' The old socket's handlers are removed and it is closed before a new one is made, so
            ' events from an earlier connection never reach this instance; if a socket existed,
            ' this also raises ClientDisconnect.
            CloseConnection()
            _socket = New FullSSLClientSocket()
            AddHandler _socket.Connected, AddressOf ServerConnected
            AddHandler _socket.Received_Anonymous, AddressOf OnReceived_Anonymous
            AddHandler _socket.Received, AddressOf OnReceived
            AddHandler _socket.ErrorConnection, AddressOf OnServerErrorConnecttion
            AddHandler _socket.Disconnected, AddressOf OnServerDisconnected

            ' Each connection gets a fresh parser, and the previous one is disposed first.
            If _jParser IsNot Nothing Then
                _jParser.Dispose()
            End If
            _jParser = New JsonParser
            AddHandler _jParser.PMessage, AddressOf OnMessageReceived
            ConnectionStatus = ConnectionState.Socket_Resolve_Url
            RaiseEvent ServerStatusChange(Me, _socket, ConnectionState.Socket_Resolve_Url, String.Format("Connecting to {0}...", ip))
            CurrentServerIP = ip
            ' The result is reported through the Connected or ErrorConnection handlers wired
            ' above, not by this call.
            _socket.Connect(ip, port, Nothing, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub Signout()
        Try
            Actions.SendOboStatusToOUM(False)
            CloseConnection()
            ' IsSignout must be set after CloseConnection, because CloseConnection resets it to
            ' False. Left True, it makes OboReconnectTimer's IsValidConnection stop the timer
            ' instead of reconnecting.
            IsSignout = True
            ClearAllValues()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RaiseClientSignin()
        Try
            RaiseEvent ClientSigin()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RaiseClientDisconnect()
        Try
            RaiseEvent ClientDisconnect()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Clears the stored tokens and the manual-login flag, and disposes the pending task queue.
    ''' </summary>
    Private Sub ClearAllValues()
        Try
            AccessToken = String.Empty
            Token = String.Empty
            IsManualLogin = False
            ToDoQueueTask.Dispose()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets every session flag, including the auth-failure and sign-out flags, returns the status
    ''' to Wait and stops pinging. The handlers are removed before the socket is closed, so any
    ''' Disconnected or ErrorConnection event raised by this close is not routed to ServerClosed.
    ''' </summary>
    Public Sub CloseConnection()
        Try
            Authenticated = False
            IsAuthenticationFailed = False 'reset fail flag
            IsSignout = False
            ConnectionStatus = ConnectionState.Wait
            PingTimer.StopTimer()
            If _socket IsNot Nothing Then
                RemoveHandler _socket.Connected, AddressOf ServerConnected
                RemoveHandler _socket.Received_Anonymous, AddressOf OnReceived_Anonymous
                RemoveHandler _socket.Received, AddressOf OnReceived
                RemoveHandler _socket.ErrorConnection, AddressOf OnServerErrorConnecttion
                RemoveHandler _socket.Disconnected, AddressOf OnServerDisconnected
                _socket.CloseConnection()
                _socket = Nothing
                RaiseClientDisconnect()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The socket is up: the reconnect timer stops and this host becomes the remembered good index.
    ''' AUTHENTICATE then goes out with the host's custom auth message in the message field and its
    ''' session id in the id field.
    ''' </summary>
    Protected Sub ServerConnected(sender As ClientSocket)
        Try
            ConnectionStatus = ConnectionState.Authenticating
            RaiseEvent ServerStatusChange(Me, sender, ConnectionState.Authenticating, String.Format("Connected to {0}...", CurrentServerIP))
            OboReconnectTimer.EndTimer()
            _successIPIndex = _currentIPIndex
            SendMessage(OboCAD.AUTHENTICATE, PLUGIN_HOST.GetCustomAuthMessage, "", "", "", PLUGIN_HOST.GetSessionID, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Both receive paths decode the bytes to text and feed the same parser, whose PMessage event
    ''' hands parsed messages to OnMessageReceived.
    ''' </summary>
    Protected Sub OnReceived_Anonymous(s As OMConnection, b As Byte())
        Try
            Dim m = BytesToString(b)
            Console.WriteLine(String.Format("Obo-Receive << {0}", m))
            _jParser.AddMessage(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Protected Sub OnReceived(s As OMConnection, b As Byte())
        Try
            Dim m = BytesToString(b)
            Console.WriteLine(String.Format("Obo-Receive << {0}", m))
            _jParser.AddMessage(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves on to the next host before the shared close handling. Connect ignores this while a
    ''' remembered good index exists.
    ''' </summary>
    Protected Sub OnServerErrorConnecttion(s As Object, e As EventArgs)
        Try
            _currentIPIndex += 1
            ServerClosed(s, e)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Protected Sub OnServerDisconnected(s As Object, e As EventArgs)
        Try
            ServerClosed(s, e)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A non-null e is cast to SocketAsyncEventArgs and its SocketError becomes the status detail
    ''' text. Setting the status to Wait lets the reconnect timer's status check accept a new
    ''' Connect. StartTimer does nothing if the timer is already running or reconnecting is not
    ''' allowed.
    ''' </summary>
    Private Sub ServerClosed(s As Object, e As EventArgs)
        Try
            Authenticated = False
            ConnectionStatus = ConnectionState.Wait
            Dim closeReason = String.Empty
            If e IsNot Nothing Then
                closeReason = CType(e, System.Net.Sockets.SocketAsyncEventArgs).SocketError.ToString
            End If
            RaiseEvent ServerStatusChange(Me, s, ConnectionState.Disconnect, closeReason)

            RaiseClientDisconnect()
            OboReconnectTimer.StartTimer()

            'OuM
            Actions.SendOboStatusToOUM(False)
            Actions.NotifyOboConnectionFailed()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub OnMessageReceived(response As OboDataDetails)
        Try
            ' Before sign-in only AUTHENTICATE and AUTH_FAILED are acted on. Other types are not dispatched
            ' but still reach MessageReceived.
            If Not Authenticated Then
                Select Case response.type
                    Case OboCAD.AUTHENTICATE
                        Authenticated = True
                        IsAuthenticationFailed = False
                        _socket.Authenticated = True
                        PingTimer.StartTimer()
                        RaiseClientSignin()
                        Actions.SendOboStatusToOUM(True)

                        ToDoQueueTask.DoAllTask()
                    Case OboCAD.AUTH_FAILED
                        Authenticated = False
                        _socket.Authenticated = False
                        ' IsAuthenticationFailed is set before the socket closes. The socket's
                        ' handlers stay attached here, so if the close reaches ServerClosed,
                        ' IsValidConnection sees the flag and the reconnect timer does not retry.
                        IsAuthenticationFailed = True
                        _socket.CloseConnection()
                        Actions.SendOboStatusToOUM(False)
                End Select
            Else
                ' Once authenticated, the three reply types are handed to Actions with message, s
                ' and d, plus key for EMAILIMPROVE. Any other type only reaches MessageReceived.
                Select Case response.type
                    Case OboCAD.SUGGESTREPLY
                        'SUGGESTREPLY
                        Actions.ResponseSuggestReply(response.message, response.s, response.d)

                    Case OboCAD.ALTERNATEREPLY
                        'ALTERNATEREPLY
                        Actions.ResponseAlternateReply(response.message, response.s, response.d)

                    Case OboCAD.EMAILIMPROVE
                        'EMAILIMPROVE
                        Actions.ResponseEmailImprove(response.message, response.s, response.d, response.key)

                End Select
            End If
            ' Raised for every parsed message, whether or not the client is authenticated.
            RaiseEvent MessageReceived(response)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Serialises the object to JSON bytes and sends them through the byte overload, which drops
    ''' the data when there is no socket.
    ''' </summary>
    Public Sub Send(Of T)(obj As T)
        Try
            Send(ToJsonByte(Of T)(obj))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub Send(b As Byte())
        Try
            If _socket Is Nothing Then
                Return
            End If
            Console.WriteLine(String.Format("Obo-Send >> {0}", OM.Common.Func.BytesToString(b)))
            _socket.Send(b)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Actions.FormOboDataDetails builds the message from the positional fields. Errors here go to
    ''' AppendFile rather than LogData.
    ''' </summary>
    Public Sub SendMessage(ByVal type As String, Optional ByVal message As String = "", Optional ByVal chatKey As String = "", Optional ByVal pluginid As String = "", Optional search As String = "", Optional id As String = "", Optional agent As String = "")
        Try
            Dim responseAction As OboDataDetails = Actions.FormOboDataDetails(type, message, chatKey, pluginid, search, id, agent)
            Send(Of OboDataDetails)(responseAction)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Pings are suppressed until the AUTHENTICATE reply has arrived.
    ''' </summary>
    Public Sub SendPingMessage()
        Try
            If Not Authenticated Then
                Return
            End If
            SendMessage(OboCAD.PING, "", "", "", "", "", "")
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

End Class


''' <summary>
''' A shared one-second timer counts ticks and calls OBO_CLIENT.Connect only on selected ticks, and
''' only while reconnecting is still allowed.
''' </summary>
Public Class OboReconnectTimer
    Private Shared _timer As Timer
    ''' <summary>
    ''' _reconnectCount counts ticks since the last reset, and _serverReconnecting counts actual
    ''' reconnect attempts.
    ''' </summary>
    Private Shared _reconnectCount As Integer
    Private Shared _serverReconnecting As Integer
    ''' <summary>
    ''' Does nothing when reconnecting is not allowed or a timer is already running. Otherwise both
    ''' counters reset and a new timer starts.
    ''' </summary>
    Public Shared Sub StartTimer()
        Try
            If Not IsValidConnection() Then
                Return
            End If
            If _timer IsNot Nothing AndAlso _timer.Enabled Then
                Return
            End If
            ResetReconnectingValues()
            _timer = New Timer
            _timer.Enabled = True
            _timer.Interval = 1000
            AddHandler _timer.Elapsed, AddressOf TimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Public Shared Sub EndTimer()
        Try
            ResetReconnectingValues()
            If _timer Is Nothing Then
                Return
            End If
            _timer.Enabled = False
            _timer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Shared Sub ResetReconnectingValues()
        _reconnectCount = 0
        _serverReconnecting = 0
    End Sub
    ''' <summary>
    ''' Stops the timer and returns False when there is no client, the user signed out,
    ''' authentication failed, the login is manual, or Actions.CheckOboExists is false. It also
    ''' returns False if an exception is caught.
    ''' </summary>
    Private Shared Function IsValidConnection() As Boolean
        IsValidConnection = False
        Try
            If OBO_CLIENT IsNot Nothing Then
                Dim ipList = OBO_CLIENT.ServerIP.Split(";")
                If ipList.Length > 1 Then
                    Dim index = OBO_CLIENT.CurrentIPIndex
                End If
            End If
            If OBO_CLIENT Is Nothing OrElse OBO_CLIENT.IsSignout OrElse OBO_CLIENT.IsAuthenticationFailed OrElse OBO_CLIENT.IsManualLogin OrElse Not Actions.CheckOboExists Then
                EndTimer()
                'DO kick thi ko login lại nữa -> End timer da
                Return False
            End If
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Private Shared Sub TimerElapsed()
        Try
            Console.WriteLine(String.Format("Obo-TimerElapsed: {0}", _reconnectCount))
            _reconnectCount += 1
            Dim isConnect = False
            ' Attempts fall on ticks 3, 10, 20 and so on up to 150, then on every 300th tick. Tick
            ' 901 wraps to 301, so after 900 the next attempt is 300 ticks later at 600, and the
            ' cycle keeps a steady 300-second spacing.
            Select Case _reconnectCount
                Case 3, 10, 20, 30, 40, 50, 60, 70, 90, 120, 150
                    isConnect = True
                Case Else
                    If _reconnectCount Mod 300 = 0 Then
                        isConnect = True
                    End If
                    If _reconnectCount > 900 Then
                        _reconnectCount = 301
                    End If
            End Select
            If Not isConnect Then
                Return
            End If
            If Not IsValidConnection() Then
                Return
            End If

            ' After ten attempts with a remembered good host, that host is forgotten so Connect
            ' goes back to cycling through the list. The cap drops the count from 51 to 10, which
            ' keeps it at ten or more.
            _serverReconnecting += 1
            If _serverReconnecting >= 10 AndAlso OBO_CLIENT.SuccessIPIndex > -1 Then
                'Da tung connect chuyen sang trang thai ko connect duoc
                OBO_CLIENT.RestSuccessIpIndex()
            End If
            If _serverReconnecting > 50 Then
                _serverReconnecting = 10
            End If

            ' Reconnects only from an idle or error status, and only while the plugin host is
            ' authenticated. Connect sets Socket_Resolve_Url, so later ticks skip while a connect
            ' is still in progress.
            Select Case OBO_CLIENT.ConnectionStatus
                Case ConnectionState.Wait, ConnectionState.Socket_Error, ConnectionState.Disconnect_By_Server
                    Console.WriteLine("OboReconnectTimer-TimerElapsed: " & Now)
                    If PLUGIN_HOST.IsAuthenticated Then
                        Console.WriteLine("Obo-TimerElapsed-Connect")
                        OBO_CLIENT.Connect()
                    End If
            End Select
        Catch ex As Exception
            LogData("TimerElapsed", ex)
        End Try
    End Sub

End Class

''' <summary>
''' A single shared timer sends a ping every 180000 ms, which is three minutes, while the client is
''' authenticated.
''' </summary>
Public Class PingTimer
    Private Shared _pingTimer As Timer

    Public Shared Sub StartTimer()
        Try
            ' A second StartTimer call leaves the existing timer running.
            If _pingTimer IsNot Nothing Then
                Return
            End If

            _pingTimer = New Timer
            _pingTimer.Enabled = True
            _pingTimer.Interval = 180000
            AddHandler _pingTimer.Elapsed, AddressOf TimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub StopTimer()
        Try
            If _pingTimer Is Nothing Then
                Return
            End If
            _pingTimer.Enabled = False
            _pingTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub TimerElapsed()
        Try
            'PING CHECK
            PingToServer()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The timer stops itself once the client is gone or no longer authenticated, so no pings are
    ''' sent on a dead session.
    ''' </summary>
    Private Shared Sub PingToServer()
        Try
            If OBO_CLIENT Is Nothing OrElse Not OBO_CLIENT.Authenticated Then
                StopTimer()
                Return
            End If
            OBO_CLIENT.SendPingMessage()
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub
End Class
