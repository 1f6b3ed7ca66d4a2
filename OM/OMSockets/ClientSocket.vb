Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Namespace OMSockets
    ''' <summary>
    ''' A TCP connection to a server. Connect works in the background and raises Connected or
    ''' ErrorConnection; each block read is raised as Received once Authenticated is set, and as
    ''' Received_Anonymous before; the server closing the link raises Disconnected.
    ''' </summary>
    Public Class ClientSocket
        Inherits OMConnection

        Public Event Connected(sender As ClientSocket)
        Public Event Received(s As OMConnection, b As Byte())
        Public Event Received_Anonymous(s As OMConnection, b As Byte())
        Public Event ErrorConnection(s As Object, e As EventArgs)
        Public Event Disconnected(s As Object, e As EventArgs)



        Private _client As TcpClient
        Private _stream As Stream
        Private _closing As Boolean
        Private ReadOnly _writeLock As New Object()

        Public Sub Connect(host As String, port As Integer, state As Object, Optional noDelay As Boolean = False, Optional keepAlive As Boolean = False)
            _closing = False
            Dim t As New Thread(Sub() Run(host, port, noDelay, keepAlive))
            t.IsBackground = True
            t.Name = "ClientSocket " & host & ":" & port
            t.Start()
        End Sub

        ''' <summary>The stream the data travels on; a secure socket wraps the plain one.</summary>
        Protected Overridable Function OpenStream(plain As NetworkStream, host As String) As Stream
            Return plain
        End Function

        Private Sub Run(host As String, port As Integer, noDelay As Boolean, keepAlive As Boolean)
            Try
                _client = New TcpClient()
                _client.NoDelay = noDelay
                _client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, keepAlive)
                _client.Connect(host, port)
                _stream = OpenStream(_client.GetStream(), host)
            Catch ex As Exception
                Common.Func.LogData("ClientSocket.Connect " & host & ":" & port, ex)
                If Not _closing Then RaiseEvent ErrorConnection(Me, ErrorArgs(ex))
                Return
            End Try
            RaiseEvent Connected(Me)
            Dim reason As Exception = Nothing
            Try
                Dim buffer(8191) As Byte
                Do
                    Dim n = _stream.Read(buffer, 0, buffer.Length)
                    If n <= 0 Then Exit Do
                    Dim data(n - 1) As Byte
                    Array.Copy(buffer, data, n)
                    If Authenticated Then
                        RaiseEvent Received(Me, data)
                    Else
                        RaiseEvent Received_Anonymous(Me, data)
                    End If
                Loop
            Catch ex As Exception
                reason = ex
            End Try
            If Not _closing Then RaiseEvent Disconnected(Me, ErrorArgs(reason))
        End Sub

        Private Shared Function ErrorArgs(ex As Exception) As SocketAsyncEventArgs
            Dim args As New SocketAsyncEventArgs()
            Dim sex = TryCast(If(TryCast(ex, SocketException), ex?.InnerException), SocketException)
            args.SocketError = If(sex IsNot Nothing, sex.SocketErrorCode, If(ex Is Nothing, SocketError.Disconnecting, SocketError.SocketError))
            Return args
        End Function

        Public Overrides Sub Send(b As Byte())
            Try
                SyncLock _writeLock
                    _stream.Write(b, 0, b.Length)
                    _stream.Flush()
                End SyncLock
            Catch ex As Exception
                Common.Func.LogData("ClientSocket.Send", ex)
            End Try
        End Sub

        ''' <summary>Closes the link; no Disconnected event follows a close asked for here.</summary>
        Public Overrides Sub CloseConnection()
            _closing = True
            Authenticated = False
            Try
                If _client IsNot Nothing Then _client.Close()
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Namespace
