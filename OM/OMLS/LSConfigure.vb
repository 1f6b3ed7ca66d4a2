Namespace OMLS
    ''' <summary>The admin channel's server and port in use.</summary>
    Public Class LSConfigure
        Public Shared Property ContactServer As String
        Public Shared Property ContactServerPort As String
    End Class
End Namespace
