Namespace OMLSDB.DTO

    ''' <summary>A chat room of the server.</summary>
    Public Class ChatRoom
        Public Property ChatRoomID As Long
        Public Property CompanyID As Long
        Public Property RoomName As String
        Public Property RoomKey As String
        Public Property OwnerName As String
        Public Property UserCount As Integer
        Public Property UpdatedDate As Date?
        Public Property ChatRoomUserList As List(Of ChatRoomUser)
    End Class

End Namespace
