''' <summary>One unread (or unacknowledged) message of a chat: its id, whether it is off the record, and when it came.</summary>
Public Class UnreadUserMessage
    Public Property MessageID As String
    Public Property IsOTR As Boolean
    Public Property CreatedTime As Date
End Class
