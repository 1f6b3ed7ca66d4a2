Imports Newtonsoft.Json.Linq

''' <summary>
''' The node's current P2P audio-processing settings (AEC / noise suppression /
''' AGC) as a JSON object, for the sidecar's <c>call.setAudio</c>. Null when the
''' provider is not registered - then nothing is sent.
''' </summary>
Public NotInheritable Class RdProAudio

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Registered by the host to the node's audio settings. Kept as a delegate so
    ''' this library does not depend on the host.
    ''' </summary>
    Public Shared Property Provider As Func(Of JObject)

    ''' <summary>
    ''' The current settings object. Null if no provider is registered or it
    ''' throws/returns null.
    ''' </summary>
    Public Shared Function Current() As JObject
        Try
            ' Read the delegate once, so a provider swapped or cleared between the check and the
            ' call cannot make this invoke Nothing.
            Dim p As Func(Of JObject) = Provider
            If p IsNot Nothing Then
                Return p()
            End If
        Catch ex As Exception
            RdProLog.Write("VOICE P2P audio settings", ex)
        End Try
        ' Reached when no provider is registered or it threw. A provider that returns Nothing also
        ' yields Nothing, through the Return above.
        Return Nothing
    End Function

    ''' <summary>
    ''' Stamps the settings into a params bag as an "audio" key (no-op when no
    ''' provider is registered).
    ''' </summary>
    Friend Shared Sub AddTo(ByVal params As JObject)
        Dim a As JObject = Current()
        If a IsNot Nothing Then
            ' An "audio" key already in the bag is replaced. Nothing is added when there are no
            ' settings.
            params("audio") = a
        End If
    End Sub

    ''' <summary>
    ''' Sends call.setAudio with the node's CURRENT settings to an agent.
    ''' Best-effort: a failure is only logged.
    ''' </summary>
    Friend Shared Sub Send(ByVal agent As RdAgentClient, ByVal what As String)
        Dim a As JObject = Current()
        If a Is Nothing Then
            Return
        End If
        Try
            Dim o As JObject = New JObject()
            o("audio") = a
            Dim r As JToken = agent.Invoke("call.setAudio", o, 15000)
            RdProLog.Write("VOICE P2P audio settings applied to " & what & ": " & a.ToString(Newtonsoft.Json.Formatting.None) & " -> " & If((r Is Nothing), "", r.ToString(Newtonsoft.Json.Formatting.None)))
        Catch ex As Exception
            RdProLog.Write("VOICE P2P audio settings not applied to " & what & " (" & ex.Message & ")")
        End Try
    End Sub

    ' live calls: owner -> applier. ApplyToRunningCalls only snapshots the
    ' dictionary and applies OUTSIDE the lock.
    Private Shared ReadOnly _live As New Dictionary(Of Object, Action)

    Friend Shared Sub Track(ByVal apply As Action, ByVal owner As Object)
        SyncLock _live
            ' One entry per owner: tracking the same owner again replaces its applier instead of
            ' adding a second one.
            _live(owner) = apply
        End SyncLock
    End Sub

    Friend Shared Sub Untrack(ByVal owner As Object)
        SyncLock _live
            _live.Remove(owner)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Applies the CURRENT settings to every tracked live call. Each apply is a
    ''' queued work item: best-effort and never blocking / never failing the caller.
    ''' </summary>
    Public Shared Sub ApplyToRunningCalls()
        Dim applies As List(Of Action)
        SyncLock _live
            ' Copy under the lock so Track/Untrack can run while the applies are in flight. An
            ' applier that tracks or untracks cannot deadlock here.
            applies = New List(Of Action)(_live.Values)
        End SyncLock
        For Each apply As Action In applies
            ' Each call gets its own pool item, so a slow agent does not delay the others and no
            ' order is kept. A call untracked after the snapshot may still get one apply.
            Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                       Try
                                                           apply()
                                                       Catch ex As Exception
                                                           RdProLog.Write("VOICE P2P audio settings apply", ex)
                                                       End Try
                                                   End Sub)
        Next
    End Sub

End Class
