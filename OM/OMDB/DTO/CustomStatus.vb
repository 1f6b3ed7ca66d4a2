Namespace OMDB.DTO

    ''' <summary>A custom status with its auto reply.</summary>
    Public Class CustomStatus
        Public Property CustomStatusID As Long
        Public Property Status As String
        Public Property ReplyMessage As String
        Public Property ChatWindow As String
        Public Property CustomGroupName As String
    End Class

End Namespace
