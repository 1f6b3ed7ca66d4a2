Namespace OMSockets
    ''' <summary>One open connection to a server; the sender of the data it receives.</summary>
    Public MustInherit Class OMConnection
        ''' <summary>Set once the server has accepted the link; data then counts as signed-in traffic.</summary>
        Public Property Authenticated As Boolean
        Public MustOverride Sub Send(b As Byte())
        Public MustOverride Sub CloseConnection()
    End Class
End Namespace
