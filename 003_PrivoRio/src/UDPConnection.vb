Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Finds chat servers on the local network: the request is broadcast to UDP port
''' Constants.UDP_SERVER_PORT and every answer is handed to the callback (its sender is a server).
''' Answers are taken for LISTEN_SECONDS.
''' </summary>
Public Class UDPConnection

    Public Delegate Sub UDPDataReceivedHandler(sender As UDPConnection, dataArgs As UDPReceivedDataArgs)

    Private Const LISTEN_SECONDS As Integer = 5
    Private _client As UdpClient
    Private _callback As UDPDataReceivedHandler
    Private _until As Date

    Public Sub Connect(request As String, callback As UDPDataReceivedHandler)
        Try
            _callback = callback
            _client = New UdpClient(0) With {.EnableBroadcast = True}
            Dim bytes = Text.Encoding.UTF8.GetBytes(request)
            _client.Send(bytes, bytes.Length, New IPEndPoint(IPAddress.Parse(UDP_255), Constants.UDP_SERVER_PORT))
            _until = Now.AddSeconds(LISTEN_SECONDS)
            _client.BeginReceive(AddressOf OnReceive, Nothing)
            Dim t As New Threading.Timer(Sub() Close(), Nothing, LISTEN_SECONDS * 1000, Threading.Timeout.Infinite)
        Catch ex As Exception
            LogData("UDPConnection-Connect", ex)
        End Try
    End Sub

    Private Sub OnReceive(ar As IAsyncResult)
        Try
            Dim remote As IPEndPoint = Nothing
            Dim data = _client.EndReceive(ar, remote)
            _callback?.Invoke(Me, New UDPReceivedDataArgs With {.RemoteIpEndPoint = remote, .ReceiveBytes = data})
            If Now < _until Then _client.BeginReceive(AddressOf OnReceive, Nothing)
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            LogData("UDPConnection-OnReceive", ex)
        End Try
    End Sub

    Public Sub Close()
        Try
            _client?.Close()
        Catch ex As Exception
        End Try
    End Sub

End Class
