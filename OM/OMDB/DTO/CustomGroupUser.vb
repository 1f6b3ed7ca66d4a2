Namespace OMDB.DTO

    ''' <summary>A contact in a custom group (or a chat room in it, by ChatroomKey).</summary>
    Public Class CustomGroupUser
        Public Property IsActive As Boolean?
        Public Property CustomGroupUserID As Long
        Public Property CustomGroupID As Long
        Public Property GroupName As String
        Public Property ServerUserID As Long
        Public Property ServerCustomGroupId As Long
        Public Property ParentServerCustomGroupId As Long?
        Public Property ChatroomKey As String
    End Class

End Namespace
