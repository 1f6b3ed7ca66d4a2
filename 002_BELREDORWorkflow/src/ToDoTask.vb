Imports OM.Packet.protocol.client

''' <summary>
''' Requests waiting for their reply, kept by message id (the reply carries the same id).
''' </summary>
Public Class ToDoTask
    Private Shared ReadOnly _tasks As New Dictionary(Of String, Message)

    Public Shared Sub Add(ByVal id As String, ByVal msg As Message)
        SyncLock _tasks
            _tasks(id) = msg
        End SyncLock
    End Sub

    ''' <summary>The stored request, or Nothing for an unknown id.</summary>
    Public Shared Function GetTask(ByVal id As String) As Message
        SyncLock _tasks
            Dim msg As Message = Nothing
            _tasks.TryGetValue(id, msg)
            Return msg
        End SyncLock
    End Function

    Public Shared Sub Remove(ByVal id As String)
        SyncLock _tasks
            _tasks.Remove(id)
        End SyncLock
    End Sub

    ''' <summary>Drops every waiting request (sign-off).</summary>
    Public Shared Sub Dispose()
        SyncLock _tasks
            _tasks.Clear()
        End SyncLock
    End Sub
End Class
