' Stands in for the RDAgent's listening side: accepts links on 127.0.0.1 from agents that
' give the right pin.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class PeerListener
    Private Shared ReadOnly _random As New Random()
    Public ReadOnly Pin As String
    Public ReadOnly Port As Integer
    Public ReadOnly Peer As String
    Private ReadOnly _listener As TcpListener
    Private _closed As Boolean

    Public Event Accepted(link As PeerLink)

    Public Sub New(port As Integer, peer As String)
        Me.Peer = If(peer, "")
        SyncLock _random
            Pin = _random.Next(100000, 999999).ToString()
        End SyncLock
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Me.Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf AcceptLoop)
        t.IsBackground = True
        t.Start()
    End Sub

    Public ReadOnly Property Candidate As String
        Get
            Return "127.0.0.1:" & Port
        End Get
    End Property

    ''' <summary>A fingerprint derived from the pin and port, as a certificate's would be.</summary>
    Public ReadOnly Property Fingerprint As String
        Get
            Using sha = System.Security.Cryptography.SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(Pin & ":" & Port))).Replace("-", "").Substring(0, 32)
            End Using
        End Get
    End Property

    Private Sub AcceptLoop()
        Do While Not _closed
            Try
                Dim client = _listener.AcceptTcpClient()
                Dim reader As New StreamReader(client.GetStream())
                Dim hello = reader.ReadLine()
                Dim w As New StreamWriter(client.GetStream()) With {.AutoFlush = True}
                If hello IsNot Nothing AndAlso hello = "HELLO " & Pin Then
                    w.WriteLine("OK")
                    RaiseEvent Accepted(New PeerLink(client, reader, Peer))
                Else
                    w.WriteLine("DENIED")
                    client.Close()
                End If
            Catch ex As Exception
                If _closed Then Exit Do
            End Try
        Loop
    End Sub

    Public Sub Close()
        _closed = True
        Try
            _listener.Stop()
        Catch ex As Exception
        End Try
    End Sub
End Class
