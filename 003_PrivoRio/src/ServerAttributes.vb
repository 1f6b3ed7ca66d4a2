''' <summary>
''' Declares server-related settings: two Boolean switches that start False, and four strings that
''' start empty. The UserUpdatedDate, GroupUpdatedDate and RefreshDate keys are the same ones that
''' UpdatedDatesAttributes declares.
''' </summary>
Class ServerAttributes
    <Settings(Type:="ServerLessCommunication")> Public Property ServerLessCommunication As Boolean = False
    <Settings(Type:="PreviousGroupChatMessage")> Public Property PreviousGroupChatMessage As Boolean = False
    <Settings(Type:="UserUpdatedDate")> Public Property UserUpdatedDate As String = String.Empty
    <Settings(Type:="GroupUpdatedDate")> Public Property GroupUpdatedDate As String = String.Empty
    <Settings(Type:="RefreshDate")> Public Property RefreshDate As String = String.Empty
    <Settings(Type:="ServerVersion")> Public Property ServerVersion As String = String.Empty
End Class
