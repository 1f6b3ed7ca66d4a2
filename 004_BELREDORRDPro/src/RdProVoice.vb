Imports System.Configuration
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' The plugin end of a direct audio connection for an intercom call,
''' carried by a dedicated remote-agent in place of TeamTalk's own
''' channel for the life of the call.
'''
''' The caller has the agent listen and offer a pin and candidates; the
''' callee has its agent connect toward them; the caller then punches
''' toward the candidates the callee hands back. Call events the agent
''' reports are passed on through VoiceEvent.
''' </summary>
Public NotInheritable Class RdProVoice

    Const SettingKey As String = "RDProVoiceEnabled"

    ' How long either end gives the punch.
    Const PunchTimeoutSecs As Integer = 25

    Private Shared _resolved As Boolean
    Private Shared _enabled As Boolean

    ''' <summary>
    ''' Guards _ended, the _agent swap and EndReason across UI calls, threadpool work and agent
    ''' events.
    ''' </summary>
    Private ReadOnly _lock As New Object
    Private _agent As RdAgentClient
    Private _ended As Boolean

    ''' <summary>
    ''' The key of the intercomm call this is dedicated to.
    ''' </summary>
    Public ReadOnly Property Key As String
    ''' <summary>
    ''' The caller's pin. Empty to the callee, who is told it.
    ''' </summary>
    Public Property Pin As String = String.Empty
    ''' <summary>
    ''' The caller's public candidates. Empty to the callee, who is given
    ''' them.
    ''' </summary>
    Public Property Candidates As String = String.Empty
    ''' <summary>
    ''' The certificate fingerprint the caller's agent reported. Empty to
    ''' the callee.
    ''' </summary>
    Public Property Fingerprint As String = String.Empty
    ''' <summary>
    ''' Set once the voice connection is up - the call goes direct.
    ''' </summary>
    Public Property Connected As Boolean
    ''' <summary>
    ''' Set once the call is over.
    ''' </summary>
    Public ReadOnly Property Ended As Boolean
        Get
            ' Also true after Dispose, including after a failed start.
            Return _ended
        End Get
    End Property
    ''' <summary>
    ''' Why the call ended: "hangup" when it was hung up here, otherwise
    ''' the reason the agent reported.
    ''' </summary>
    Public Property EndReason As String = String.Empty
    ''' <summary>
    ''' Any object the host wants to keep with this call.
    ''' </summary>
    Public Property Tag As Object

    ''' <summary>
    ''' Raised for each call event the agent reports.
    ''' </summary>
    Public Shared Event VoiceEvent(ByVal sender As RdProVoice, ByVal name As String, ByVal params As JObject)

    ''' <summary>
    ''' Whether external audio exchange is on: it follows the remote
    ''' desktop switch unless the configuration says otherwise:
    '''
    '''     &lt;add key="RDProVoiceEnabled" value="False" /&gt;
    '''
    ''' Every external audio exchange gate consults this. Exchange is
    ''' inert when off - nothing carries the peer but TeamTalk, and
    ''' nothing here runs.
    ''' </summary>
    Public Shared ReadOnly Property Enabled As Boolean
        Get
            ' A missing or empty key follows RdProSettings.Enabled. A failed read turns voice off,
            ' unlike the other switches, which stay on.
            If _resolved Then Return _enabled

            Try
                Dim raw As String = ConfigurationManager.AppSettings(SettingKey)
                If String.IsNullOrEmpty(raw) Then
                    _enabled = RdProSettings.Enabled
                Else
                    Dim v As String = raw.Trim().ToLower()
                    _enabled = Not (v.Equals("false") OrElse v.Equals("0") OrElse v.Equals("no"))
                End If
            Catch ex As Exception
                _enabled = False
            End Try
            _resolved = True
            RdProLog.Write("RDPro P2P voice enabled = " & _enabled.ToString)
            Return _enabled
        End Get
    End Property

