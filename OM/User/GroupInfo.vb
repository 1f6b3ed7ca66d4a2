Namespace User
    ''' <summary>
    ''' A department (or custom group) of the user list with its member counts.
    ''' </summary>
    Public Class GroupInfo
        Public Property Groupname As String
        Public Property UsersCount As Integer
        Public Property UsersListCount As Integer
        Public Property OfflineUsersListCount As Integer
        Public Property IsCustomGroup As Boolean
    End Class
End Namespace
