' Stands in for RDAgent.exe, the remote-desktop / voice / video agent that BELREDOR.RDPro's
' RdAgentClient drives. It speaks the client's protocol (one JSON object per line on the
' standard streams) and links agents to each other over TCP on 127.0.0.1; no screen, camera
' or audio is captured. Start: RDAgent.exe [vcall --mode listen|connect --pin P
' --peer-candidates C ... | vcallroom ...]; found by the client through OM_RDAGENT_PATH or
' an RDAgent folder beside its exe.
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program
    Private ReadOnly _outLock As New Object()
    Private ReadOnly _lock As New Object()
    Private _prefix As String = "call"
    Private ReadOnly _options As New Dictionary(Of String, String)()

    ' screen sharing
    Private _host As PeerListener
    Private ReadOnly _hostLinks As New List(Of PeerLink)()
    Private _groupShare As Boolean
    Private _allowInput As Boolean
    Private _nextSession As Long
    Private _viewer As PeerLink

    ' calls, by peer name ("" for a one-to-one call)
    Private ReadOnly _listeners As New Dictionary(Of String, PeerListener)()
    Private ReadOnly _links As New Dictionary(Of String, PeerLink)()

    Sub Main(args As String())
        For i = 0 To args.Length - 1
            If args(i).StartsWith("--") AndAlso i + 1 < args.Length Then _options(args(i).Substring(2)) = args(i + 1)
        Next
        If args.Length > 0 AndAlso (args(0) = "vcall" OrElse args(0) = "vcallroom") Then _prefix = args(0)
        If _prefix = "vcall" Then StartVideoCall()

        Do
            Dim line = Console.In.ReadLine()
            If line Is Nothing Then Exit Do
            line = line.Trim().TrimStart(ChrW(&HFEFF))
            If line.Length = 0 Then Continue Do
            ' Each request runs on its own, so a long punch does not hold up the others.
            ThreadPool.QueueUserWorkItem(Sub() Answer(line))
        Loop
        ' End of input: the client is done with this agent.
        SyncLock _lock
            For Each l In _links.Values : l.Close() : Next
            For Each l In _listeners.Values : l.Close() : Next
            For Each l In _hostLinks : l.Close() : Next
            If _host IsNot Nothing Then _host.Close()
            If _viewer IsNot Nothing Then _viewer.Close()
        End SyncLock
    End Sub

    Private Sub Write(o As JObject)
        SyncLock _outLock
            Console.Out.WriteLine(o.ToString(Formatting.None))
            Console.Out.Flush()
        End SyncLock
    End Sub

    Private Sub RaiseAgentEvent(name As String, params As JObject)
        Write(New JObject(New JProperty("event", name), New JProperty("params", params)))
    End Sub

    Private Sub Answer(line As String)
        Dim id As JToken = Nothing
        Try
            Dim request = JObject.Parse(line)
            id = request("id")
            Dim p = If(TryCast(request("params"), JObject), New JObject())
            Dim result = Handle(request("method").ToString(), p)
            Write(New JObject(New JProperty("id", id), New JProperty("result", result)))
        Catch ex As Exception
            Write(New JObject(New JProperty("id", id), New JProperty("error", ex.Message)))
        End Try
    End Sub

    Private Function Str(t As JToken) As String
        If t Is Nothing OrElse t.Type = JTokenType.Null Then Return ""
        Return t.ToString()
    End Function

    Private Function List(t As JToken) As List(Of String)
        Dim result As New List(Of String)()
        If TypeOf t Is JArray Then
            For Each x In CType(t, JArray) : result.Add(x.ToString()) : Next
        ElseIf t IsNot Nothing Then
            result.AddRange(t.ToString().Split(New Char() {","c, ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries))
        End If
        Return result
    End Function

    Private Function Handle(method As String, p As JObject) As JToken
        Dim verb = method.Substring(method.IndexOf("."c) + 1)
        Select Case method
            Case "probe"
                ' Capture needs a display: Windows always has one, elsewhere an X display must be set.
                Dim hasDisplay = Environment.OSVersion.Platform = PlatformID.Win32NT OrElse Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY"))
                Return New JObject(New JProperty("capture", If(hasDisplay, "ok", "unavailable")),
                                   New JProperty("capture_detail", If(hasDisplay, "", "no display to capture")),
                                   New JProperty("max_viewers", 8), New JProperty("input", If(hasDisplay, "ok", "unavailable")))
            Case "host.start" : Return HostStart(p)
            Case "host.stop"
                SyncLock _lock
                    If _host IsNot Nothing Then _host.Close()
                    _host = Nothing
                    For Each l In _hostLinks : l.Close() : Next
                    _hostLinks.Clear()
                End SyncLock
                Return New JObject(New JProperty("stopped", True))
            Case "host.setInput"
                SyncLock _lock
                    Dim applied = _host IsNot Nothing
                    If applied Then _allowInput = p("allowInput") IsNot Nothing AndAlso CBool(p("allowInput"))
                    Return New JObject(New JProperty("applied", applied), New JProperty("allowInput", _allowInput))
                End SyncLock
            Case "host.addPeerCandidates" : Return HostAddPeer(p)
            Case "viewer.connect" : Return ViewerConnect(p)
            Case "viewer.disconnect"
                SyncLock _lock
                    If _viewer IsNot Nothing Then _viewer.Close()
                    _viewer = Nothing
                End SyncLock
                Return New JObject(New JProperty("disconnected", True))
        End Select

        Select Case verb
            Case "listen" : Return CallListen(Str(p("peer")))
            Case "connect"
                Dim peer = Str(p("peer"))
                Dim cands = List(p("candidates"))
                Dim pin = Str(p("pin"))
                Dim timeout = If(p("timeoutSecs") Is Nothing, 25, CInt(p("timeoutSecs")))
                ThreadPool.QueueUserWorkItem(Sub() DialCall(peer, pin, cands, timeout))
                Return New JObject(New JProperty("dialing", True), New JProperty("peer", peer))
            Case "addPeerCandidates", "peerCandidates"
                ' The callee dials the listener, so the caller's punch has nothing more to do.
                Dim peer = Str(p("peer"))
                SyncLock _lock
                    Return New JObject(New JProperty("connected", _links.ContainsKey(peer)), New JProperty("peer", peer))
                End SyncLock
            Case "mute", "setMute"
                Dim muted = CBool(If(p("muted"), p("on")))
                SendToPeers(Str(p("peer")), "MUTE " & If(muted, "1", "0"))
                Return New JObject(New JProperty("muted", muted))
            Case "setCamera"
                Return New JObject(New JProperty("on", CBool(p("on"))))
            Case "setAudio"
                Return New JObject(New JProperty("applied", p("audio") IsNot Nothing), New JProperty("audio", p("audio")))
            Case "hangup", "hangupPeer"
                Dim peer As String = If(p("peer") Is Nothing, Nothing, Str(p("peer")))
                SyncLock _lock
                    For Each k In _links.Keys.ToList()
                        If peer Is Nothing OrElse k = peer Then _links(k).Close() : _links.Remove(k)
                    Next
                    For Each k In _listeners.Keys.ToList()
                        If peer Is Nothing OrElse k = peer Then _listeners(k).Close() : _listeners.Remove(k)
                    Next
                End SyncLock
                Return New JObject(New JProperty("hungUp", True))
        End Select
        Throw New NotSupportedException("unknown method " & method)
    End Function

#Region "Screen sharing"

    Private Function HostStart(p As JObject) As JToken
        SyncLock _lock
            If _host IsNot Nothing Then Throw New InvalidOperationException("this agent is already sharing the screen")
            _host = New PeerListener(If(p("port") Is Nothing, 0, CInt(p("port"))), "")
            _groupShare = p("groupShare") IsNot Nothing AndAlso CBool(p("groupShare"))
            _allowInput = p("allowInput") IsNot Nothing AndAlso CBool(p("allowInput"))
            AddHandler _host.Accepted, AddressOf OnViewerAccepted
            Return New JObject(New JProperty("addresses", New JArray("127.0.0.1")),
                               New JProperty("port", _host.Port), New JProperty("directPort", _host.Port),
                               New JProperty("directCandidates", _host.Candidate),
                               New JProperty("pin", _host.Pin), New JProperty("fingerprint", _host.Fingerprint),
                               New JProperty("candidates", New JArray(_host.Candidate)), New JProperty("warnings", New JArray()))
        End SyncLock
    End Function

    Private Sub OnViewerAccepted(link As PeerLink)
        SyncLock _lock
            _nextSession += 1
            link.SessionId = _nextSession
            _hostLinks.Add(link)
        End SyncLock
        AddHandler link.LineReceived, AddressOf OnHostLinkLine
        link.StartReading()
        RaiseAgentEvent("session.p2p", New JObject(New JProperty("role", "host"), New JProperty("state", "connected"),
                                                   New JProperty("peer", link.Remote), New JProperty("sameLan", True), New JProperty("elapsedMs", 0),
                                                   New JProperty("localCandidates", New JArray(link.Local)), New JProperty("peerCandidates", New JArray(link.Remote))))
        RaiseAgentEvent("session.state", New JObject(New JProperty("session", link.SessionId), New JProperty("state", "active")))
    End Sub

    Private Sub OnHostLinkLine(link As PeerLink, line As String)
        If line IsNot Nothing Then Return
        SyncLock _lock
            _hostLinks.Remove(link)
            ' A one-to-one share ends with its viewer (the client sends no host.stop then); a group share stays.
            If Not _groupShare AndAlso _host IsNot Nothing Then _host.Close() : _host = Nothing
        End SyncLock
        RaiseAgentEvent("session.state", New JObject(New JProperty("session", link.SessionId), New JProperty("state", "closed")))
        If Not _groupShare Then RaiseAgentEvent("session.ended", New JObject(New JProperty("role", "host"), New JProperty("reason", "the viewer disconnected")))
    End Sub

    ''' <summary>Answers once a viewer is linked to the share, or fails after the timeout.</summary>
    Private Function HostAddPeer(p As JObject) As JToken
        Dim started = DateTime.UtcNow
        Dim timeout = If(p("timeoutSecs") Is Nothing, 15, CInt(p("timeoutSecs")))
        Do
            SyncLock _lock
                If _host Is Nothing Then Throw New InvalidOperationException("not sharing")
                If _hostLinks.Count > 0 Then
                    Dim last = _hostLinks(_hostLinks.Count - 1)
                    Dim serving = _groupShare AndAlso _hostLinks.Count > 1
                    Return New JObject(New JProperty("alreadyServing", serving), New JProperty("groupPunch", serving),
                                       New JProperty("peer", last.Remote), New JProperty("sameLan", True),
                                       New JProperty("elapsedMs", CLng((DateTime.UtcNow - started).TotalMilliseconds)))
                End If
            End SyncLock
            If (DateTime.UtcNow - started).TotalSeconds > timeout Then Throw New TimeoutException("no viewer reached this share within " & timeout & " s")
            Thread.Sleep(100)
        Loop
    End Function

    Private Function ViewerConnect(p As JObject) As JToken
        Dim cands As New List(Of String)()
        cands.Add(Str(p("host")) & ":" & Str(p("port")))
        cands.AddRange(List(p("candidates")))
        Dim link = PeerLink.Dial(cands, Str(p("pin")), "", If(p("timeoutSecs") Is Nothing, 15, CInt(p("timeoutSecs"))))
        SyncLock _lock
            If _viewer IsNot Nothing Then _viewer.Close()
            _viewer = link
        End SyncLock
        AddHandler link.LineReceived, Sub(l, line)
                                          If line IsNot Nothing Then Return
                                          RaiseAgentEvent("session.ended", New JObject(New JProperty("role", "viewer"), New JProperty("reason", "the host ended the session")))
                                      End Sub
        link.StartReading()
        RaiseAgentEvent("viewer.candidates", New JObject(New JProperty("candidates", New JArray(link.Local)), New JProperty("warnings", New JArray())))
        RaiseAgentEvent("session.p2p", New JObject(New JProperty("role", "viewer"), New JProperty("state", "connected"),
                                                   New JProperty("peer", link.Remote), New JProperty("sameLan", True),
                                                   New JProperty("elapsedMs", CLng((DateTime.UtcNow - link.Started).TotalMilliseconds))))
        Return New JObject(New JProperty("connected", True), New JProperty("peer", link.Remote), New JProperty("viewOnly", p("viewOnly")))
    End Function

#End Region

#Region "Calls"

    Private Function PeerParams(peer As String) As JObject
        Dim o As New JObject()
        If Not String.IsNullOrEmpty(peer) Then o("peer") = peer
        Return o
    End Function

    Private Function CallListen(peer As String) As JToken
        Dim l As New PeerListener(0, peer)
        SyncLock _lock
            If _listeners.ContainsKey(peer) Then _listeners(peer).Close()
            _listeners(peer) = l
        End SyncLock
        AddHandler l.Accepted, AddressOf OnCallLinked
        Dim ev = PeerParams(peer)
        ev("pin") = l.Pin
        ev("candidates") = New JArray(l.Candidate)
        ' Gathering ends after the reply on the real agent, once the caller holds its call.
        ThreadPool.QueueUserWorkItem(Sub()
                                         Thread.Sleep(300)
                                         RaiseAgentEvent(_prefix & ".candidates", ev)
                                     End Sub)
        Return New JObject(New JProperty("pin", l.Pin), New JProperty("fingerprint", l.Fingerprint), New JProperty("candidates", New JArray(l.Candidate)))
    End Function

    Private Sub DialCall(peer As String, pin As String, cands As List(Of String), timeoutSecs As Integer)
        Try
            Dim link = PeerLink.Dial(cands, pin, peer, timeoutSecs)
            ' The dialing side's own candidates (the answer of a call) are gathered once its link stands.
            Dim ev = PeerParams(peer)
            ev("candidates") = New JArray(link.Local)
            RaiseAgentEvent(_prefix & ".candidates", ev)
            OnCallLinked(link)
        Catch ex As Exception
            Dim ev = PeerParams(peer)
            ev("reason") = ex.Message
            RaiseAgentEvent(_prefix & ".ended", ev)
        End Try
    End Sub

    Private Sub OnCallLinked(link As PeerLink)
        SyncLock _lock
            If _links.ContainsKey(link.Peer) Then _links(link.Peer).Close()
            _links(link.Peer) = link
        End SyncLock
        AddHandler link.LineReceived, AddressOf OnCallLine
        link.StartReading()
        Dim ev = PeerParams(link.Peer)
        ev("remote") = link.Remote
        RaiseAgentEvent(_prefix & ".connected", ev)
    End Sub

    Private Sub OnCallLine(link As PeerLink, line As String)
        Dim ev = PeerParams(link.Peer)
        If line Is Nothing Then
            SyncLock _lock
                If _links.ContainsKey(link.Peer) AndAlso _links(link.Peer) Is link Then _links.Remove(link.Peer)
            End SyncLock
            ev("reason") = "the peer hung up"
            RaiseAgentEvent(_prefix & ".ended", ev)
            ' a vcall process carries one call: it ends with it
            If _prefix = "vcall" Then Environment.Exit(0)
        ElseIf line.StartsWith("MUTE ") Then
            ev("muted") = line.EndsWith("1")
            RaiseAgentEvent(_prefix & ".muted", ev)
        End If
    End Sub

    Private Sub SendToPeers(peer As String, line As String)
        SyncLock _lock
            For Each pair In _links
                If String.IsNullOrEmpty(peer) OrElse pair.Key = peer Then pair.Value.Send(line)
            Next
        End SyncLock
    End Sub

    ''' <summary>vcall: listen, or dial the caller's candidates with its pin, as the arguments say.</summary>
    Private Sub StartVideoCall()
        Dim l As New PeerListener(0, "")
        SyncLock _lock
            _listeners("") = l
        End SyncLock
        AddHandler l.Accepted, AddressOf OnCallLinked
        Dim mode = If(_options.ContainsKey("mode"), _options("mode"), "listen")
        Dim pin = If(mode = "connect" AndAlso _options.ContainsKey("pin"), _options("pin"), l.Pin)
        ' Gathering takes a moment on the real agent; the client hooks its handler meanwhile.
        Thread.Sleep(300)
        RaiseAgentEvent("vcall.candidates", New JObject(New JProperty("pin", pin), New JProperty("candidates", New JArray(l.Candidate))))
        If mode = "connect" Then
            Dim cands = List(If(_options.ContainsKey("peer-candidates"), New JValue(_options("peer-candidates")), Nothing))
            ' The real agent punches toward the caller once its own candidates are out; the client takes the call in meanwhile.
            ThreadPool.QueueUserWorkItem(Sub()
                                             Thread.Sleep(1000)
                                             DialCall("", pin, cands, 25)
                                         End Sub)
        End If
    End Sub

#End Region

End Module
