Namespace OMDB.DTO

    ''' <summary>When a sent message was read.</summary>
    Public Class SentMessageActivityLog
        Public Property MessageID As String
        Public Property ReadDate As Date
        Public Property UserID As Long
        Public Property DisplayName As String
        Public Property Type As String
    End Class

End Namespace
