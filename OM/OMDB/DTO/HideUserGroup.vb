Namespace OMDB.DTO

    ''' <summary>A group whose users are hidden.</summary>
    Public Class HideUserGroup
        Public Property HideUserGroupID As Long
        Public Property GroupName As String
        Public Property UserID As Long
    End Class

End Namespace
