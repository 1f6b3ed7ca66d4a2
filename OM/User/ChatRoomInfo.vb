Namespace User
    ''' <summary>
    ''' A chat room the signed-in user belongs to.
    ''' </summary>
    Public Class ChatRoomInfo
        Public Property ChatRoomID As Long
        Public Property ChatRoomKey As String
        Public Property ChatRoomName As String
        Public Property PhotoPath As String
        ''' <summary>Only admins may write in the room.</summary>
        Public Property AdminOnlyChat As Boolean
        ''' <summary>The linked server the room lives on; 0 for this server.</summary>
        Public Property RemoteServerID As Long
    End Class
End Namespace
