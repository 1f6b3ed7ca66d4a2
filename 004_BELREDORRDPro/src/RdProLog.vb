''' <summary>
''' Tiny diagnostic sink for the BELREDOR.RDPro namespace. It forwards messages,
''' prefixed with "RDPro: ", to the shared Func.LogData helper and never lets
''' a logging failure escape.
''' </summary>
Public NotInheritable Class RdProLog
    Private Sub New()
    End Sub

    Public Shared Sub Write(message As String)
        Try
            OM.Common.Func.LogData("RDPro: " & message)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same prefix as the message-only overload, with the exception handed to LogData alongside it.
    ''' </summary>
    Public Shared Sub Write(message As String, ex As Exception)
        Try
            OM.Common.Func.LogData("RDPro: " & message, ex)
        Catch inner As Exception
        End Try
    End Sub
End Class
