Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Drives the external RDAgent program found by RdAgentLocator. One JSON object per line
''' travels on the agent's standard streams: requests {"id","method","params"}, replies
''' {"id","result"} or {"id","error"}, and events {"event","params"}. The shared agent
''' (Instance) raises the Shared AgentEvent; a dedicated agent (one per call or room)
''' raises its own CallEvent.
''' </summary>
Public NotInheritable Class RdAgentClient

    Private Const DefaultTimeoutMs As Integer = 30000

    Private Shared ReadOnly _sharedLock As New Object()
    Private Shared _instance As RdAgentClient

    Public Shared Event AgentEvent(name As String, params As JObject)
    Public Event CallEvent(name As String, params As JObject)

    Private ReadOnly _process As Process
    Private ReadOnly _dedicated As Boolean
    Private ReadOnly _writeLock As New Object()
    Private ReadOnly _pending As New Dictionary(Of Integer, PendingCall)()
    Private _nextId As Integer
    Private _disposed As Boolean

    Private NotInheritable Class PendingCall
        Public ReadOnly Done As New ManualResetEvent(False)
        Public Reply As JObject
    End Class

    Private Sub New(arguments As String, dedicated As Boolean)
        Dim agentPath As String = RdAgentLocator.FindAgent()
        If agentPath Is Nothing Then
            Throw New RdProProbeFailure("The Remote Desktop agent was not found. Looked in:" & Environment.NewLine & RdAgentLocator.ExpectedLocationsText())
        End If
        _dedicated = dedicated
        Dim psi As New ProcessStartInfo(agentPath, If(arguments, String.Empty))
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.CreateNoWindow = True
        psi.WorkingDirectory = Path.GetDirectoryName(agentPath)
        _process = Process.Start(psi)
        Dim reader As New Thread(AddressOf ReadLoop)
        reader.IsBackground = True
        reader.Name = "RDAgent reader"
        reader.Start()
        RdProLog.Write("rdagent started: " & agentPath & " " & arguments)
    End Sub

    ''' <summary>The one agent shared by the screen-sharing sessions; restarted when it died.</summary>
    Public Shared Function Instance() As RdAgentClient
        SyncLock _sharedLock
            If _instance Is Nothing OrElse Not _instance.IsAlive() Then _instance = New RdAgentClient(String.Empty, False)
            Return _instance
        End SyncLock
    End Function

    ''' <summary>A new agent process of its own, started with the given arguments.</summary>
    Public Shared Function StartDedicated(Optional arguments As String = "") As RdAgentClient
        Return New RdAgentClient(arguments, True)
    End Function

    Public Shared Sub ShutdownAgent()
        Dim agent As RdAgentClient
        SyncLock _sharedLock
            agent = _instance
            _instance = Nothing
        End SyncLock
        If agent IsNot Nothing Then agent.Dispose()
    End Sub

    Public Function IsAlive() As Boolean
        Try
            Return Not _disposed AndAlso Not _process.HasExited
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends one request and waits for its reply. Throws when the agent reports an error,
    ''' does not answer in time or exits.
    ''' </summary>
    Public Function Invoke(method As String, params As JObject, Optional timeoutMs As Integer = DefaultTimeoutMs) As JToken
        Dim pc As New PendingCall()
        Dim id As Integer
        SyncLock _pending
            If _disposed Then Throw New ObjectDisposedException("RdAgentClient")
            _nextId += 1
            id = _nextId
            _pending(id) = pc
        End SyncLock
        Try
            Dim request As New JObject()
            request("id") = id
            request("method") = method
            request("params") = If(params, New JObject())
            SyncLock _writeLock
                _process.StandardInput.WriteLine(request.ToString(Newtonsoft.Json.Formatting.None))
                _process.StandardInput.Flush()
            End SyncLock
            If Not pc.Done.WaitOne(timeoutMs) Then Throw New TimeoutException("rdagent did not answer " & method & " within " & timeoutMs & " ms")
        Finally
            SyncLock _pending
                _pending.Remove(id)
            End SyncLock
        End Try
        If pc.Reply Is Nothing Then Throw New IOException("rdagent exited during " & method)
        If pc.Reply("error") IsNot Nothing Then Throw New InvalidOperationException(method & ": " & pc.Reply("error").ToString())
        Return pc.Reply("result")
    End Function

    Private Sub ReadLoop()
        Try
            Do
                Dim line As String = _process.StandardOutput.ReadLine()
                If line Is Nothing Then Exit Do
                If line.Trim().Length = 0 Then Continue Do
                Dim message As JObject
                Try
                    message = JObject.Parse(line)
                Catch ex As Exception
                    RdProLog.Write("rdagent: " & line)
                    Continue Do
                End Try
                If message("event") IsNot Nothing Then
                    Dim params As JObject = If(TryCast(message("params"), JObject), New JObject())
                    Try
                        If _dedicated Then
                            RaiseEvent CallEvent(message("event").ToString(), params)
                        Else
                            RaiseEvent AgentEvent(message("event").ToString(), params)
                        End If
                    Catch ex As Exception
                        RdProLog.Write("rdagent event " & message("event").ToString(), ex)
                    End Try
                ElseIf message("id") IsNot Nothing Then
                    Dim pc As PendingCall = Nothing
                    SyncLock _pending
                        _pending.TryGetValue(CInt(message("id")), pc)
                    End SyncLock
                    If pc IsNot Nothing Then
                        pc.Reply = message
                        pc.Done.Set()
                    End If
                End If
            Loop
        Catch ex As Exception
            If Not _disposed Then RdProLog.Write("rdagent reader", ex)
        End Try
        ' The agent is gone: every caller still waiting is released with no reply.
        SyncLock _pending
            For Each pc In _pending.Values
                pc.Done.Set()
            Next
        End SyncLock
    End Sub

    ''' <summary>Closes the agent's input (it exits on end of input) and ends it if it lingers.</summary>
    Public Sub Dispose()
        SyncLock _pending
            If _disposed Then Return
            _disposed = True
        End SyncLock
        Try
            _process.StandardInput.Close()
            If Not _process.WaitForExit(2000) Then _process.Kill()
        Catch ex As Exception
        End Try
    End Sub

End Class
