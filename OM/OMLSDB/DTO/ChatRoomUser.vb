Namespace OMLSDB.DTO

    ''' <summary>A member of a chat room; Role "O" owner, "A" admin, "M" member.</summary>
    Public Class ChatRoomUser
        Public Property ChatRoomID As Long
        Public Property UserID As Long?
        Public Property UserKey As String
        Public Property Role As String
        Public Property UserDisplayName As String
    End Class

End Namespace
