Namespace OMDB.DTO

    ''' <summary>A user-made group of contacts.</summary>
    Public Class CustomGroup
        Public Property CustomGroupID As Long
        Public Property CustomGroupName As String
        Public Property ServerCustomGroupID As Long
        Public Property ParentServerCustomGroupId As Long
        Public Property SortOrder As Integer
        Public Property IsDefault As Boolean?
    End Class

End Namespace
