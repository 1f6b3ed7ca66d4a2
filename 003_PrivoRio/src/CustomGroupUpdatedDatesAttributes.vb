''' <summary>
''' Declares two string settings, both empty by default, under the CustomGroupUpdatedDate and
''' CustomGroupRefreshDate keys.
''' </summary>
Class CustomGroupUpdatedDatesAttributes
    <Settings(Type:="CustomGroupUpdatedDate")> Public Property UpdatedDate As String = String.Empty
    <Settings(Type:="CustomGroupRefreshDate")> Public Property RefreshDate As String = String.Empty
End Class
