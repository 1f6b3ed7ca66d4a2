Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports System.Configuration

''' What to throw when a RDPro probe can't find the program or agent.
Public Class RdProProbeFailure
    Inherits Exception
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
''' User setting resolution for 'Remote Desktop Test (Alpha)' (RDPro).
Public NotInheritable Class RdProSettings

    Private Const SettingKey As String = "RDProEnabled"
    Private Const FallbackKey As String = "RDProFallbackToTeamTalk"

    ''' <summary>
    ''' Each switch is read once and cached for the life of the process. A config edit takes
    ''' effect only after a restart.
    ''' </summary>
    Private Shared _resolved As Boolean
    Private Shared _enabled As Boolean
    Private Shared _fallbackResolved As Boolean
    Private Shared _fallbackEnabled As Boolean
    Private Shared _configChecked As Boolean

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Enabled() As Boolean
        Get
            If _resolved Then Return _enabled

            Dim raw As String = Nothing
            Try
                raw = ConfigurationManager.AppSettings(SettingKey)
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(raw) Then
                ' Missing key defaults to on - the appSetting defines it as "True".
                _enabled = True
            Else
                ' Any value other than false, 0 or no (trimmed, any case) means on. For
                ' example, "  No " gives off, while "off" or "disabled" gives on.
                With raw.Trim().ToLower()
                    _enabled = Not (.Equals("false") OrElse .Equals("0") OrElse .Equals("no"))
                End With
            End If
            _resolved = True
            RdProLog.Write("Remote Desktop Test enabled = " & _enabled.ToString() & " (config " & SettingKey & "=" & If(raw, "<missing>") & ")")

            ' This runs only on the first read, because later reads return from the cache
            ' above.
            EnsureConfigDefaults()

            Return _enabled
        End Get
    End Property

    ''' Ensure the config file names the RDPro settings used by RDTest, so the built-in
    ''' defaults are visible to admins. The missing keys are added on a thread-pool thread,
    ''' only once per process, and only if the exe's config file can be written.
    Public Shared Sub EnsureConfigDefaults()
        ' The flag is set before queuing, so a failed write is never retried in this process.
        If _configChecked Then Return
        _configChecked = True
        ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    Dim cfg = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
                    Dim settings = cfg.AppSettings.Settings
                    Dim added As New List(Of String)
                    If settings(SettingKey) Is Nothing Then
                        settings.Add(SettingKey, "True")
                        added.Add("RDProEnabled added")
                    End If
                    ' RDProVoiceEnabled is written with the current RDProEnabled value, but once
                    ' written it no longer follows RDProEnabled. For example, setting
                    ' RDProEnabled=false later leaves voice on until RDProVoiceEnabled is changed too.
                    For Each key In {FallbackKey, "RDProVoiceEnabled"}
                        If settings(key) Is Nothing Then
                            settings.Add(key, If(key = FallbackKey, "True", Enabled.ToString()))
                            added.Add(key & " added")
                        End If
                    Next
                    ' Nothing is saved when every key already exists, so a complete config
                    ' file is left untouched.
                    If added.Count = 0 Then Return
                    cfg.Save(ConfigurationSaveMode.Modified)
                    RdProLog.Write("config updated (" & cfg.FilePath & "): " & String.Join(", ", added.ToArray()))
                Catch ex As Exception
                    ' Read-only install folder, loose-file deployment or a locked file.
                    RdProLog.Write("config not updated (" & ex.Message & ") - RDPro is on by default anyway")
                End Try
            End Sub)
    End Sub

    ''' If RDProFallbackToTeamTalk is set to 'false' then audio is disabled if RDPro is unavailable or not desired.
    Public Shared ReadOnly Property FallbackToTeamTalk() As Boolean
        Get
            If _fallbackResolved Then Return _fallbackEnabled
            Try
                Dim raw As String = ConfigurationManager.AppSettings(FallbackKey)
                If String.IsNullOrEmpty(raw) Then
                    _fallbackEnabled = True
                Else
                    With raw.Trim().ToLower()
                        _fallbackEnabled = Not (.Equals("false") OrElse .Equals("0") OrElse .Equals("no"))
                    End With
                End If
            Catch ex As Exception
                ' A read error keeps the TeamTalk fallback on.
                _fallbackEnabled = True
            End Try
            _fallbackResolved = True
            RdProLog.Write("RDPro TeamTalk fallback enabled = " & _fallbackEnabled.ToString())
            Return _fallbackEnabled
        End Get
    End Property
