Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' PEER-TO-PEER GROUP voice room: a full mesh of direct audio calls
''' between clients, with signaling through the host exactly like a
''' one-to-one call.
''' For that the client process drives the calls of this member through a
''' dedicated <c>RdAgentClient</c> and remains the pure lifecycle of the room;
''' the per-call helpers (text and candidate lists) are <c>RdProVoice</c>'s.
''' </summary>
Public NotInheritable Class RdProVoiceRoom
    ''' <summary>
    ''' Sent as timeoutSecs with every dial and every added candidate batch, so each punching
    ''' attempt of the room gets the same bound.
    ''' </summary>
    Private Const PunchTimeoutSecs As Integer = 25

    ' One room session: the (for the moment, single) dedicated agent that
    ' drives the calls of this member toward the others; it is created on
    ' demand at the first contact and lives while the member is inside the room.
    Private _agent As RdAgentClient
    ''' <summary>
    ''' Guards _agent and _closed; every reader copies _agent under it and then works on the
    ''' copy outside the lock.
    ''' </summary>
    Private ReadOnly _lock As New Object
    ''' <summary>
    ''' Set once by Close and never reset, so a closed room cannot start a new agent.
    ''' </summary>
    Private _closed As Boolean

    ''' <summary>
    ''' Shared across all rooms: one handler receives the events of every room and tells them
    ''' apart by sender.
    ''' </summary>
    Public Shared Event RoomEvent(sender As RdProVoiceRoom, name As String, peer As String, params As JObject)

    Public ReadOnly Property Key As String
    Public Property Tag As Object

    Public Sub New(key As String)
        Me.Key = key
    End Sub

    ''' <summary>Returns (or creates) the dedicated, active agent of the room session.</summary>
    Private Function Agent() As RdAgentClient
        SyncLock _lock
            If _closed Then Throw New InvalidOperationException("the room voice session is closed")
            ' A dead agent is unhooked, disposed and replaced on the next use. The new one gets
            ' its own event handler and a new audio tracking entry.
            If (_agent Is Nothing) OrElse (Not _agent.IsAlive()) Then
                If _agent IsNot Nothing Then
                    Try
                        RemoveHandler _agent.CallEvent, AddressOf OnCallEvent
                        _agent.Dispose()
                    Catch ex As Exception
                    End Try
                End If
                _agent = RdAgentClient.StartDedicated()
                AddHandler _agent.CallEvent, AddressOf OnCallEvent
                ' Registered under Me, which is the key Close passes to Untrack.
                RdProAudio.Track(AddressOf ApplyAudio, Me)
            End If
            Return _agent
        End SyncLock
    End Function

    ' -------------------------------------------------------------------------
    ' Entry events. They return the material of the LOCAL member toward the
    ' mentioned peer.
    ' -------------------------------------------------------------------------

    ''' <summary>
    ''' Begin waiting for a call FROM <paramref name="peer"/> (a member joined
    ''' to the room). Returns (pin, candidates, fingerprint) to send them to
    ''' the peer, exactly like a one-to-one call; Nothing on failure.
    ''' </summary>
    Public Function Listen(peer As String) As String()
        Try
            Dim p As New JObject()
            p("peer") = peer
            ' The audio settings are part of the request.
            RdProAudio.AddTo(p)
            ' After Close, Agent() throws, and the catch below turns that into Nothing.
            Dim r As JObject = TryCast(Agent().Invoke("call.listen", p), JObject)
            If r Is Nothing Then Return Nothing
            Dim pin As String = RdProVoice.Text(r("pin"))
            Dim cand As String = RdProVoice.JoinList(TryCast(r("candidates"), JArray))
            ' Without a pin or at least one candidate the offer is useless, so Nothing is
            ' returned. An empty fingerprint is still passed on.
            If String.IsNullOrEmpty(pin) OrElse String.IsNullOrEmpty(cand) Then Return Nothing
            RdProLog.Write("VOICE P2P room " & Key & " offering to " & peer & " cand=[" & cand & "]")
            ' The order is fixed: pin, candidates, fingerprint.
            Return New String() {pin, cand, RdProVoice.Text(r("fingerprint"))}
        Catch ex As Exception
            RdProLog.Write("VOICE P2P room listen " & peer, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Dial toward <paramref name="peer"/> (a member joined to the room) with
    ''' the candidates obtained from the mentioned peer. Returns True if the
    ''' command was accepted by the agent.
    ''' </summary>
    Public Function Connect(peer As String, pin As String, candidates As String, Optional clientName As String = Nothing) As Boolean
        Try
            Dim p As New JObject()
            p("peer") = peer
            p("pin") = pin
            If Not String.IsNullOrEmpty(clientName) Then p("clientName") = clientName
            ' The punching effort begins with the dial.
            p("candidates") = SplitList(candidates)
            p("timeoutSecs") = PunchTimeoutSecs
            ' The audio settings from the beginning, like the listener.
            RdProAudio.AddTo(p)
            ' The reply is ignored, so True means only that the call did not throw.
            Agent().Invoke("call.connect", p)
            RdProLog.Write("VOICE P2P room " & Key & " dialing " & peer & " toward [" & candidates & "]")
            Return True
        Catch ex As Exception
            RdProLog.Write("VOICE P2P room connect " & peer, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Completes the punching of a pending call of the room toward
    ''' <paramref name="peer"/> with the additional candidates obtained from
    ''' that peer. Returns True if the command was accepted by the agent.
    ''' </summary>
    Public Function AddPeerCandidates(peer As String, candidates As String) As Boolean
        Try
            Dim p As New JObject()
            p("peer") = peer
            p("candidates") = SplitList(candidates)
            p("timeoutSecs") = PunchTimeoutSecs
            Agent().Invoke("call.addPeerCandidates", p)
            RdProLog.Write("VOICE P2P room " & Key & " punching to " & peer)
            Return True
        Catch ex As Exception
            RdProLog.Write("VOICE P2P room addPeerCandidates " & peer, ex)
            Return False
        End Try
    End Function

    ' -------------------------------------------------------------------------
    ' Leaving / closing
    ' -------------------------------------------------------------------------

    ''' <summary>Ends only the call toward <paramref name="peer"/> (a member who leaves or a failed attempt).</summary>
    Public Sub HangUpPeer(peer As String)
        Try
            ' To end calls I only need an agent that exists: I do not
            ' warm up one just to conclude.
            Dim a As RdAgentClient
            SyncLock _lock
                a = _agent
            End SyncLock
            ' Does not go through Agent(), so before the first contact or after Close this is
            ' a silent no-op. It neither starts a process nor throws.
            If (a Is Nothing) OrElse (Not a.IsAlive()) Then Return
            Dim p As New JObject()
            p("peer") = peer
            a.Invoke("call.hangup", p, 4000)
        Catch ex As Exception
            RdProLog.Write("VOICE P2P room hangup " & peer, ex)
        End Try
    End Sub

    ''' <summary>Mutes (or unmutes) the local input toward all members of the room.</summary>
    Public Sub SetMuted(muted As Boolean)
        ' Runs off the caller's thread and returns at once. If no live agent exists yet, the
        ' request is dropped, not remembered.
        Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    Dim a As RdAgentClient
                    SyncLock _lock
                        a = _agent
                    End SyncLock
                    If (a Is Nothing) OrElse (Not a.IsAlive()) Then Return
                    Dim p As New JObject()
                    p("muted") = muted
                    a.Invoke("call.mute", p, 5000)
                Catch ex As Exception
                    RdProLog.Write("VOICE P2P room mute", ex)
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' (Re)applies the audio settings to the dedicated agent of the room,
    ''' if it exists (tracking callback; otherwise no-op).
    ''' </summary>
    Public Sub ApplyAudio()
        Dim a As RdAgentClient
        SyncLock _lock
            a = _agent
        End SyncLock
        If (a IsNot Nothing) AndAlso a.IsAlive() Then RdProAudio.Send(a, "room " & Key)
    End Sub

    ''' <summary>Closes every call of the room and the voice session.</summary>
    Public Sub Close()
        Dim a As RdAgentClient
        SyncLock _lock
            ' Close is idempotent; only the first call releases the agent.
            If _closed Then Return
            _closed = True
            a = _agent
            ' From here on, HangUpPeer, SetMuted and ApplyAudio see Nothing, and Agent()
            ' throws.
            _agent = Nothing
        End SyncLock
        RdProAudio.Untrack(Me)
        RdProLog.Write("VOICE P2P room " & Key & " closed")
        If a IsNot Nothing Then
            ' Empty params hang up every call of the agent. Each step has its own Try, so
            ' Dispose still runs when the hangup fails.
            Threading.ThreadPool.QueueUserWorkItem(
                Sub()
                    Try
                        If a.IsAlive() Then a.Invoke("call.hangup", New JObject(), 6000)
                    Catch ex As Exception
                    End Try
                    Try
                        ' Events raised during the hangup above still reach RoomEvent; the
                        ' handler is detached only afterwards.
                        RemoveHandler a.CallEvent, AddressOf OnCallEvent
                        a.Dispose()
                    Catch ex As Exception
                    End Try
                End Sub)
        End If
    End Sub

    Private Sub OnCallEvent(name As String, params As JObject)
        Try
            ' A handler that throws is logged here instead of propagating back into the agent.
            RaiseEvent RoomEvent(Me, name, RdProVoice.Text(params("peer")), params)
        Catch ex As Exception
            RdProLog.Write("VOICE P2P room event " & name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Trims items and skips blanks. For example, " a, ,b " gives ["a","b"], and Nothing or ""
    ''' gives an empty array.
    ''' </summary>
    Private Shared Function SplitList(joined As String) As JArray
        Dim list As New JArray()
        If Not String.IsNullOrEmpty(joined) Then
            For Each item As String In joined.Split(New Char() {","c})
                If item.Trim().Length > 0 Then list.Add(CType(item.Trim(), JToken))
            Next
        End If
        Return list
    End Function

End Class
