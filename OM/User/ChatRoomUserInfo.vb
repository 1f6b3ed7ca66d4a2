Namespace User
    ''' <summary>
    ''' One member of a chat room.
    ''' </summary>
    Public Class ChatRoomUserInfo
        Public Property ChatRoomID As Long
        Public Property UserID As Long
        Public Property UserDisplayName As String
    End Class
End Namespace
