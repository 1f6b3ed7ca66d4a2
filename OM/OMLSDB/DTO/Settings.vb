Namespace OMLSDB.DTO

    ''' <summary>A server setting of a company by Type (LP, SP, ST, US, SE, CV...).</summary>
    Public Class Settings
        Public Property CompanyID As Long
        Public Property Type As String
        Public Property Value As String
    End Class

End Namespace
