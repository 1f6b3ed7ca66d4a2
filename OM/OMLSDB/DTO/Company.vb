Namespace OMLSDB.DTO

    ''' <summary>The company the server runs for.</summary>
    Public Class Company
        Public Property CompanyID As Long
        Public Property CompanyName As String
        Public Property LinkserverRegistrationID As String
    End Class

End Namespace
