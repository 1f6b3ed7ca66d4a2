''' <summary>
''' What the sessions saw of the agent's one-time consent (UAC) install of its input helper, for
''' the diagnostics in the log.
''' </summary>
Public NotInheritable Class RdProSession
    Private Sub New()
    End Sub

    Private Shared ReadOnly _phases As New List(Of String)()

    ''' <summary>The install phases seen so far, in order, comma-separated.</summary>
    Public Shared ReadOnly Property DevConsentPhasesCsv As String
        Get
            SyncLock _phases
                Return String.Join(",", _phases.ToArray())
            End SyncLock
        End Get
    End Property

    Friend Shared Sub AddDevConsentPhase(phase As String)
        If String.IsNullOrEmpty(phase) Then Return
        SyncLock _phases
            _phases.Add(phase)
        End SyncLock
    End Sub
End Class
