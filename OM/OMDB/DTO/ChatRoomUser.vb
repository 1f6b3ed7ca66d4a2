Namespace OMDB.DTO

    ''' <summary>A member of a chat room; Role "O" owner, "A" admin, "M" member.</summary>
    Public Class ChatRoomUser
        Public Property ChatRoomUserID As Long
        Public Property ChatRoomID As Long
        Public Property ChatRoomKey As String
        Public Property ServerUserID As Long
        Public Property UserId As Long
        Public Property UserDisplayName As String
        Public Property Role As String
        Public Property RemoteServerKey As String
    End Class

End Namespace
