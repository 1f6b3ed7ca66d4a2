''' <summary>
''' The files of received messages that were stored under another name (files received while
''' offline), by message id, until the message's text is changed to the new names (ToDoFileTask).
''' </summary>
Public NotInheritable Class MessageFileCollection

    Private Shared ReadOnly _files As New Dictionary(Of String, List(Of MessageFileInfo))

    Public Shared Sub Add(messageID As String, info As MessageFileInfo)
        SyncLock _files
            If Not _files.ContainsKey(messageID) Then _files(messageID) = New List(Of MessageFileInfo)
            _files(messageID).Add(info)
        End SyncLock
    End Sub

    ''' <summary>Takes the files of a message out of the collection; Nothing when it has none.</summary>
    Public Shared Function DequeueMessageFiles(messageID As String) As List(Of MessageFileInfo)
        SyncLock _files
            Dim list As List(Of MessageFileInfo) = Nothing
            If messageID IsNot Nothing AndAlso _files.TryGetValue(messageID, list) Then _files.Remove(messageID)
            Return list
        End SyncLock
    End Function

End Class
