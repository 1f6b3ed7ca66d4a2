Namespace OMLS.OMClientSockets
    ''' <summary>The socket ServerManager opens to the chat server's admin channel.</summary>
    Public Class XmppClientSocket
        Inherits OMSockets.XmppConnection
    End Class
End Namespace
