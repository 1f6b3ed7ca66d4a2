''' <summary>
''' Identifies one unread message by ID and marks whether it is a file.
''' </summary>
Public Class UnreadMessageArg
    Public MessageID As String
    Public IsFile As Boolean
End Class
