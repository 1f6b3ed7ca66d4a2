''' <summary>
''' Ids of the received messages, per chat key, that were read while the chat was in view; their
''' bullets turn to read (ChatMaster.ChangeMsgtimeColor) once the orange timer ends.
''' </summary>
Friend NotInheritable Class OrangeMessageCollection

    Private Shared ReadOnly _messages As New Dictionary(Of String, List(Of String))
    Private Shared ReadOnly _lock As New Object

    Public Shared Sub Add(key As String, messageID As String)
        SyncLock _lock
            Dim lst As List(Of String) = Nothing
            If Not _messages.TryGetValue(key, lst) Then
                lst = New List(Of String)
                _messages.Add(key, lst)
            End If
            If Not lst.Contains(messageID) Then lst.Add(messageID)
        End SyncLock
    End Sub

    ''' <summary>Removes the given ids (one or an array) from the chat's list.</summary>
    Public Shared Sub Remove(key As String, ids As IEnumerable(Of String))
        SyncLock _lock
            Dim lst As List(Of String) = Nothing
            If Not _messages.TryGetValue(key, lst) Then Return
            lst.RemoveAll(Function(m) ids.Contains(m))
            If lst.Count = 0 Then _messages.Remove(key)
        End SyncLock
    End Sub

    Public Shared Sub RemoveUser(key As String)
        SyncLock _lock
            _messages.Remove(key)
        End SyncLock
    End Sub

    ''' <summary>A copy of the chat's ids, or Nothing when it has none.</summary>
    Public Shared Function GetOrangeMessages(key As String) As List(Of String)
        SyncLock _lock
            Dim lst As List(Of String) = Nothing
            If Not _messages.TryGetValue(key, lst) Then Return Nothing
            Return New List(Of String)(lst)
        End SyncLock
    End Function

End Class
