''' <summary>
''' Carries the details read from one selected chat message: its text, sender, IDs and dates, its
''' parent or original message, and flags for file, HTML, forwarded and drive-shared content.
''' </summary>
Public Class SelectMessageArg
    Public Property Content As String
    Public Property DisplayName As String
    Public Property MessageID As String
    Public Property OrgMessageID As String
    Public Property MessageDate As String
    Public Property ParentID As String
    Public Property ParentDate As String
    Public Property ParentName As String
    Public Property IsFile As Boolean
    Public Property IsHtml As Boolean
    Public Property IsValid As Boolean
    Public Property IsForward As Boolean
    Public Property FileDescription As String
    Public Property IsDriveFile As Boolean
    Public Property SharedFileSender As String
    Public Property OrgMessageDate As String
    Public Property CreatedName As String
End Class
