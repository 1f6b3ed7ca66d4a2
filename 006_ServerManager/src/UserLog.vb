''' <summary>The user log window opened from Tools.</summary>
Public Class UserLog
    Inherits Form

    Public Sub New()
        Text = "User Log"
        StartPosition = FormStartPosition.CenterParent
    End Sub

End Class
