' Runs the local member's side of a group video room. One agent client process, started with a
' "vcallroom" argument line built from the options, carries every per-peer video leg. Listen,
' Connect and AddPeerCandidates send JSON commands to that agent, which is started on first use
' and replaced if it has died. The agent's events update the set of connected peers under the same
' lock as the agent field, then go out through a shared event. Close marks the room closed and
' hands the hangup and disposal to the thread pool.
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>Options of a P2P GROUP video room.</summary>
Public NotInheritable Class RdProVideoRoomOptions
    ''' <summary>Which camera to show (catalog index; 0 = the first).</summary>
    Public Property CameraIndex As Integer = 0
    ''' <summary>
    ''' These four values go onto the agent's command line unchanged through ArgsFor, and nothing
    ''' here checks their range.
    ''' </summary>
    Public Property Width As Integer = 640
    Public Property Height As Integer = 480
    Public Property Fps As Integer = 30
    ''' <summary>Bitrate per emission (kbit/s).</summary>
    Public Property Kbps As Integer = 1500
    ''' <summary>
    ''' An empty Title or DisplayName leaves its flag out of the argument line entirely.
    ''' </summary>
    Public Property Title As String = String.Empty
    Public Property DisplayName As String = String.Empty
End Class

''' <summary>
''' P2P GROUP video room through multiple P2P video calls (client-side).
''' THE VERY SAME model as <see cref="RdProVoiceRoom"/> (the room driving
''' each directed call through a dedicated agent in vcallroom mode, with
''' the signaling through the host) but for VIDEO calls.
''' </summary>
Public NotInheritable Class RdProVideoRoom
    ''' <summary>The hard cap of members of a room.</summary>
    Public Const MaxMembers As Integer = 9

    ''' <summary>The accept pre-filter of the P2P room: False while the room is full.</summary>
    Public Shared Function AdmitsNewMember(currentMembers As Integer) As Boolean
        ' With 8 members this returns True and with 9 it returns False, so a room never admits a
        ' tenth member.
        Return currentMembers < MaxMembers
    End Function

    ''' <summary>One room session: the dedicated agent (client subprocess in vcallroom mode).</summary>
    Private _agent As RdAgentClient
    Private ReadOnly _lock As New Object
    Private _closed As Boolean
    Private ReadOnly _opt As RdProVideoRoomOptions

    ''' <summary>FEATURE GATE (GROUP video): off by default.</summary>
    Private Shared _resolved As Boolean
    Private Shared _enabled As Boolean
    Public Shared ReadOnly Property Enabled As Boolean
        Get
            ' The setting is parsed only on the first read and then cached, so later changes to
            ' AppSettings are not seen.
            If Not _resolved Then
                Try
                    ' A missing key becomes an empty string. After Trim and ToLower, " Yes "
                    ' enables the feature, while any other value such as "on" leaves it off.
                    Dim v As String = If(Configuration.ConfigurationManager.AppSettings("RDProGroupVideoEnabled"), "").Trim().ToLower()
                    _enabled = v.Equals("true") OrElse v.Equals("1") OrElse v.Equals("yes")
                Catch ex As Exception
                    ' Any failure while reading the configuration leaves the feature off.
                    _enabled = False
                End Try
                _resolved = True
                RdProLog.Write("RDPro P2P GROUP video enabled = " & _enabled.ToString)
            End If
            Return _enabled
        End Get
    End Property

    ''' <summary>
    ''' Shared, so one subscription receives events from every room, and sender tells the rooms
    ''' apart.
    ''' </summary>
    Public Shared Event RoomEvent(sender As RdProVideoRoom, name As String, peer As String, params As JObject)

    Public ReadOnly Property Key As String
    Public Property Tag As Object

    Public Sub New(key As String, opt As RdProVideoRoomOptions)
        Me.Key = key
        ' Nothing is replaced with default options, so ArgsFor never receives Nothing.
        _opt = If(opt, New RdProVideoRoomOptions())
    End Sub

    ''' <summary>Returns (or creates) the dedicated, active agent of the room session.</summary>
    Private Function Agent() As RdAgentClient
        SyncLock _lock
            ' After Close this throws. Listen, Connect and AddPeerCandidates catch it and report
            ' failure as Nothing or False.
            If _closed Then Throw New InvalidOperationException("the room video session is closed")
            If (_agent Is Nothing) OrElse (Not _agent.IsAlive()) Then
                ' The dead agent is unhooked before it is disposed so its late events no longer
                ' reach this room. Errors are swallowed so that the replacement still starts.
                If _agent IsNot Nothing Then
                    Try
                        RemoveHandler _agent.CallEvent, AddressOf OnCallEvent
                        _agent.Dispose()
                    Catch ex As Exception
                    End Try
                End If
                ' A replacement agent gets the same options, so camera settings are fixed for the
                ' whole life of the room.
                _agent = RdAgentClient.StartDedicated(ArgsFor(_opt))
                AddHandler _agent.CallEvent, AddressOf OnCallEvent
            End If
            Return _agent
        End SyncLock
    End Function

    ''' <summary>
    ''' With default options the result is "vcallroom --camera 0 --width 640 --height 480 --fps 30
    ''' --kbps 1500".
    ''' </summary>
    Private Shared Function ArgsFor(opt As RdProVideoRoomOptions) As String
        Dim sb As New StringBuilder()
        sb.Append("vcallroom")
        sb.Append(" --camera ").Append(opt.CameraIndex)
        sb.Append(" --width ").Append(opt.Width)
        sb.Append(" --height ").Append(opt.Height)
        sb.Append(" --fps ").Append(opt.Fps)
        sb.Append(" --kbps ").Append(opt.Kbps)
        ' Only the free-text options pass through RdProVideo.Quote; the integers are appended as
        ' they are.
        If Not String.IsNullOrEmpty(opt.Title) Then sb.Append(" --title ").Append(RdProVideo.Quote(opt.Title))
        If Not String.IsNullOrEmpty(opt.DisplayName) Then sb.Append(" --name ").Append(RdProVideo.Quote(opt.DisplayName))
        Return sb.ToString()
    End Function

    ' -------------------------------------------------------------------------
    ' Entry events; they return the material of the local member toward the
    ' mentioned peer.
    ' -------------------------------------------------------------------------

    Public Function Listen(peer As String) As String()
        ' Returns {pin, candidates, fingerprint} to relay to the peer. It returns Nothing if the
        ' reply is not a JSON object, if the pin or candidate list is empty, or on any exception.
        ' An empty fingerprint does not cause failure.
        Try
            Dim p As New JObject()
            p("peer") = peer
            ' On first contact this call starts the agent process.
            Dim r As JObject = TryCast(Agent().Invoke("vcallroom.listen", p), JObject)
            If r Is Nothing Then Return Nothing
            Dim pin As String = RdProVoice.Text(r("pin"))
            ' The candidate array is flattened into one string so it can travel through the host.
            Dim cand As String = RdProVoice.JoinList(TryCast(r("candidates"), JArray))
            If String.IsNullOrEmpty(pin) OrElse String.IsNullOrEmpty(cand) Then Return Nothing
            RdProLog.Write("VIDEO P2P room " & Key & " offering to " & peer & " cand=[" & cand & "]")
            Return New String() {pin, cand, RdProVoice.Text(r("fingerprint"))}
        Catch ex As Exception
            RdProLog.Write("VIDEO P2P room listen " & peer, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True only means the agent accepted the command without throwing; the reply is ignored. The
    ''' leg's success arrives later as a "vcallroom.connected" event. Unlike the voice room,
    ''' candidates are passed as the joined string, with no punch timeout.
    ''' </summary>
    Public Function Connect(peer As String, pin As String, candidates As String, Optional clientName As String = Nothing) As Boolean
        Try
            Dim p As New JObject()
            p("peer") = peer
            p("pin") = pin
            ' The clientName key is left out of the request when the name is empty.
            If Not String.IsNullOrEmpty(clientName) Then p("clientName") = clientName
            p("candidates") = candidates
            Agent().Invoke("vcallroom.connect", p)
            RdProLog.Write("VIDEO P2P room " & Key & " dialing " & peer & " toward [" & candidates & "]")
            Return True
        Catch ex As Exception
            RdProLog.Write("VIDEO P2P room connect " & peer, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same contract as Connect: True means the agent accepted the extra candidates, not that the
    ''' leg connected.
    ''' </summary>
    Public Function AddPeerCandidates(peer As String, candidates As String) As Boolean
        Try
            Dim p As New JObject()
            p("peer") = peer
            p("candidates") = candidates
            Agent().Invoke("vcallroom.addPeerCandidates", p)
            RdProLog.Write("VIDEO P2P room " & Key & " punching to " & peer)
            Return True
        Catch ex As Exception
            RdProLog.Write("VIDEO P2P room addPeerCandidates " & peer, ex)
            Return False
        End Try
    End Function

    ' -------------------------------------------------------------------------
    ' Leaving / closing
    ' -------------------------------------------------------------------------

    Public Sub HangUpPeer(peer As String)
        ' Reads a snapshot of the agent instead of calling Agent(), so it never starts a process
        ' just to hang up and never throws after Close, which clears the field.
        Try
            Dim a As RdAgentClient
            SyncLock _lock
                a = _agent
            End SyncLock
            If (a Is Nothing) OrElse (Not a.IsAlive()) Then Return
            Dim p As New JObject()
            p("peer") = peer
            ' Invoked outside the lock so that a slow agent does not block other room calls.
            a.Invoke("vcallroom.hangupPeer", p, 4000)
        Catch ex As Exception
            RdProLog.Write("VIDEO P2P room hangup " & peer, ex)
        End Try
    End Sub

    ''' <summary>Mutes (or unmutes) the outgoing camera of the local member.</summary>
    Public Sub SetMuted(muted As Boolean)
        ' Queued to the thread pool so the caller never waits on the agent. The order in which
        ' queued items run is not guaranteed.
        Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    Dim a As RdAgentClient
                    SyncLock _lock
                        a = _agent
                    End SyncLock
                    If (a Is Nothing) OrElse (Not a.IsAlive()) Then Return
                    Dim p As New JObject()
                    ' The agent receives the mute flag under the key "on".
                    p("on") = muted
                    a.Invoke("vcallroom.setMute", p, 5000)
                Catch ex As Exception
                    RdProLog.Write("VIDEO P2P room mute", ex)
                End Try
            End Sub)
    End Sub

    Public Sub Close()
        Dim a As RdAgentClient
        SyncLock _lock
            ' A second Close returns here. Setting _closed and clearing _agent together means
            ' Agent() will throw instead of starting a new process.
            If _closed Then Return
            _closed = True
            a = _agent
            _agent = Nothing
        End SyncLock
        RdProLog.Write("VIDEO P2P room " & Key & " closed")
        If a IsNot Nothing Then
            ' Close returns at once. The hangup is sent before disposal so the agent can end its
            ' legs first.
            Threading.ThreadPool.QueueUserWorkItem(
                Sub()
                    Try
                        ' Hangup errors are ignored, and disposal is attempted in its own Try so
                        ' it still runs.
                        If a.IsAlive() Then a.Invoke("vcallroom.hangup", New JObject(), 6000)
                    Catch ex As Exception
                    End Try
                    Try
                        RemoveHandler a.CallEvent, AddressOf OnCallEvent
                        a.Dispose()
                    Catch ex As Exception
                    End Try
                End Sub)
        End If
    End Sub

    ''' <summary>Peers whose video leg is connected, from the agent's connected/ended events.</summary>
    Private ReadOnly _connectedPeers As New HashSet(Of String)()

    ''' <summary>Whether any member's leg of the room is connected.</summary>
    Public Function HasPeer() As Boolean
        SyncLock _lock
            Return _connectedPeers.Count > 0
        End SyncLock
    End Function

    Private Sub OnCallEvent(name As String, params As JObject)
        Dim peer As String = RdProVoice.Text(params("peer"))
        SyncLock _lock
            ' A repeated "connected" for the same peer changes nothing, because the HashSet
            ' ignores duplicates.
            If name = "vcallroom.connected" AndAlso peer.Length > 0 Then _connectedPeers.Add(peer)
            If name = "vcallroom.ended" Then
                ' An "ended" event without a peer clears every connected peer.
                If peer.Length > 0 Then _connectedPeers.Remove(peer) Else _connectedPeers.Clear()
            End If
        End SyncLock
        ' Raised outside the lock, so handlers can call back into the room, for example HasPeer,
        ' without deadlock. Handler exceptions are logged rather than passed back to the agent.
        Try
            RaiseEvent RoomEvent(Me, name, RdProVoice.Text(params("peer")), params)
        Catch ex As Exception
            RdProLog.Write("VIDEO P2P room event " & name, ex)
        End Try
    End Sub

End Class
