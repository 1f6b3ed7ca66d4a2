Namespace OMLSDB.DTO

    ''' <summary>A user account of the chat server; Password holds SaltMd5AddSecret of the password, Role A admin, M manager, U user.</summary>
    Public Class User
        Public Property UserID As Long
        Public Property CompanyID As Long
        Public Property DisplayName As String
        Public Property LoginName As String
        Public Property Password As String
        Public Property Email As String
        Public Property GroupId As Long
        Public Property GroupName As String
        Public Property MobilePhone As String
        Public Property Gender As String
        Public Property Role As String
        Public Property Active As Boolean
        Public Property UserKey As String
        Public Property Resource As String
        Public Property CreatedDate As Date
        Public Property LastLoggedIN As Date
        Public Property UserPhoto As Photo
    End Class

End Namespace
