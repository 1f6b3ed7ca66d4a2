Namespace OMDB.DTO

    ''' <summary>Message IDs read while offline, to be told to the server.</summary>
    Public Class OfflineReadMessageIds
        Public Property MessageID As String
        Public Property UserID As Long
        Public Property GroupChatKey As String
        Public Property IsChatRoom As Boolean?
        Public Property IsGroupChat As Boolean?
        Public Property CreatedDate As Date
        Public Property TableName As String
        Public Property MessageReadDate As Date
        Public Property Type As String
        Public Property IsAcknowledged As Boolean?
        Public Property IsAcknowledge As Boolean?
    End Class

End Namespace
