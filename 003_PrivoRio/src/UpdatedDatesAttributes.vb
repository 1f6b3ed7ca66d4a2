''' <summary>
''' Declares three string settings, empty by default, whose keys are the same as three of those in
''' ServerAttributes.
''' </summary>
Class UpdatedDatesAttributes
    <Settings(Type:="UserUpdatedDate")> Public Property UserUpdatedDate As String = String.Empty
    <Settings(Type:="GroupUpdatedDate")> Public Property GroupUpdatedDate As String = String.Empty
    <Settings(Type:="RefreshDate")> Public Property RefreshDate As String = String.Empty
End Class
