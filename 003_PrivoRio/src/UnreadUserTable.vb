''' <summary>The unread messages of one chat that are logged in one monthly log table (TableKey).</summary>
Public Class UnreadUserTable
    Public Property TableKey As String
    Public ReadOnly Property MessageList As New List(Of UnreadUserMessage)
End Class
