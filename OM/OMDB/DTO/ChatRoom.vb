Namespace OMDB.DTO

    ''' <summary>A chat room the user belongs to.</summary>
    Public Class ChatRoom
        Public Property ChatRoomUsersCount As Integer
        Public Property ChatRoomID As Long
        Public Property ChatRoomName As String
        Public Property ChatRoomKey As String
        Public Property NewChatRoomName As String
        Public Property NewChatRoomKey As String
        Public Property PhotoKey As String
        Public Property AdminOnlyChat As Boolean?
        Public Property LeaveRoom As Boolean?
        Public Property ChatRoomNotification As Boolean?
        Public Property IsActive As Boolean?
        Public Property IsRemoteServer As Boolean?
        Public Property RemoteServerID As Long?
        Public Property LastMessageDate As Date?
        Public Property LastMessageId As String
        Public Property UpdatedDate As Date?
        Public Property DraftMessage As String
        Public Property PinMessage As String

        Public ReadOnly Property GetRoomName As String
            Get
                Return ChatRoomName
            End Get
        End Property

        Public ReadOnly Property GetRoomKey As String
            Get
                Return ChatRoomKey
            End Get
        End Property
    End Class

End Namespace
