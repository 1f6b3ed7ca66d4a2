Namespace OMDB.DTO

    ''' <summary>The last acknowledged message of a one-to-one chat.</summary>
    Public Class LastSingleChatAckLog
        Public Property MessageID As String
        Public Property ReadDate As Date
        Public Property DisplayName As String
        Public Property UserID As Long
        Public Property TableName As String
    End Class

End Namespace
