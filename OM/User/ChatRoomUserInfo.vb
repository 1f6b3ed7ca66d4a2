Namespace User
    ''' <summary>
    ''' One member of a chat room: the member's server user id and display name.
    ''' </summary>
    Public Class ChatRoomUserInfo
        Public Property ServerUserID As Long
        Public Property UserDisplayName As String
    End Class
End Namespace
