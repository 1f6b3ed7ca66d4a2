' Stands in for the chat server's answer to the clients' LAN discovery (UDP port 14129, request "2").
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>Answers a discovery request with the chat port; the client takes the server's address from the answer's sender.</summary>
Public Class Discovery

    Private ReadOnly _server As ChatServer
    Private _udp As UdpClient

    Public Sub New(server As ChatServer)
        _server = server
    End Sub

    Public Sub Start(port As Integer)
        Try
            _udp = New UdpClient()
            _udp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            _udp.Client.Bind(New IPEndPoint(IPAddress.Any, port))
            Dim t As New Thread(AddressOf Listen) With {.IsBackground = True, .Name = "Discovery"}
            t.Start()
        Catch ex As Exception
            _server.Log("Discovery not available on UDP " & port & ": " & ex.Message)
        End Try
    End Sub

    Private Sub Listen()
        Do
            Try
                Dim remote As New IPEndPoint(IPAddress.Any, 0)
                Dim data = _udp.Receive(remote)
                If Encoding.UTF8.GetString(data).Trim() = "2" Then
                    Dim answer = Encoding.UTF8.GetBytes(_server.Port.ToString())
                    _udp.Send(answer, answer.Length, remote)
                End If
            Catch ex As ObjectDisposedException
                Exit Do
            Catch ex As Exception
                _server.Log("Discovery: " & ex.Message)
            End Try
        Loop
    End Sub

    Public Sub [Stop]()
        Try
            _udp?.Close()
        Catch
        End Try
    End Sub

End Class
