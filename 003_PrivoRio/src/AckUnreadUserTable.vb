''' <summary>The messages of one chat in one monthly log table that wait for the user's acknowledgement.</summary>
Public Class AckUnreadUserTable
    Public Property TableKey As String
    Public ReadOnly Property MessageList As New List(Of UnreadUserMessage)
End Class
