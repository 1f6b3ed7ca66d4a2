Namespace OMDB.DTO

    ''' <summary>The newest message of a chat, as the recent tab shows it.</summary>
    Public Class RecentLog
        Public Property MessageID As String
        Public Property CreatedTime As String
        Public Property FromName As String
        Public Property Type As String
        Public Property Message As String
        Public Property ReplyMessageID As String
        Public Property FileName As String
        Public Property IsFile As Boolean?
        Public Property IsUnread As Boolean?
        Public Property IsEdit As Boolean?
        Public Property IsDelivered As Boolean?
        Public Property IsServerDelivered As Boolean?
        Public Property IsReactedMessage As Boolean?
        Public Property IsVotedMessage As Boolean?
    End Class

End Namespace
