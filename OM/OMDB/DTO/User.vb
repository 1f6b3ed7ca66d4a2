Namespace OMDB.DTO

    ''' <summary>A known user.</summary>
    Public Class User
        Public Property Status As String
        Public Property ServerUserID As Long
        Public Property UserKey As String
        Public Property DisplayName As String
        Public Property GroupName As String
        Public Property NewGroupName As String
        Public Property UserPhoto As Photo
        Public Property Rank As Integer?
        Public Property IsHidden As Boolean?
        Public Property IsActive As Boolean?
        Public Property PersonalMessage As String
        Public Property ApiPersonalMessage As String
        Public Property DraftMessage As String
        Public Property PinMessage As String
        Public Property SortOrder As Integer

        ''' <summary>The server's user ID (ServerUserID).</summary>
        Public ReadOnly Property UserID As Long
            Get
                Return ServerUserID
            End Get
        End Property
    End Class

End Namespace
