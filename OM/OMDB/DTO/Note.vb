Namespace OMDB.DTO

    ''' <summary>A note saved from a chat message.</summary>
    Public Class Note
        Public Property MessageID As String
        Public Property IsDeleted As Boolean?
    End Class

End Namespace
