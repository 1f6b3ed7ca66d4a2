Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets

Namespace OMSockets
    ''' <summary>A ClientSocket whose whole link runs over TLS; the server's certificate is taken as it is.</summary>
    Public Class FullSSLClientSocket
        Inherits ClientSocket

        Protected Overrides Function OpenStream(plain As NetworkStream, host As String) As Stream
            Dim ssl As New SslStream(plain, False, Function(sender, cert, chain, errors) True)
            ssl.AuthenticateAsClient(host)
            Return ssl
        End Function
    End Class
End Namespace
