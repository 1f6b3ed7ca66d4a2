' Stands in for the chat server's admin channel ("Contact Server", port 14127) that ServerManager opens with Chr(30) & "^MGR".
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>Accepts ServerManager, answers the ^MGR greeting with Chr(31) (accepted), then pushes the users' vCard iqs as an XML stream.</summary>
Public Class AdminChannel

    Private ReadOnly _server As ChatServer
    Private _listener As TcpListener
    Private ReadOnly _managers As New List(Of NetworkStream)

    Public Sub New(server As ChatServer)
        _server = server
        AddHandler _server.VcardReceived, AddressOf Push
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start(port As Integer)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "AdminChannel"}
        t.Start()
    End Sub

    Public Sub [Stop]()
        Try
            _listener.Stop()
        Catch
        End Try
    End Sub

    Private Sub AcceptLoop()
        Do
            Try
                Dim tcp = _listener.AcceptTcpClient()
                Dim t As New Thread(Sub() Serve(tcp)) With {.IsBackground = True}
                t.Start()
            Catch ex As Exception
                Exit Do
            End Try
        Loop
    End Sub

    Private Sub Serve(tcp As TcpClient)
        Dim s = tcp.GetStream()
        Try
            Dim buf(255) As Byte
            Dim n = s.Read(buf, 0, buf.Length)
            Dim greeting = Encoding.UTF8.GetString(buf, 0, n)
            If greeting <> Chr(30) & "^MGR" Then
                Write(s, Chr(21) & "REFUSED;")
                tcp.Close()
                Return
            End If
            ' #ACCEPTED;Contact_Server_App_ID;CS_GUID;Protocol;SyncKey;^SessionKey^
            Write(s, Chr(31) & String.Format("#ACCEPTED;ChatServer;{0};1;{1};^{2}^", Guid.NewGuid().ToString("N"), Now.Ticks, Guid.NewGuid().ToString("N")))
            Thread.Sleep(200)
            Write(s, "<stream:stream xmlns=""jabber:client"" xmlns:stream=""http://etherx.jabber.org/streams"" from=""" & _server.Domain & """>")
            For Each iq In _server.OnlineSystemInfo()
                Write(s, iq.ToString())
            Next
            SyncLock _managers
                _managers.Add(s)
            End SyncLock
            ' held until ServerManager closes it
            While s.Read(buf, 0, buf.Length) > 0
            End While
        Catch
        End Try
        SyncLock _managers
            _managers.Remove(s)
        End SyncLock
        tcp.Close()
    End Sub

    Private Sub Push(iq As IQ)
        Dim list As List(Of NetworkStream)
        SyncLock _managers
            list = _managers.ToList()
        End SyncLock
        For Each s In list
            Try
                Write(s, iq.ToString())
            Catch
            End Try
        Next
    End Sub

    Private Shared Sub Write(s As NetworkStream, text As String)
        Dim b = Encoding.UTF8.GetBytes(text)
        SyncLock s
            s.Write(b, 0, b.Length)
        End SyncLock
    End Sub

End Class
