Namespace OMDB.DTO

    ''' <summary>A message ID with its date, asked of the server.</summary>
    Public Class RequestLogDetails
        Public Property MessageID As String
        Public Property CreatedDate As Date
    End Class

End Namespace
