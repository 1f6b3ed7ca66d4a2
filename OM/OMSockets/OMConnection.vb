Namespace OMSockets
    ''' <summary>One open connection to a server; the sender of the data it receives.</summary>
    Public MustInherit Class OMConnection
        Public MustOverride Sub Send(b As Byte())
        Public MustOverride Sub CloseConnection()
    End Class
End Namespace
