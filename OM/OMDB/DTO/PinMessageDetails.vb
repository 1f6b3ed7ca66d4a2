Namespace OMDB.DTO

    ''' <summary>A pinned message.</summary>
    Public Class PinMessageDetails
        Public Property MessageID As String
        Public Property Message As String
        Public Property UserID As Long
        Public Property DisplayName As String
        Public Property MessageDate As Date
    End Class

End Namespace
