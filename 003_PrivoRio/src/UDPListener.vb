Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Listens on the discovery port (Constants.UDP_SERVER_PORT, shared with other programs on this
''' machine) while the client runs and raises DataReceived for each datagram.
''' </summary>
Public Class UDPListener

    Public Event DataReceived(sender As UDPListener, dataArgs As UDPReceivedDataArgs)

    Private ReadOnly _client As UdpClient

    Public Sub New()
        Try
            _client = New UdpClient()
            _client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            _client.Client.Bind(New IPEndPoint(IPAddress.Any, Constants.UDP_SERVER_PORT))
            _client.BeginReceive(AddressOf OnReceive, Nothing)
        Catch ex As Exception
            LogData("UDPListener", ex)
        End Try
    End Sub

    Private Sub OnReceive(ar As IAsyncResult)
        Try
            Dim remote As IPEndPoint = Nothing
            Dim data = _client.EndReceive(ar, remote)
            RaiseEvent DataReceived(Me, New UDPReceivedDataArgs With {.RemoteIpEndPoint = remote, .ReceiveBytes = data})
            _client.BeginReceive(AddressOf OnReceive, Nothing)
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            LogData("UDPListener-OnReceive", ex)
        End Try
    End Sub

End Class
