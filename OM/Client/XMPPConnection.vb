Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports OM.Packet.protocol

Namespace Client

    ''' <summary>
    ''' The TCP link to the chat server carrying an XML stream: connects to ServerIP:ServerPort (or the next entry of
    ''' ServerIPs), reads the stream on its own thread and raises StreamStart/StreamElement/StreamEnd.
    ''' </summary>
    Public Class XMPPConnection

        Public Const DEFAULT_PORT As Integer = 14121

        Public Event ServerStatusChange(sender As Object, s As ConnectionState, details As String)
        Public Event StreamStart(sender As Object, e As Node)
        Public Event StreamElement(sender As Object, e As Node)
        Public Event StreamEnd(sender As Object, e As Node)

        Private _tcp As TcpClient
        Private _stream As NetworkStream
        Private ReadOnly _sendLock As New Object
        Private _generation As Integer
        Private _successIpIndex As Integer = -1
        Private _closing As Boolean
        Private _thread As Thread

        Public Property ServerIP As String = ""
        ''' <summary>";"-separated host[:port] entries tried in turn.</summary>
        Public Property ServerIPs As String = ""
        Public Property ServerPort As Integer = DEFAULT_PORT
        Public Property XmppConnectionState As ConnectionState = ConnectionState.Disconnected
        ''' <summary>The file-transfer port the server names in its stream header.</summary>
        Public Property StreamPort As Integer
        Public Property SessionID As String
        ''' <summary>Only checks that a server answers: closes after the stream header.</summary>
        Public Property IsTestConnection As Boolean
        ''' <summary>Sends TempMessage in the stream header and closes after the server's features.</summary>
        Public Property IsTempConnection As Boolean
        Public Property TempMessage As String
        Public Property IsDebug As Boolean

        Public Function HasConnection() As Boolean
            Return _tcp IsNot Nothing AndAlso _tcp.Connected
        End Function

        ''' <summary>True while no connect attempt or session is running.</summary>
        Public ReadOnly Property IsConnectionIdle As Boolean
            Get
                Select Case XmppConnectionState
                    Case ConnectionState.Disconnected, ConnectionState.Closed, ConnectionState.HandShakeFailed, ConnectionState.SignedOut, ConnectionState.Retry, ConnectionState.NoNetworkAccess
                        Return Not HasConnection()
                End Select
                Return False
            End Get
        End Property

        Public Sub ResetSuccessIpIndex()
            _successIpIndex = -1
        End Sub

        Protected Sub SetState(s As ConnectionState, details As String)
            XmppConnectionState = s
            RaiseEvent ServerStatusChange(Me, s, details)
        End Sub

        ''' <summary>Starts connecting on a worker thread; the outcome arrives through ServerStatusChange.</summary>
        Public Overridable Sub Connect()
            Try
                DropSocket()
                _closing = False
                Dim gen As Integer = Interlocked.Increment(_generation)
                SetState(ConnectionState.Connecting, ServerIP)
                Dim t As New Thread(Sub()
                                        Try
                                            Run(gen)
                                        Catch ex As Exception
                                            Common.Func.LogData(ex)
                                        End Try
                                    End Sub) With {.IsBackground = True, .Name = "XMPPConnection"}
                _thread = t
                t.Start()
            Catch ex As Exception
                Common.Func.LogData(ex)
            End Try
        End Sub

        ''' <summary>The endpoints to try: ServerIP:ServerPort first (or the last one that worked), then the rest of ServerIPs.</summary>
        Private Function Endpoints() As List(Of KeyValuePair(Of String, Integer))
            Dim list As New List(Of KeyValuePair(Of String, Integer))
            For Each entry In If(ServerIPs, "").Split(";"c)
                If entry.Trim().Length = 0 Then Continue For
                list.Add(SplitHostPort(entry.Trim()))
            Next
            If _successIpIndex >= 0 AndAlso _successIpIndex < list.Count Then
                Dim ok = list(_successIpIndex)
                list.RemoveAt(_successIpIndex)
                list.Insert(0, ok)
            ElseIf Not String.IsNullOrEmpty(ServerIP) Then
                list.RemoveAll(Function(p) p.Key = ServerIP AndAlso p.Value = ServerPort)
                list.Insert(0, New KeyValuePair(Of String, Integer)(ServerIP, ServerPort))
            End If
            Return list
        End Function

        ''' <summary>host, host:port, [v6]:port or a bare v6 address.</summary>
        Public Shared Function SplitHostPort(entry As String) As KeyValuePair(Of String, Integer)
            Dim host As String = entry
            Dim port As Integer = DEFAULT_PORT
            Dim parts = entry.Split(":"c)
            If parts.Length = 2 Then
                host = parts(0)
                Integer.TryParse(parts(1), port)
            ElseIf parts.Length > 2 AndAlso entry.Contains("]") Then
                Dim close = entry.LastIndexOf("]"c)
                host = entry.Substring(0, close + 1).Trim("["c, "]"c)
                If close + 2 < entry.Length Then Integer.TryParse(entry.Substring(close + 2), port)
            End If
            Return New KeyValuePair(Of String, Integer)(host, port)
        End Function

        Private Sub Run(gen As Integer)
            Dim lastError As String = ""
            Dim tcp As TcpClient = Nothing
            Dim eps = Endpoints()
            For Each ep In eps
                Try
                    tcp = New TcpClient()
                    tcp.Connect(ep.Key, ep.Value)
                    ServerIP = ep.Key
                    ServerPort = ep.Value
                    Dim all = If(ServerIPs, "").Split(";"c).Where(Function(s) s.Trim().Length > 0).Select(Function(s) SplitHostPort(s.Trim())).ToList()
                    _successIpIndex = all.FindIndex(Function(p) p.Key = ep.Key AndAlso p.Value = ep.Value)
                    Exit For
                Catch ex As SocketException
                    lastError = ex.SocketErrorCode.ToString()
                    tcp = Nothing
                Catch ex As Exception
                    lastError = ex.Message
                    tcp = Nothing
                End Try
            Next
            If gen <> _generation Then
                If tcp IsNot Nothing Then tcp.Close()
                Return
            End If
            If eps.Count = 0 Then
                SetState(ConnectionState.ServerIPAdress, "")
                XmppConnectionState = ConnectionState.Disconnected
                Return
            End If
            If tcp Is Nothing Then
                SetState(ConnectionState.Retry, lastError)
                XmppConnectionState = ConnectionState.Disconnected
                Return
            End If
            _tcp = tcp
            _stream = tcp.GetStream()
            Dim reason As String = ""
            Try
                SendStreamHeader()
                Dim parser As New StreamParser()
                AddHandler parser.OnStreamStart, Sub(s, e) If gen = _generation Then ReceivedStreamStart(e)
                AddHandler parser.OnStreamElement, Sub(s, e) If gen = _generation Then ReceivedElement(e)
                AddHandler parser.OnStreamEnd, Sub(s, e) If gen = _generation Then RaiseEvent StreamEnd(Me, e)
                parser.Parse(_stream)
            Catch ex As Exception
                reason = ex.Message
            End Try
            If gen <> _generation Then Return
            DropSocket()
            If Not _closing Then LostConnection(reason)
        End Sub

        Private Sub SendStreamHeader()
            Dim sb As New StringBuilder("<stream:stream xmlns=""jabber:client"" xmlns:stream=""http://etherx.jabber.org/streams""")
            sb.Append(" to=""").Append(Element.Escape(ServerIP, True)).Append(""" version=""1.0""")
            If IsTempConnection Then sb.Append(" tempmsg=""").Append(Element.Escape(TempMessage, True)).Append(""""c)
            sb.Append(">"c)
            Send(sb.ToString())
        End Sub

        Private Sub ReceivedStreamStart(e As Node)
            Dim header = TryCast(e, Element)
            If header IsNot Nothing Then
                SessionID = header.GetAttribute("id")
                Dim p As Integer
                If Integer.TryParse(header.GetAttribute("streamport"), p) Then StreamPort = p
            End If
            RaiseEvent StreamStart(Me, e)
            SetState(ConnectionState.Connected, ServerIP)
            If IsTestConnection Then
                _closing = True
                DropSocket()
                Return
            End If
            OnStreamStarted()
        End Sub

        Private Sub ReceivedElement(e As Node)
            Try
                RaiseEvent StreamElement(Me, e)
                OnElement(TryCast(e, Element))
            Catch ex As Exception
                Common.Func.LogData(ex)
            End Try
        End Sub

        ''' <summary>Called once the server's stream header has arrived.</summary>
        Protected Overridable Sub OnStreamStarted()
        End Sub

        Protected Overridable Sub OnElement(e As Element)
        End Sub

        ''' <summary>Called when the link drops without Close.</summary>
        Protected Overridable Sub LostConnection(reason As String)
            SetState(ConnectionState.Disconnected, reason)
        End Sub

        Public Sub Send(el As Element)
            Send(el.ToString())
        End Sub

        Public Sub Send(xml As String)
            Try
                Dim s = _stream
                If s Is Nothing Then Return
                Dim b = Encoding.UTF8.GetBytes(xml)
                SyncLock _sendLock
                    s.Write(b, 0, b.Length)
                    s.Flush()
                End SyncLock
            Catch ex As Exception
                Common.Func.LogData(ex)
            End Try
        End Sub

        ''' <summary>Ends the stream and closes the link.</summary>
        Public Overridable Sub Close()
            If HasConnection() Then Send("</stream:stream>")
            CloseConnection()
        End Sub

        ''' <summary>Closes the link at once, also while still connecting.</summary>
        Public Overridable Sub CloseConnection()
            _closing = True
            Interlocked.Increment(_generation)
            DropSocket()
            ' the reader thread ends once its socket is closed
            Dim t = _thread
            If t IsNot Nothing AndAlso t IsNot Thread.CurrentThread Then t.Join(1000)
            SetState(ConnectionState.Closed, "")
        End Sub

        ''' <summary>Drops a connect attempt that hangs, without the Closed event, so a new Connect can start.</summary>
        Public Sub AbortStalledConnect(reason As String)
            Common.Func.LogData("AbortStalledConnect: " & reason)
            EndLink()
            XmppConnectionState = ConnectionState.Disconnected
        End Sub

        ''' <summary>Closes the link without any event.</summary>
        Protected Sub EndLink()
            _closing = True
            Interlocked.Increment(_generation)
            DropSocket()
        End Sub

        Private Sub DropSocket()
            Try
                If _tcp IsNot Nothing Then _tcp.Close()
            Catch
            End Try
            _tcp = Nothing
            _stream = Nothing
        End Sub

    End Class

End Namespace
