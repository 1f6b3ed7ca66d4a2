Namespace OMDB.DTO

    ''' <summary>A group chat (several users, one key).</summary>
    Public Class GroupChat
        Public Property GroupChatKey As String
        Public Property Title As String
        Public Property IsExit As Boolean?
        Public Property IsNotification As Boolean?
        Public Property IsRSSingleChat As Boolean?
        Public Property RemoteServerID As Long?
        Public Property CreatedDate As Date
    End Class

End Namespace
