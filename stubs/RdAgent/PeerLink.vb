' Stands in for the RDAgent's peer-to-peer transport: one TCP link on this machine to
' another agent, carrying short text lines (MUTE, CAMERA, INPUT).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class PeerLink
    Public ReadOnly Peer As String
    Public ReadOnly Remote As String
    Public ReadOnly Local As String
    Public ReadOnly Started As DateTime = DateTime.UtcNow
    Public SessionId As Long
    Private ReadOnly _client As TcpClient
    Private ReadOnly _reader As StreamReader
    Private ReadOnly _writer As StreamWriter
    Private _closed As Boolean

    ''' <summary>A line from the other agent; Nothing when the other end went away.</summary>
    Public Event LineReceived(link As PeerLink, line As String)

    Public Sub New(client As TcpClient, reader As StreamReader, peer As String)
        _client = client
        _reader = reader
        _writer = New StreamWriter(client.GetStream()) With {.AutoFlush = True}
        Me.Peer = If(peer, "")
        Remote = client.Client.RemoteEndPoint.ToString()
        Local = client.Client.LocalEndPoint.ToString()
    End Sub

    Public Sub StartReading()
        Dim t As New Thread(Sub()
                                Try
                                    Do
                                        Dim line = _reader.ReadLine()
                                        If line Is Nothing Then Exit Do
                                        RaiseEvent LineReceived(Me, line)
                                    Loop
                                Catch ex As Exception
                                End Try
                                ' Only the other end going away is reported; a local Close is not.
                                If Not _closed Then
                                    _closed = True
                                    RaiseEvent LineReceived(Me, Nothing)
                                End If
                            End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub Send(line As String)
        Try
            _writer.WriteLine(line)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Close()
        _closed = True
        Try
            _client.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Dials the first candidate (ip:port) that answers the pin. Throws when none does within
    ''' the timeout.
    ''' </summary>
    Public Shared Function Dial(candidates As IEnumerable(Of String), pin As String, peer As String, timeoutSecs As Integer) As PeerLink
        Dim deadline = DateTime.UtcNow.AddSeconds(Math.Max(1, timeoutSecs))
        Dim lastError As String = "no candidates"
        Do
            For Each cand In candidates
                Dim i = cand.LastIndexOf(":"c)
                If i <= 0 Then Continue For
                Dim client As New TcpClient()
                Try
                    client.Connect(cand.Substring(0, i).Trim("["c, "]"c), Integer.Parse(cand.Substring(i + 1)))
                    Dim reader As New StreamReader(client.GetStream())
                    Dim w As New StreamWriter(client.GetStream()) With {.AutoFlush = True}
                    w.WriteLine("HELLO " & pin)
                    Dim answer = reader.ReadLine()
                    If answer = "OK" Then Return New PeerLink(client, reader, peer)
                    client.Close()
                    ' A refused pin stays refused; only an unreachable candidate is retried.
                    Throw New InvalidOperationException(cand & " refused the pin")
                Catch ex As Net.Sockets.SocketException
                    lastError = cand & ": " & ex.Message
                    client.Close()
                End Try
            Next
            Thread.Sleep(250)
        Loop While DateTime.UtcNow < deadline
        Throw New InvalidOperationException("could not reach the peer (" & lastError & ")")
    End Function
End Class
