Namespace OMLSDB.DTO

    ''' <summary>A user group; FilterType "GG" grants, "DG" denies the RestrictionGroups.</summary>
    Public Class Group
        Public Property GroupID As Long
        Public Property CompanyID As Long
        Public Property GroupName As String
        Public Property FilterType As String
        Public Property BlockFile As Boolean?
        Public Property RestrictionGroups As List(Of GroupRestriction)
    End Class

End Namespace
