Namespace OMDB.DTO

    ''' <summary>The key fields of a starred message.</summary>
    Public Class LimitedStarredMessages
        Public Property MessageID As String
        Public Property CreatedTime As Date
        Public Property UserID As Long
        Public Property GroupchatKey As String
    End Class

End Namespace
