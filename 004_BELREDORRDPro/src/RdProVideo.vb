Imports System.Configuration
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' A PEER-TO-PEER VIDEO call. Each endpoint runs its own vcall process and only
''' the endpoints talk to each other. The caller listens and reports its PIN and
''' candidates; the callee connects with the caller's PIN and candidates.
''' </summary>
Public NotInheritable Class RdProVideo

    ''' <summary>The AppSetting that switches P2P video on or off.</summary>
    Private Const SettingKey As String = "RDProVideoEnabled"

    ''' <summary>How long to wait for the vcall process to produce its candidates.</summary>
    Private Const CandidatesTimeoutMs As Integer = 8000

    ''' <summary>Node-wide switch, resolved once on first read.</summary>
    Private Shared _resolved As Boolean
    Private Shared _enabled As Boolean

    ''' <summary>
    ''' Raised for every event the vcall process reports, after this call's own
    ''' state has been updated.
    ''' </summary>
    Public Shared Event VideoEvent(ByVal sender As RdProVideo, ByVal name As String, ByVal params As JObject)

    Private _agent As RdAgentClient
    Private ReadOnly _lock As New Object
    Private _ended As Boolean
    ' signalled once the vcall process reported its candidates (or the call ended)
    Private ReadOnly _candsReady As New ManualResetEvent(False)

    ''' <summary>The correlation key this call was started under.</summary>
    Public ReadOnly Property Key As String

    ''' <summary>
    ''' This endpoint's PIN (set once it arrives with the candidates).
    ''' </summary>
    Public Property Pin As String = String.Empty

    ''' <summary>This endpoint's newline-joined candidates.</summary>
    Public Property Candidates As String = String.Empty

    ''' <summary>True once the remote side connected (vcall.connected).</summary>
    Public Property Connected As Boolean

    ''' <summary>
    ''' True once the call has ENDED (vcall.ended, local hang-up or dispose).
    ''' </summary>
    Public ReadOnly Property Ended As Boolean
        Get
            Return _ended
        End Get
    End Property

    ''' <summary>Why the call ended (the sidecar's "reason"), empty while it continues.</summary>
    Public Property EndReason As String = String.Empty

    ''' <summary>Free slot for the owner's own state.</summary>
    Public Property Tag As Object

    Private Sub New(ByVal callKey As String)
        Me.Key = callKey
    End Sub

    ''' <summary>True when the P2P video calls can be set up.</summary>
    Public Shared ReadOnly Property Enabled As Boolean
        Get
            ' Resolved only once. Later changes to the AppSetting or to RdProSettings are not seen
            ' until the process restarts.
            If Not _resolved Then
                Try
                    Dim v As String = ConfigurationManager.AppSettings(SettingKey)
                    If String.IsNullOrEmpty(v) Then
                        ' unset: the node-wide RDPro switch decides
                        _enabled = RdProSettings.Enabled
                    Else
                        Dim w As String = v.Trim.ToLower
                        ' Trimmed and case-insensitive. Only false/0/no disable, so "  No "
                        ' disables and any other text, e.g. "off", enables.
                        _enabled = Not (w.Equals("false") OrElse w.Equals("0") OrElse w.Equals("no"))
                    End If
                Catch ex As Exception
                    ' An unreadable configuration leaves P2P video off.
                    _enabled = False
                End Try
                _resolved = True
                RdProLog.Write("RDPro P2P video enabled = " + _enabled.ToString)
            End If
            Return _enabled
        End Get
    End Property

    Friend Shared Function Quote(ByVal s As String) As String
        ' Embedded quotes are dropped, not escaped, so a value cannot close the argument early:
        ' ab"c becomes "abc". Trailing backslashes are doubled, so they do not escape the closing
        ' quote.
        Dim t As String = s.Replace(ControlChars.Quote, "")
        Dim n As Integer = t.Length - t.TrimEnd("\"c).Length
        Return ControlChars.Quote + t + New String("\"c, n) + ControlChars.Quote
    End Function

    Private Shared Function ArgsFor(ByVal mode As String, ByVal callPin As String,
                                    ByVal callerCands As String, ByVal opt As RdProVideoOptions) As String
        Dim a As New System.Text.StringBuilder()
        a.Append("vcall --mode ").Append(mode)
        ' The caller has no PIN yet, so the placeholder x keeps --pin followed by a value.
        a.Append(" --pin ").Append(If(String.IsNullOrEmpty(callPin), "x", Quote(callPin)))
        ' Only the callee passes this: the caller's newline-joined candidates, quoted as one
        ' argument.
        If Not String.IsNullOrEmpty(callerCands) Then a.Append(" --peer-candidates ").Append(Quote(callerCands))
        a.Append(" --camera ").Append(opt.CameraIndex)
        a.Append(" --width ").Append(opt.Width)
        a.Append(" --height ").Append(opt.Height)
        a.Append(" --fps ").Append(opt.Fps)
        a.Append(" --kbps ").Append(opt.Kbps)
        If Not String.IsNullOrEmpty(opt.Title) Then a.Append(" --title ").Append(Quote(opt.Title))
        Return a.ToString
    End Function

    ''' <summary>
    ''' The CALLER side of a P2P video call: a vcall process listens and reports
    ''' its candidates and PIN. Returns Nothing if it could not start.
    ''' </summary>
    Public Shared Function StartCaller(ByVal key As String, ByVal opt As RdProVideoOptions) As RdProVideo
        Dim v As New RdProVideo(key)
        Try
            v.StartAgent(ArgsFor("listen", "", "", opt))
            ' Fails on a timeout, on a candidates event without a list, or on an end; vcall.ended
            ' and Dispose also set the event.
            If v._candsReady.WaitOne(CandidatesTimeoutMs) = False OrElse
                String.IsNullOrEmpty(v.Candidates) OrElse v.Ended Then
                Throw New InvalidOperationException("no candidates from the vcall process")
            End If
            RdProLog.Write("VIDEO P2P caller listening key=" + key + " cand=[" + v.Candidates + "]")
            Return v
        Catch ex As Exception
            RdProLog.Write("VIDEO P2P caller could not start - the call stays TeamTalk", ex)
            ' Also covers StartDedicated having thrown, in which case no agent is left to dispose.
            v.Dispose()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Caller side (vcall.peerCandidates): hands the callee's candidates to the
    ''' vcall process so it punches toward them.
    ''' </summary>
    Public Function AddPeerCandidates(ByVal peerCandidates As String) As Boolean
        Try
            Dim p As New JObject()
            p("candidates") = peerCandidates
            ' After Dispose _agent is Nothing. The resulting exception is caught and reported as
            ' False.
            _agent.Invoke("vcall.peerCandidates", p)
            RdProLog.Write("VIDEO P2P caller punching key=" + Key + " toward [" + peerCandidates + "]")
            Return True
        Catch ex As Exception
            RdProLog.Write("VIDEO P2P addPeerCandidates", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The CALLEE side: the vcall process connects with the caller's PIN and
    ''' candidates. Returns Nothing if it could not start or ended at once.
    ''' </summary>
    Public Shared Function StartCallee(ByVal key As String, ByVal pin As String,
                                       ByVal callerCandidates As String, ByVal opt As RdProVideoOptions) As RdProVideo
        Dim v As New RdProVideo(key)
        Try
            v.StartAgent(ArgsFor("connect", pin, callerCandidates, opt))
            If v._candsReady.WaitOne(CandidatesTimeoutMs) = False OrElse
                String.IsNullOrEmpty(v.Candidates) OrElse v.Ended Then
                Throw New InvalidOperationException("no candidates from the vcall process")
            End If
            RdProLog.Write("VIDEO P2P callee dialing key=" + key + " toward [" + callerCandidates + "]")
            Return v
        Catch ex As Exception
            RdProLog.Write("VIDEO P2P callee could not start - the call stays TeamTalk", ex)
            v.Dispose()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns the camera on/off inside the P2P video call, mid-call. Queued so it
    ''' is non-blocking.
    ''' </summary>
    Public Sub SetCamera(ByVal enabled As Boolean)
        Dim cmd As Boolean = enabled
        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Try
                                                       Dim o As New JObject()
                                                       o("on") = cmd
                                                       ' Read _agent once, because Dispose can set it to
                                                       ' Nothing meanwhile. The check and the Invoke use
                                                       ' the same reference.
                                                       Dim a As RdAgentClient = _agent
                                                       If Not (a Is Nothing) AndAlso a.IsAlive Then
                                                           a.Invoke("vcall.setCamera", o, 5000)
                                                       End If
                                                   Catch ex As Exception
                                                       RdProLog.Write("VIDEO P2P setCamera", ex)
                                                   End Try
                                               End Sub)
    End Sub

    ''' <summary>
    ''' Mutes/unmutes the microphone inside the P2P video call, mid-call. Queued so
    ''' it is non-blocking.
    ''' </summary>
    Public Sub SetMuted(ByVal muted As Boolean)
        Dim cmd As Boolean = muted
        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Try
                                                       Dim o As New JObject()
                                                       ' Under "on", True means muted.
                                                       o("on") = cmd
                                                       Dim a As RdAgentClient = _agent
                                                       If Not (a Is Nothing) AndAlso a.IsAlive Then
                                                           a.Invoke("vcall.setMute", o, 5000)
                                                       End If
                                                   Catch ex As Exception
                                                       RdProLog.Write("VIDEO P2P setMute", ex)
                                                   End Try
                                               End Sub)
    End Sub

    ''' <summary>
    ''' Asks the vcall process to close the call, then disposes.
    ''' Fire-and-forget, non-blocking. Idempotent.
    ''' </summary>
    Public Sub HangUp()
        Dim already As Boolean
        SyncLock _lock
            ' When vcall.ended or Dispose already ended the call, no hangup is sent and this
            ' only disposes, also off the caller's thread.
            already = _ended
            _ended = True
            ' A reason already recorded is kept. "hangup" is only the fallback.
            If Not already AndAlso String.IsNullOrEmpty(EndReason) Then EndReason = "hangup"
        End SyncLock
        If already Then
            Threading.ThreadPool.QueueUserWorkItem(Sub() Dispose())
            Return
        End If
        RdProLog.Write("VIDEO P2P hangup key=" + Key)
        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Try
                                                       Dim a As RdAgentClient = _agent
                                                       If Not (a Is Nothing) AndAlso a.IsAlive Then
                                                           ' Waits at most 4 s. Dispose below runs whether this
                                                           ' succeeds, times out or throws.
                                                           a.Invoke("vcall.hangup", Nothing, 4000)
                                                       End If
                                                   Catch ex As Exception
                                                       ' gone anyway - the dispose below finishes it
                                                   End Try
                                                   Dispose()
                                               End Sub)
    End Sub

''' <summary>
    ''' Shows the call popup (mute / end) of this call for the chat form of <paramref name="chatKey"/>;
    ''' the popup's Mute calls onMute, its End calls onEnd. Runs on the form's thread.
    ''' </summary>
    Public Function AttachFormCallPopup(ByVal chatKey As String, ByVal onMute As Action(Of Boolean), ByVal onEnd As Action) As OM.RD.RemoteDesktop
        Dim shell As New OM.RD.RemoteDesktop With {.Jchannel = chatKey}
        shell.PrepareP2PVideo(String.Empty, onEnd, onMute)
        shell.ActivatePopup(String.Empty, True, False, False, "Video Call")
        RdProLog.Write("VIDEO P2P popup shown key=" + Key)
        Return shell
    End Function

    Public Sub Dispose()
        Dim a As RdAgentClient = Nothing
        SyncLock _lock
            ' Taking the agent under the lock means only one Dispose detaches and disposes it.
            ' Repeat calls find Nothing.
            _ended = True
            a = _agent
            _agent = Nothing
        End SyncLock
        Try
            ' Wakes a StartCaller/StartCallee still waiting, so it fails at once on Ended instead
            ' of sitting out the 8 s timeout.
            _candsReady.Set()
        Catch
        End Try
        If Not (a Is Nothing) Then
            Try
                ' Detached before the agent is disposed, so this call no longer handles its
                ' events.
                RemoveHandler a.CallEvent, AddressOf OnCallEvent
                a.Dispose()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub StartAgent(ByVal arguments As String)
        _agent = RdAgentClient.StartDedicated(arguments)
        ' If StartDedicated throws, _agent stays Nothing and the starter's Catch disposes.
        AddHandler _agent.CallEvent, AddressOf OnCallEvent
    End Sub

    Private Sub OnCallEvent(ByVal name As String, ByVal params As JObject)
        Try
            Select Case name
                Case "vcall.candidates"
                    ' store the pin/candidates and wake the waiting starter
                    If Not params Is Nothing Then
                        Dim newPin As String = RdProVoice.Text(params("pin"))
                        ' An empty PIN in the event keeps the previous one.
                        If Not String.IsNullOrEmpty(newPin) Then Me.Pin = newPin
                        Dim ls As JArray = TryCast(params("candidates"), JArray)
                        If Not ls Is Nothing Then Me.Candidates = RdProVoice.JoinList(ls)
                    End If
                    ' Set even when params is Nothing. The starter then wakes and fails on the
                    ' empty Candidates.
                    _candsReady.Set()
                Case "vcall.connected"
                    Me.Connected = True
                Case "vcall.ended"
                    SyncLock _lock
                        ' keep the reason of the first end; a later end does not
                        ' overwrite it
                        If String.IsNullOrEmpty(Me.EndReason) OrElse Not _ended Then Me.EndReason = RdProVoice.Text(If(params Is Nothing, Nothing, params("reason")))
                        _ended = True
                    End SyncLock
                    ' A starter still waiting wakes and fails, since the call has ended.
                    _candsReady.Set()
            End Select
        Catch ex As Exception
            RdProLog.Write("VIDEO OnCallEvent", ex)
        End Try
        Try
            ' Raised even when handling above threw. The event is Shared, so subscribers see every
            ' call and should tell them apart by sender or Key. Subscriber exceptions are
            ' swallowed here.
            RaiseEvent VideoEvent(Me, name, params)
        Catch
        End Try
    End Sub

End Class

''' <summary>Capture/encoding options passed to the vcall process.</summary>
Public NotInheritable Class RdProVideoOptions

    Public Property CameraIndex As Integer = 0
    Public Property Width As Integer = 640
    Public Property Height As Integer = 480
    Public Property Fps As Integer = 30
    Public Property Kbps As Integer = 1500
    Public Property Title As String = String.Empty

End Class