#Region "Starting"

    ''' <summary>
    ''' The caller's half, before the peer is known: starts the agent,
    ''' makes the agent dedicated to the call, and has it listen and
    ''' offer a pin and candidates. Nothing is returned if this could not
    ''' start - which changes nothing, the call is TeamTalk as ever
    ''' before.
    ''' </summary>
    Public Shared Function StartCaller(ByVal key As String) As RdProVoice
        ' On any failure below, Dispose releases the agent and the audio tracking before Nothing
        ' is returned.
        Dim vp As New RdProVoice(key)
        Try
            vp.StartAgent()

            ' listening at the same time: the pin and candidate gathering
            ' begin now, the events to follow when the peer is given.
            Dim a As JObject = New JObject()
            RdProAudio.AddTo(a)
            Dim j As JObject = TryCast(vp._agent.Invoke("call.listen", a), JObject)
            If j Is Nothing Then Throw New InvalidOperationException("call.listen returned nothing")
            vp.Pin = Text(j("pin"))
            vp.Fingerprint = Text(j("fingerprint"))
            vp.Candidates = JoinList(TryCast(j("candidates"), JArray))

            ' The fingerprint may be empty; only a missing pin or an empty candidate list counts
            ' as failure.
            If String.IsNullOrEmpty(vp.Pin) OrElse String.IsNullOrEmpty(vp.Candidates) Then _
                Throw New InvalidOperationException("no candidates gathered")
            RdProLog.Write("VOICE P2P caller listening key=" & key & " cand=[" & vp.Candidates & "]")
            Return vp
        Catch ex As Exception
            RdProLog.Write("VOICE P2P caller could not start - the call stays TeamTalk", ex)
            vp.Dispose()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Punches toward the peer's candidates given at hand-off. The result
    ''' comes in a VoiceEvent. False if the punch could not even be set
    ''' going.
    ''' </summary>
    Public Function AddPeerCandidates(ByVal peerCandidates As String) As Boolean
        Try
            Dim a As New JObject()
            a("candidates") = SplitList(peerCandidates)
            a("timeoutSecs") = PunchTimeoutSecs
            ' After Dispose, _agent is Nothing, so this throws and False is returned.
            _agent.Invoke("call.addPeerCandidates", a)
            RdProLog.Write("VOICE P2P caller punching key=" & Key & " toward [" & peerCandidates & "]")
            Return True
        Catch ex As Exception
            RdProLog.Write("VOICE P2P addPeerCandidates", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The callee's half: the caller's pin and candidates are given, and
    ''' the agent is asked to connect toward them. The result comes in a
    ''' VoiceEvent. Nothing is returned if this could not start - nothing
    ''' changes, the call stays TeamTalk.
    ''' </summary>
    Public Shared Function StartCallee(ByVal key As String, ByVal pin As String,
                                       ByVal callerCandidates As String) As RdProVoice
        Dim vp As New RdProVoice(key)
        Try
            vp.StartAgent()

            Dim b As New JObject()
            b("pin") = pin
            b("candidates") = SplitList(callerCandidates)
            ' Both ends use the same punch timeout.
            b("timeoutSecs") = PunchTimeoutSecs
            RdProAudio.AddTo(b)
            vp._agent.Invoke("call.connect", b)
            RdProLog.Write("VOICE P2P callee dialing key=" & key & " toward [" & callerCandidates & "]")
            Return vp
        Catch ex As Exception
            RdProLog.Write("VOICE P2P callee could not start - the call stays TeamTalk", ex)
            vp.Dispose()
            Return Nothing
        End Try
    End Function

#End Region

#Region "Control"

    Private Sub New(ByVal key As String)
        ' _Key is the backing field of the read-only Key, and it is set only here.
        _Key = key
    End Sub

    ''' <summary>
    ''' Stops or resumes the outgoing audio without ending the call or the
    ''' channel. Queued and fire-and-forget: this is called from the UI,
    ''' and it must not wait on the agent.
    ''' </summary>
    Public Sub SetMuted(ByVal muted As Boolean)
        ThreadPool.QueueUserWorkItem(Sub()
            Try
                Dim params As JObject = New JObject()
                params("muted") = muted
                ' Read once into a local so a Dispose on another thread cannot clear it between
                ' the check and the call. A dead or missing agent drops the mute without any
                ' report.
                Dim agent As RdAgentClient = _agent
                If agent IsNot Nothing AndAlso agent.IsAlive Then agent.Invoke("call.mute", params, 5000)
            Catch ex As Exception
                RdProLog.Write("VOICE P2P mute", ex)
            End Try
        End Sub)
    End Sub

    ''' <summary>
    ''' The call is ending: the agent is told to hang up, then the agent
    ''' goes. Idempotent, queued and fire-and-forget - this is called from
    ''' the UI, and it must not wait on the agent.
    ''' </summary>
    Public Sub HangUp()
        SyncLock _lock
            ' A second HangUp, or one after Dispose, returns here. A reason already set by
            ' call.ended is kept.
            If _ended Then Return
            _ended = True
            If String.IsNullOrEmpty(EndReason) Then EndReason = "hangup"
        End SyncLock
        RdProLog.Write("VOICE P2P hangup key=" & Key)
        ThreadPool.QueueUserWorkItem(Sub()
                                         Try
                                             Dim agent As RdAgentClient = _agent
                                             If agent IsNot Nothing AndAlso agent.IsAlive Then _
                                                 agent.Invoke("call.hangup", Nothing, 4000)
                                         Catch ex As Exception
                                         End Try
                                         ' Dispose runs whether or not the hang-up request
                                         ' succeeded.
                                         Dispose()
                                     End Sub)
    End Sub

    Public Sub Dispose()
        Dim agent As RdAgentClient
        SyncLock _lock
            ' Taking the agent and clearing the field under the lock means only one caller gets
            ' it, so repeated Dispose calls release it once.
            _ended = True
            agent = _agent
            _agent = Nothing
        End SyncLock
        ' This runs on every call, with or without an agent.
        RdProAudio.Untrack(Me)
        If agent IsNot Nothing Then
            Try
                RemoveHandler agent.CallEvent, AddressOf OnCallEvent
                agent.Dispose()
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region

#Region "Audio"

    Private Sub StartAgent()
        ' If StartDedicated throws, _agent stays Nothing and no handler or tracking is set up.
        _agent = RdAgentClient.StartDedicated()
        AddHandler _agent.CallEvent, AddressOf OnCallEvent
        RdProAudio.Track(AddressOf ApplyAudio, Me)
    End Sub

    ''' <summary>
    ''' Sends the configured audio settings to this call's agent. Called
    ''' again whenever the tracked audio settings change.
    ''' </summary>
    Public Sub ApplyAudio()
        ' A local copy, since Dispose may clear _agent concurrently.
        Dim a As RdAgentClient = _agent
        If a IsNot Nothing AndAlso a.IsAlive Then RdProAudio.Send(a, "call " & Key)
    End Sub

#End Region

#Region "Events"

    Private Sub OnCallEvent(ByVal name As String, ByVal params As JObject)
        Try
            Select Case name
                Case "call.connected"
                    ' Set before VoiceEvent is raised, so handlers already see Connected.
                    Connected = True
                Case "call.ended"
                    SyncLock _lock
                        ' The agent's reason is taken unless this end already ended with a reason,
                        ' so a local hang-up stays "hangup".
                        If String.IsNullOrEmpty(EndReason) OrElse Not _ended Then
                            EndReason = Text(params("reason"))
                        End If
                    End SyncLock
            End Select
            ' VoiceEvent is Shared: one handler set receives every call's events, told apart by
            ' sender. On call.ended, disposal is then queued rather than run inline, because this
            ' runs inside the agent's own CallEvent handler.
            RaiseEvent VoiceEvent(Me, name, params)

            ' a call that ends this way was never hung up - its agent and
            ' connection are given up here.
            If name = "call.ended" Then ThreadPool.QueueUserWorkItem(Sub() Dispose())
        Catch ex As Exception
            RdProLog.Write("VOICE P2P event " & name, ex)
        End Try
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' A JToken's text: empty rather than nothing for a missing or null
    ''' token.
    ''' </summary>
    Public Shared Function Text(ByVal t As JToken) As String
        ' For example, a missing "pin" gives an empty string, never Nothing, so the IsNullOrEmpty
        ' checks hold.
        If t Is Nothing OrElse t.Type = JTokenType.Null Then Return String.Empty
        Return t.ToString()
    End Function

    ''' <summary>
    ''' A JSON array of strings as the one comma-separated text.
    ''' </summary>
    Public Shared Function JoinList(ByVal list As JArray) As String
        If list Is Nothing Then Return String.Empty
        Dim sb As New List(Of String)
        For Each t As JToken In list : sb.Add(t.ToString()) : Next
        ' For example, ["a","b"] gives "a,b"; an empty array gives an empty string, which
        ' StartCaller treats as failure.
        Return String.Join(",", sb.ToArray())
    End Function

    ''' <summary>
    ''' The one comma-separated text as a JSON array of strings.
    ''' </summary>
    Private Shared Function SplitList(ByVal joined As String) As JArray
        Dim arr As New JArray()
        If Not String.IsNullOrEmpty(joined) Then
            ' For example, "a, ,b," gives ["a","b"]; blank entries and surrounding spaces are
            ' dropped.
            For Each t As String In joined.Split(","c)
                If t.Trim().Length > 0 Then arr.Add(t.Trim())
            Next
        End If
        Return arr
    End Function

#End Region

End Class
