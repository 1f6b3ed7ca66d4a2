Namespace OMDB.DTO

    ''' <summary>A member of a group chat.</summary>
    Public Class GroupChatUser
        Public Property CreatedDate As Date
        Public Property GroupChatKey As String
        Public Property UserID As Long
        Public Property DisplayName As String
        Public Property IsOwner As Boolean?
    End Class

End Namespace
