' Stands in for one client connection of the Obo bot server (see Program.vb).
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Public Class OboSession
    Private Const Sep As String = ";EOL;"
    Private ReadOnly _client As TcpClient
    Private ReadOnly _cert As X509Certificate2
    Private _stream As SslStream
    Private ReadOnly _writeLock As New Object()
    Private _authenticated As Boolean
    ' Stream ids the client asked to stop.
    Private ReadOnly _stopped As New HashSet(Of String)()

    Public Sub New(client As TcpClient, cert As X509Certificate2)
        _client = client
        _cert = cert
    End Sub

    Public Sub Run()
        Try
            _stream = New SslStream(_client.GetStream(), False)
            _stream.AuthenticateAsServer(_cert, False, Security.Authentication.SslProtocols.Tls12, False)
            Dim pending As New StringBuilder()
            Dim buffer(8191) As Byte
            Do
                Dim n = _stream.Read(buffer, 0, buffer.Length)
                If n <= 0 Then Exit Do
                pending.Append(Encoding.UTF8.GetString(buffer, 0, n))
                Dim text = pending.ToString()
                Dim i = text.IndexOf(Sep)
                While i >= 0
                    Dim json = text.Substring(0, i)
                    text = text.Substring(i + Sep.Length)
                    If json.Trim().Length > 0 Then
                        Handle(JObject.Parse(json))
                    End If
                    i = text.IndexOf(Sep)
                End While
                pending.Clear().Append(text)
            Loop
        Catch ex As Exception
            Console.WriteLine("session ended: " & ex.Message)
        End Try
        _client.Close()
    End Sub

    Private Sub Send(type As Integer, message As String, Optional id As String = "", Optional key As String = "", Optional s As Boolean = False, Optional d As Boolean = True)
        Dim o As New JObject(New JProperty("type", CStr(type)), New JProperty("id", id), New JProperty("message", message),
                             New JProperty("key", key), New JProperty("s", s), New JProperty("d", d))
        Dim bytes = Encoding.UTF8.GetBytes(o.ToString(Newtonsoft.Json.Formatting.None) & Sep)
        SyncLock _writeLock
            _stream.Write(bytes, 0, bytes.Length)
            _stream.Flush()
        End SyncLock
    End Sub

    Private Shared Function Str(t As JToken) As String
        If t Is Nothing OrElse t.Type = JTokenType.Null Then Return ""
        Return t.ToString()
    End Function

    Private Sub Handle(r As JObject)
        Try
            Dim type = CInt(Str(r("type")))
            Dim message = Str(r("message")), id = Str(r("id")), key = Str(r("key")), pluginId = Str(r("plugin_id"))
            If Not _authenticated Then
                ' Only a sign-in is answered before the client is signed in.
                If type <> 1 Then Return
                _authenticated = message.Length > 0 AndAlso id.Length > 0
                Send(If(_authenticated, 1, 2), If(_authenticated, "signed in", "missing auth message or session id"))
                Return
            End If
            Select Case type
                Case 51 ' ping
                    Send(51, "")
                Case 12 ' agents
                    Send(12, String.Join(",", Program.Agents))
                Case 9 ' model details
                    Send(9, New JObject(New JProperty("name", "Obo stand-in"), New JProperty("agents", Program.Agents.Length)).ToString(Newtonsoft.Json.Formatting.None))
                Case 13 ' samples: questions already asked, else one per agent
                    Dim lines As List(Of String)
                    SyncLock Program.ChatLog
                        lines = Program.ChatLog.Select(Function(l) l.Text).Distinct().Take(3).ToList()
                    End SyncLock
                    If lines.Count = 0 Then lines = Program.Agents.Select(Function(a) "What can " & a & " do?").ToList()
                    Send(13, Payload(String.Join(vbLf, lines)), id)
                Case 3, 4 ' question, more results: streamed off the reading thread, so a stop can arrive
                    Dim agent = Str(r("agent")), search = Str(r("search"))
                    ThreadPool.QueueUserWorkItem(Sub() Answer(message, id, agent, search, type = 4))
                Case 10 ' stop
                    SyncLock _stopped
                        _stopped.Add(id)
                        If Not String.IsNullOrEmpty(key) Then _stopped.Add(key)
                    End SyncLock
                Case 7, 8, 14 ' suggest, alternate, improve
                    ThreadPool.QueueUserWorkItem(Sub() Reply(type, message, key, pluginId))
                Case 52 ' debug
                    Send(52, "debug: " & message & " (" & Program.ChatLog.Count & " log entries)")
            End Select
        Catch ex As Exception
            Console.WriteLine("request failed: " & ex.Message)
            Try
                Send(54, ex.Message)
            Catch
            End Try
        End Try
    End Sub

    Private Shared Function Payload(text As String, Optional extra As JObject = Nothing) As String
        Dim o = If(extra, New JObject())
        o("r") = text
        If o("m") Is Nothing Then o("m") = "False"
        Return o.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Function IsStopped(id As String) As Boolean
        SyncLock _stopped
            Return _stopped.Contains(id)
        End SyncLock
    End Function

    ''' <summary>Streams an answer word by word; then, unless stopped, the earlier log lines sharing its words as matches, which end the client's turn.</summary>
    Private Sub Answer(question As String, id As String, agent As String, search As String, more As Boolean)
        Send(53, If(more, "Looking for more...", "Searching..."), id)
        Dim words = question.ToLowerInvariant().Split(New Char() {" "c, ","c, "."c, "?"c, "!"c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(w) w.Length > 3).ToList()
        Dim matches As New JArray()
        SyncLock Program.ChatLog
            For Each entry In Program.ChatLog
                If words.Any(Function(w) entry.Text.ToLowerInvariant().Contains(w)) Then
                    matches.Add(New JObject(New JProperty("m", entry.Text), New JProperty("i", entry.Id), New JProperty("d", entry.Date.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss"))))
                End If
            Next
            Program.ChatLog.Add(New LogEntry With {.Id = id, .Text = question, .Date = DateTime.Now})
        End SyncLock
        Dim text = String.Format("You asked{0}: ""{1}"". {2} earlier message(s) in the log share its words.",
                                 If(String.IsNullOrEmpty(agent), "", " " & agent), question, matches.Count)
        Dim extra As New JObject()
        If Not String.IsNullOrEmpty(search) Then
            ' The attached file comes as "name||key".
            Dim parts = search.Split(New String() {"||"}, StringSplitOptions.None)
            text &= " The attached file is " & parts(0) & "."
            extra("x") = New JArray(New JObject(New JProperty("s", "file"), New JProperty("f", parts(0)), New JProperty("o", If(parts.Length > 1, parts(1), "")), New JProperty("t", parts(0))))
        End If
        ' The answer is a message of its own (its own id, as the client's stop request names it).
        Dim answerId = Guid.NewGuid().ToString("N")
        For Each w In text.Split(" "c)
            If IsStopped(answerId) OrElse IsStopped(id) Then Exit For
            Send(3, Payload(w & " "), answerId, "", True, False)
            Thread.Sleep(80)
        Next
        Send(3, Payload("", extra), answerId, "", True, True)
        SyncLock Program.ChatLog
            Program.ChatLog.Add(New LogEntry With {.Id = answerId, .Text = text, .Date = DateTime.Now})
        End SyncLock
        If matches.Count > 0 AndAlso Not IsStopped(answerId) AndAlso Not IsStopped(id) Then
            Send(5, New JObject(New JProperty("r", matches), New JProperty("m", "False"), New JProperty("error", "False")).ToString(Newtonsoft.Json.Formatting.None), "m" & id)
        End If
    End Sub

    ''' <summary>A suggested, alternate or improved wording of the text, streamed as OboDataMessageDetails.</summary>
    Private Sub Reply(type As Integer, text As String, key As String, pluginId As String)
        ' A stop names the chat, so it ends that chat's reply in progress, not the next one.
        SyncLock _stopped
            _stopped.Remove(key)
        End SyncLock
        Dim result As String
        Select Case type
            Case 7 : result = "Thanks for your message about """ & text & """. I will look into it."
            Case 8 : result = String.Join(" ", text.Split(" "c).Reverse())
            Case Else : result = "Hello," & vbLf & vbLf & text.Trim() & vbLf & vbLf & "Kind regards"
        End Select
        If String.IsNullOrWhiteSpace(text) Then
            Send(type, Details(key, "There is no text to work on.", True, pluginId), "", key, False, True)
            Return
        End If
        For Each w In result.Split(" "c)
            If IsStopped(key) Then Exit For
            Send(type, Details(key, w & " ", False, pluginId), "", key, True, False)
            Thread.Sleep(50)
        Next
        Send(type, Details(key, "", False, pluginId), "", key, True, True)
    End Sub

    Private Shared Function Details(key As String, text As String, isError As Boolean, pluginId As String) As String
        Return New JObject(New JProperty("k", key), New JProperty("r", text), New JProperty("e", isError.ToString()), New JProperty("p", pluginId)).ToString(Newtonsoft.Json.Formatting.None)
    End Function
End Class