End Class
''' <summary>
''' Direct peer-to-peer voice for RDTest calls.
'''
''' The caller and the callee each create an RdProVoice instance for the call, and each instance
''' drives its own dedicated agent process. SetMuted and HangUp run their agent calls on a
''' thread-pool thread.
''' </summary>
Public NotInheritable Class RdProVoice

    Private Const SettingKey As String = "RDProVoiceEnabled"
    ''' <summary>
    ''' The same limit is sent for the caller's punch and the callee's dial.
    ''' </summary>
    Private Const PunchTimeoutSecs As Integer = 25

    Private Shared _resolved As Boolean
    Private Shared _enabled As Boolean

    Private _agent As RdAgentClient
    Private ReadOnly _lock As New Object
    Private _ended As Boolean

    Private Sub New(ByVal key As String)
        _Key = key
    End Sub

    Public Shared ReadOnly Property Enabled() As Boolean
        Get
            If _resolved Then Return _enabled
            Try
                Dim raw As String = ConfigurationManager.AppSettings(SettingKey)
                If String.IsNullOrEmpty(raw) Then
                    ' A missing voice key follows RDProEnabled. Reading RDProEnabled also
                    ' triggers EnsureConfigDefaults the first time.
                    _enabled = RdProSettings.Enabled
                Else
                    With raw.Trim().ToLower()
                        _enabled = Not (.Equals("false") OrElse .Equals("0") OrElse .Equals("no"))
                    End With
                End If
            Catch ex As Exception
                ' A read error turns voice off, unlike RDProEnabled and the fallback switch,
                ' which default to on.
                _enabled = False
            End Try
            _resolved = True
            RdProLog.Write("RDPro P2P voice enabled = " & _enabled.ToString())
            Return _enabled
        End Get
    End Property

    ''' <summary>
    ''' Starts a dedicated call agent that listens for the callee and fills in Pin, Fingerprint and
    ''' Candidates. The caller passes these to the callee, then hands the callee's candidates to
    ''' AddPeerCandidates.
    ''' </summary>
    ''' <param name="key">Key of the RDTest session</param>
    ''' <returns>The listening RdProVoice, or Nothing if the agent could not start</returns>
    Public Shared Function StartCaller(ByVal key As String) As RdProVoice
        Dim v As New RdProVoice(key)
        Try
            v.StartAgent()
            Dim params As New JObject()
            RdProAudio.AddTo(params)
            Dim result As JObject = TryCast(v._agent.Invoke("call.listen", params), JObject)
            If result Is Nothing Then
                Throw New InvalidOperationException("call.listen returned nothing")
            End If
            v.Pin = Text(result("pin"))
            v.Fingerprint = Text(result("fingerprint"))
            v.Candidates = JoinList(TryCast(result("candidates"), JArray))
            ' The callee needs both pin and candidates to dial. An empty Fingerprint does not
            ' stop the caller.
            If String.IsNullOrEmpty(v.Pin) OrElse String.IsNullOrEmpty(v.Candidates) Then
                Throw New InvalidOperationException("no candidates gathered")
            End If
            RdProLog.Write("VOICE P2P caller listening key=" & key & " cand=[" & v.Candidates & "]")
            Return v
        Catch ex As Exception
            RdProLog.Write("VOICE P2P caller could not start - the call stays TeamTalk", ex)
            ' Dispose stops the agent that StartAgent may already have launched. A Nothing
            ' return keeps the call on TeamTalk.
            v.Dispose()
            Return Nothing
        End Try
    End Function

    ''' Passes the callee's candidates to the caller's agent, which then punches toward them.
    Public Function AddPeerCandidates(ByVal peerCandidates As String) As Boolean
        Try
            Dim params As New JObject()
            params("candidates") = SplitList(peerCandidates)
            params("timeoutSecs") = PunchTimeoutSecs
            _agent.Invoke("call.addPeerCandidates", params)
            RdProLog.Write("VOICE P2P caller punching key=" & Key & " toward [" & peerCandidates & "]")
            Return True
        Catch ex As Exception
            RdProLog.Write("VOICE P2P addPeerCandidates", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts the callee's own dedicated agent process and dials the caller with the pin and
    ''' candidates that the caller's StartCaller gathered.
    ''' </summary>
    Public Shared Function StartCallee(ByVal key As String, ByVal pin As String, ByVal callerCandidates As String) As RdProVoice
        Dim v As New RdProVoice(key)
        Try
            v.StartAgent()
            Dim params As New JObject()
            params("pin") = pin
            params("candidates") = SplitList(callerCandidates)
            params("timeoutSecs") = PunchTimeoutSecs
            RdProAudio.AddTo(params)
            v._agent.Invoke("call.connect", params)
            RdProLog.Write("VOICE P2P callee dialing key=" & key & " toward [" & callerCandidates & "]")
            Return v
        Catch ex As Exception
            RdProLog.Write("VOICE P2P callee could not start - the call stays TeamTalk", ex)
            ' This also stops the callee's agent if it started but call.connect failed.
            v.Dispose()
            Return Nothing
        End Try
    End Function

    ''' Mutes the voice (microphone turns off) until SetMuted(False) is called
    '''
    ''' [async] It queues the mute request on a thread-pool thread.
    Public Sub SetMuted(ByVal muted As Boolean)
        ThreadPool.QueueUserWorkItem(
            Sub(o As Object)
                Try
                    Dim params As New JObject()
                    params("muted") = muted
                    ' _agent is copied first because Dispose on another thread can set it to
                    ' Nothing between the check and the call.
                    Dim agent = _agent
                    If agent IsNot Nothing AndAlso agent.IsAlive() Then
                        agent.Invoke("call.mute", params, 5000)
                    End If
                Catch ex As Exception
                    RdProLog.Write("VOICE P2P mute", ex)
                End Try
            End Sub)
    End Sub

    ''' Instruct agent to HangUp
    Public Sub HangUp()
        ' The lock lets only the first HangUp proceed. "hangup" is recorded only if no end
        ' reason is set yet, for example when call.ended arrived earlier.
        SyncLock _lock
            If _ended Then Return
            _ended = True
            If String.IsNullOrEmpty(EndReason) Then EndReason = "hangup"
        End SyncLock
        RdProLog.Write("VOICE P2P hangup key=" & Key)
        ThreadPool.QueueUserWorkItem(
            Sub(o As Object)
                Try
                    ' The local copy guards against a concurrent Dispose. The hangup is sent
                    ' before Dispose, and Dispose still runs when Invoke throws.
                    Dim agent = _agent
                    If agent IsNot Nothing AndAlso agent.IsAlive() Then
                        agent.Invoke("call.hangup", Nothing, 4000)
                    End If
                Catch ex As Exception
                End Try
                Dispose()
            End Sub)
    End Sub

    Public Sub Dispose()
        Dim agent As RdAgentClient
        ' The agent is swapped out under the lock, so only one caller gets to dispose it. Any
        ' later Dispose finds Nothing and only repeats Untrack.
        SyncLock _lock
            _ended = True
            agent = _agent
            _agent = Nothing
        End SyncLock
        RdProAudio.Untrack(Me)
        If agent IsNot Nothing Then
            Try
                ' The handler is removed before the agent is disposed, so no further events
                ' reach this instance.
                RemoveHandler agent.CallEvent, AddressOf OnCallEvent
                agent.Dispose()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub StartAgent()
        _agent = RdAgentClient.StartDedicated()
        AddHandler _agent.CallEvent, AddressOf OnCallEvent
        RdProAudio.Track(AddressOf ApplyAudio, Me)
    End Sub

    ''' If audio is tracked, then the audio settings are applied to the agent
    Public Sub ApplyAudio()
        ' The local copy guards against Dispose clearing _agent while the audio settings are
        ' sent.
        Dim agent = _agent
        If agent IsNot Nothing AndAlso agent.IsAlive() Then
            RdProAudio.Send(agent, "call " & Key)
        End If
    End Sub

    ''' Handles the events that the call agent reports
    '''
    ''' 'call.connected' - the voice link between both parties is up
    ''' 'call.ended' - the call is over; the agent is disposed
    ''' Every event is passed on through VoiceEvent
    Private Sub OnCallEvent(ByVal name As String, ByVal params As JObject)
        Try
            Select Case name
                Case "call.connected"
                    Connected = True
                Case "call.ended"
                    ' When HangUp has already set _ended and "hangup", the agent's reason is
                    ' ignored. Without a local hangup, the agent's reason is taken. After
                    ' Dispose alone, the reason is taken only while EndReason is still empty.
                    SyncLock _lock
                        ' Keep the first end reason - later end handlers must not change it.
                        If String.IsNullOrEmpty(EndReason) OrElse Not _ended Then
                            EndReason = Text(params("reason"))
                        End If
                    End SyncLock
            End Select
            RaiseEvent VoiceEvent(Me, name, params)
            ' Dispose is queued rather than called here because this method runs as the
            ' agent's own CallEvent handler. Disposing inline would remove the handler and
            ' dispose the agent from inside its own event dispatch. VoiceEvent handlers still
            ' see the instance before it is torn down.
            If name = "call.ended" Then ThreadPool.QueueUserWorkItem(Sub() Dispose())
        Catch ex As Exception
            RdProLog.Write("VOICE P2P event " & name, ex)
        End Try
    End Sub

    ''' Set to True when the agent reports that the voice is connected between both parties
    Public Property Connected() As Boolean

    Public Property EndReason() As String = String.Empty

    Public Property Pin() As String = String.Empty
    Public Property Candidates() As String = String.Empty
    Public Property Fingerprint() As String = String.Empty

    Public ReadOnly Property Key() As String

    Public ReadOnly Property Ended() As Boolean
        Get
            Return _ended
        End Get
    End Property

    Public Property Tag() As Object

    Public Shared Function Text(ByVal t As JToken) As String
        ' A missing key and a JSON null both give an empty string.
        If t Is Nothing OrElse t.Type = JTokenType.Null Then Return String.Empty
        Return t.ToString()
    End Function

    Public Shared Function JoinList(ByVal list As JArray) As String
        If list Is Nothing Then Return String.Empty
        Dim parts As New List(Of String)
        For Each t As JToken In list
            parts.Add(t.ToString())
        Next
        Return String.Join(",", parts.ToArray())
    End Function

    Private Shared Function SplitList(ByVal joined As String) As JArray
        Dim items As New JArray()
        If Not String.IsNullOrEmpty(joined) Then
            For Each s In joined.Split(New Char() {","c})
                ' Blank and whitespace-only entries are dropped. For example, "a, ,b " gives
                ' ["a","b"], which is the reverse of JoinList.
                If s.Trim().Length > 0 Then items.Add(s.Trim())
            Next
        End If
        Return items
    End Function

    ''' Raised for every event that a call agent reports, such as call.connected and call.ended.
    Public Shared Event VoiceEvent(ByVal sender As RdProVoice, ByVal name As String, ByVal params As JObject)

End Class
