Namespace User
    ''' <summary>
    ''' A chat room the signed-in user belongs to.
    ''' </summary>
    Public Class ChatRoomInfo
        Public Property ChatRoomID As Long
        Public Property ChatRoomKey As String
        Public Property ChatRoomName As String
        Public Property PhotoPath As String
    End Class
End Namespace
