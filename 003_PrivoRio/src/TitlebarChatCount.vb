''' <summary>
''' The chats whose unread messages are counted in the main window's task-bar title; a chat is
''' replaced (dropped from the count) once it is read.
''' </summary>
Friend NotInheritable Class TitlebarChatCount

    Private Shared ReadOnly _keys As New HashSet(Of String)
    Private Shared ReadOnly _lock As New Object

    Public Shared Function CheckUserExists(key As String) As Boolean
        SyncLock _lock
            Return key IsNot Nothing AndAlso _keys.Contains(key)
        End SyncLock
    End Function

    Public Shared Sub AddUser(key As String)
        SyncLock _lock
            If key IsNot Nothing Then _keys.Add(key)
        End SyncLock
    End Sub

    Public Shared Sub ReplaceUser(key As String)
        SyncLock _lock
            _keys.Remove(key)
        End SyncLock
    End Sub

End Class
