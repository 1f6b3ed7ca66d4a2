''' <summary>
''' The small always-on-top window with the user's own name and status, shown while the
''' "status pop-up" option (SHOW_STATUS_POPUP) is on.
''' </summary>
Public Class PopupStatus
    Inherits Notification

    Public Sub New(userName As String, status As String)
        MyBase.New(userName & " - " & status, 0)
    End Sub

    Public Sub ChangeStatus(userName As String, status As String)
        ChangeNotificationMessage(userName & " - " & status)
    End Sub

End Class
