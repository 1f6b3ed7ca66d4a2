Namespace OMLSDB.DTO

    ''' <summary>An API key with its permission codes ("UC,UU,...").</summary>
    Public Class API
        Public Property ApikeyID As Long
        Public Property CompanyID As Long
        Public Property Apikey As String
        Public Property Name As String
        Public Property Comments As String
        Public Property Permissions As String
    End Class

End Namespace
