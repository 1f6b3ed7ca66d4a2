Namespace OMDB.DTO

    ''' <summary>Who read or got a message, when.</summary>
    Public Class ActivityLog
        Public Property MessageID As String
        Public Property UserID As Long
        Public Property DisplayName As String
        Public Property GroupChatKey As String
        Public Property Type As String
        Public Property UpdatedDate As Date
    End Class

End Namespace
