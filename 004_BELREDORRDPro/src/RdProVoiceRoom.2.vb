' Each room runs its own dedicated agent process, started lazily by Agent() on the first call that
' needs it: Listen, Connect or AddPeerCandidates. HangUpPeer, SetMuted and ApplyAudio only use an
' agent that already exists and is alive, and never start one. _agent and _closed are shared
' across threads and guarded by _lock. Close latches _closed, so any later Agent() call throws.
' Every live agent's call events are passed on through the shared RoomEvent, and the room
' registers with RdProAudio so audio-setting changes reach it.
Imports System.Threading
Imports Newtonsoft.Json.Linq

Public NotInheritable Class RdProVoiceRoom

    ''' <summary>
    ''' Sent as timeoutSecs by both Connect and AddPeerCandidates, so the dialing side and the
    ''' receiving side punch over the same window.
    ''' </summary>
    Private Const PunchTimeoutSecs As Integer = 25

    ''' <summary>
    ''' Shared, so a single subscriber hears every room; sender tells rooms apart, and peer is read
    ''' from params("peer").
    ''' </summary>
    Public Shared Event RoomEvent(ByVal sender As RdProVoiceRoom, ByVal name As String, ByVal peer As String, ByVal params As JObject)

    Private _agent As RdAgentClient
    Private ReadOnly _lock As New Object()
    ''' <summary>
    ''' Set only by Close and never cleared, so a closed room cannot restart its agent.
    ''' </summary>
    Private _closed As Boolean
    Private _Key As String
    Private _Tag As Object

    ''' <summary>이 음성 방의 키.</summary>
    Public ReadOnly Property Key As String
        Get
            Return Me._Key
        End Get
    End Property

    Public Property Tag As Object
        Get
            Return Me._Tag
        End Get
        Set(ByVal value As Object)
            Me._Tag = value
        End Set
    End Property

    Public Sub New(ByVal key As String)
        Me._Key = key
    End Sub

    '! 이 방의 전용 에이전트를 필요 시 기동/교체하고 호출 이벤트 훅을 건다.
    Private Function Agent() As RdAgentClient
        ' The check-and-replace runs under the lock so that two concurrent callers cannot both
        ' start a dedicated agent.
        SyncLock Me._lock
            If Me._closed Then Throw New InvalidOperationException("the room voice session is closed")
            ' A dead agent loses its handler before disposal, so it no longer raises into this
            ' room; Dispose errors are swallowed so replacement still happens.
            If (Me._agent Is Nothing) OrElse (Not Me._agent.IsAlive()) Then
                If Me._agent IsNot Nothing Then
                    RemoveHandler Me._agent.CallEvent, AddressOf Me.OnCallEvent
                    Try
                        Me._agent.Dispose()
                    Catch ex As Exception
                    End Try
                End If
                Me._agent = RdAgentClient.StartDedicated()
                AddHandler Me._agent.CallEvent, AddressOf Me.OnCallEvent
                '! 오디오 설정 적용 대상으로 이 방을 등록한다.
                RdProAudio.Track(AddressOf Me.ApplyAudio, Me)
            End If
            Return Me._agent
        End SyncLock
    End Function

    '! 발신: 피어에게 수신 대기(call.listen). 응답은 {pin, candidates, fingerprint} 배열로 돌려준다.
    Public Function Listen(ByVal peer As String) As String()
        Try
            Dim params As New JObject()
            params.Item("peer") = CType(peer, JToken)
            RdProAudio.AddTo(params)
            ' If the room is closed, Agent() throws; the Catch below logs it and returns Nothing,
            ' the same result as a failed call.
            Dim result As JObject = TryCast(Me.Agent().Invoke("call.listen", params), JObject)
            If result Is Nothing Then Return Nothing
            Dim pin As String = RdProVoice.Text(result.Item("pin"))
            Dim candidates As String = RdProVoice.JoinList(TryCast(result.Item("candidates"), JArray))
            ' An offer with no pin or no candidates is unusable, so it returns Nothing; an empty
            ' fingerprint is still accepted.
            If String.IsNullOrEmpty(pin) OrElse String.IsNullOrEmpty(candidates) Then Return Nothing
            RdProLog.Write("VOICE P2P room " & Me.Key & " offering to " & peer & " cand=[" & candidates & "]")
            Return New String() {pin, candidates, RdProVoice.Text(result.Item("fingerprint"))}
        Catch ex As Exception
            RdProLog.Write("VOICE P2P room listen " & peer, ex)
            Return Nothing
        End Try
    End Function

    '! 발신: 피어의 자격으로 펀칭 시작(call.connect).
    Public Function Connect(ByVal peer As String, ByVal pin As String, ByVal candidates As String, Optional ByVal clientName As String = Nothing) As Boolean
        Try
            Dim params As New JObject()
            params.Item("peer") = CType(peer, JToken)
            params.Item("pin") = CType(pin, JToken)
            If Not String.IsNullOrEmpty(clientName) Then params.Item("clientName") = CType(clientName, JToken)
            ' The joined candidate string is sent as a JSON array; see SplitList for how it is
            ' parsed.
            params.Item("candidates") = SplitList(candidates)
            params.Item("timeoutSecs") = PunchTimeoutSecs
            RdProAudio.AddTo(params)
            ' The response is ignored, so True means only that the invoke did not throw.
            Me.Agent().Invoke("call.connect", params)
            RdProLog.Write("VOICE P2P room " & Me.Key & " dialing " & peer & " toward [" & candidates & "]")
            Return True
        Catch ex As Exception
            RdProLog.Write("VOICE P2P room connect " & peer, ex)
            Return False
        End Try
    End Function

    '! 수신: 이 피어의 후보 주소로 펀칭(call.addPeerCandidates).
    Public Function AddPeerCandidates(ByVal peer As String, ByVal candidates As String) As Boolean
        Try
            Dim params As New JObject()
            params.Item("peer") = CType(peer, JToken)
            params.Item("candidates") = SplitList(candidates)
            params.Item("timeoutSecs") = PunchTimeoutSecs
            Me.Agent().Invoke("call.addPeerCandidates", params)
            RdProLog.Write("VOICE P2P room " & Me.Key & " punching to " & peer)
            Return True
        Catch ex As Exception
            RdProLog.Write("VOICE P2P room addPeerCandidates " & peer, ex)
            Return False
        End Try
    End Function

    '! 이 피어 경로를 끊는다(call.hangup). 에이전트가 없으면 새로 기동하지 않는다.
    Public Sub HangUpPeer(ByVal peer As String)
        Try
            Dim client As RdAgentClient
            ' The reference is copied under the lock and used outside it, so a slow hangup does
            ' not block Agent() or Close.
            SyncLock Me._lock : client = Me._agent : End SyncLock
            If (client Is Nothing) OrElse (Not client.IsAlive()) Then Return
            Dim params As New JObject()
            params.Item("peer") = CType(peer, JToken)
            ' Hangup is limited to 4 seconds; any failure is only logged.
            client.Invoke("call.hangup", params, 4000)
        Catch ex As Exception
            RdProLog.Write("VOICE P2P room hangup " & peer, ex)
        End Try
    End Sub

    '! 이 방의 마이크 음소거를 방 전용 에이전트에 비동기로 적용한다(call.mute).
    '! 에이전트가 실행 중이 아니면 아무 것도 하지 않는다.
    Public Sub SetMuted(ByVal muted As Boolean)
        ' Queued so the caller is not blocked; queued work items can run in any order, so two
        ' quick toggles may reach the agent out of order.
        ThreadPool.QueueUserWorkItem(Sub(s As Object)
                                          Try
                                              Dim client As RdAgentClient
                                              SyncLock Me._lock : client = Me._agent : End SyncLock
                                              If (client Is Nothing) OrElse (Not client.IsAlive()) Then Return
                                              Dim params As New JObject()
                                              params.Item("muted") = CType(muted, JToken)
                                              client.Invoke("call.mute", params, 5000)
                                          Catch ex As Exception
                                              RdProLog.Write("VOICE P2P room mute", ex)
                                          End Try
                                      End Sub)
    End Sub

    '! 현재 오디오 설정을 방 전용 에이전트에 전송·적용한다.
    '! 에이전트가 실행 중일 때만 전송하며, 여기서는 새로 가동하지 않는다.
    Public Sub ApplyAudio()
        Dim client As RdAgentClient
        SyncLock Me._lock : client = Me._agent : End SyncLock
        ' RdProAudio.ApplyToRunningCalls calls this on a pool thread; Send skips the call when
        ' there are no settings and waits up to 15 seconds.
        If (client IsNot Nothing) AndAlso client.IsAlive() Then RdProAudio.Send(client, "room " & Me.Key)
    End Sub

    '! 사용 끝: 이 방의 피어에 끊을 것을 요청하고 방 전용 에이전트를 종료한다. 멱등 연산.
    Public Sub Close()
        Dim client As RdAgentClient
        SyncLock Me._lock
            If Me._closed Then Return
            Me._closed = True
            client = Me._agent
            ' Once _agent is Nothing, HangUpPeer, SetMuted and ApplyAudio skip the room, and
            ' _closed keeps Agent() from starting a new one.
            Me._agent = Nothing
        End SyncLock
        '! 오디오 설정 적용 대상에서 이 방을 해제한다. 에이전트가 없어질 예정이다.
        RdProAudio.Untrack(Me)
        RdProLog.Write("VOICE P2P room " & Me.Key & " closed")
        If client IsNot Nothing Then
            ThreadPool.QueueUserWorkItem(Sub(s As Object)
                                             Try
                                                 ' A hangup with no peer field is sent only if the
                                                 ' agent is still alive; its failure is ignored so
                                                 ' that disposal below still runs.
                                                 If client.IsAlive() Then client.Invoke("call.hangup", New JObject(), 6000)
                                             Catch ex As Exception
                                             End Try
                                             Try
                                                 RemoveHandler client.CallEvent, AddressOf Me.OnCallEvent
                                                 client.Dispose()
                                             Catch ex As Exception
                                             End Try
                                         End Sub)
        End If
    End Sub

    '! 에이전트 이벤트를 RoomEvent 로 전달한다.
    Private Sub OnCallEvent(ByVal name As String, ByVal params As JObject)
        Try
            ' If params is Nothing or a RoomEvent handler throws, the exception is logged here and
            ' does not reach the agent's event-raising code.
            RaiseEvent RoomEvent(Me, name, RdProVoice.Text(params.Item("peer")), params)
        Catch ex As Exception
            RdProLog.Write("VOICE P2P room event " & name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Splits on commas, trims each item and drops blanks: " a:1, ,b:2," gives ["a:1","b:2"].
    ''' Nothing or "" gives an empty array.
    ''' </summary>
    Private Shared Function SplitList(ByVal joined As String) As JArray
        Dim array As New JArray()
        If Not String.IsNullOrEmpty(joined) Then
            For Each item As String In joined.Split(","c)
                If item.Trim().Length > 0 Then array.Add(CType(item.Trim(), JToken))
            Next
        End If
        Return array
    End Function

End Class
