''' <summary>
''' A failure while communicating with the remote-agent process.
''' </summary>
Public Class RdProProbeFailure
    Inherits Exception
    ''' <summary>
    ''' Carries only a message; no inner exception is kept with it.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
