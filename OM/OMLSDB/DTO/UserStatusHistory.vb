Namespace OMLSDB.DTO

    ''' <summary>A status change of a user.</summary>
    Public Class UserStatusHistory
        Public Property UserID As Long
        Public Property UserName As String
        Public Property Status As String
        Public Property StatusDate As Date
    End Class

End Namespace
