Namespace OMLSDB.DTO

    ''' <summary>A group that a group's filter grants or denies.</summary>
    Public Class GroupRestriction
        Public Property GroupID As Long
        Public Property RestrictionGroupID As Long
        Public Property DisplayName As String
    End Class

End Namespace
