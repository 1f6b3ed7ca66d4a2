''' <summary>
''' Holds a wall notification count reply, with every field, counts included, kept as a string.
''' </summary>
Public Class WallNotificationCountArgs
    Public Property status As String
    Public Property message As String
    Public Property data As WallNotificationCountDataArgs
End Class

Public Class WallNotificationCountDataArgs
    Public Property user_notification_count As String
    Public Property new_post_count As String
End Class
