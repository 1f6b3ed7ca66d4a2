Namespace OMDB.DTO

    ''' <summary>The last read message of a user in a chat room or group chat.</summary>
    Public Class LastChatRoomLog
        Public Property MessageID As String
        Public Property MessageIDs As String
        Public Property DisplayName As String
        Public Property UserID As Long
        Public Property GroupChatKey As String
        Public Property TableName As String
        Public Property Type As String
        Public Property ReadDate As Date
        Public Property TillDate As Date
        Public Property MessageCount As Integer
    End Class

End Namespace
