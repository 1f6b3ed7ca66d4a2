Imports System.Text
Imports OM.OMSockets
Imports OM.Packet.protocol

Namespace OMLS
    ''' <summary>A party on a server link: owns its connection, sends bytes or elements, and gets the stream's parts and the link's events.</summary>
    Public MustInherit Class XUser

        Protected _userConnection As OMConnection

        Public Property Authenticated As Boolean

        Public Sub setConnection(conn As OMConnection)
            _userConnection = conn
            Dim cs = TryCast(conn, ClientSocket)
            If cs IsNot Nothing Then
                AddHandler cs.Received, AddressOf OnReceived
                AddHandler cs.Disconnected, Sub(s, e) onDisconnected(conn, e)
            End If
            Dim xc = TryCast(conn, XmppConnection)
            If xc IsNot Nothing Then xc.User = Me
        End Sub

        Public Sub CloseConnection()
            Authenticated = False
            If _userConnection IsNot Nothing Then _userConnection.CloseConnection()
        End Sub

        Public Overridable Sub Send(b As Byte())
            If _userConnection IsNot Nothing Then _userConnection.Send(b)
        End Sub

        Public Overridable Sub Send(el As Element)
            Send(Encoding.UTF8.GetBytes(el.ToString()))
        End Sub

        Friend Sub StreamStart(sender As OMConnection, e As Node)
            OnStreamStart(sender, e)
        End Sub

        Friend Sub StreamElement(sender As OMConnection, e As Node)
            OnStreamElement(sender, e)
        End Sub

        Friend Sub StreamEnd(sender As OMConnection, e As Node)
            OnStreamEnd(sender, e)
        End Sub

        Friend Sub StreamError(sender As OMConnection, ex As Exception)
            OnStreamError(sender, ex)
        End Sub

        Protected Overridable Sub OnStreamStart(sender As OMConnection, e As Node)
        End Sub

        Protected Overridable Sub OnStreamElement(sender As OMConnection, e As Node)
        End Sub

        Protected Overridable Sub OnStreamEnd(sender As OMConnection, e As Node)
        End Sub

        Protected Overridable Sub OnStreamError(sender As OMConnection, ex As Exception)
        End Sub

        Protected Overridable Sub OnReceived(s As OMConnection, b As Byte())
        End Sub

        Protected Overridable Sub onDisconnected(s As OMConnection, e As EventArgs)
        End Sub

    End Class
End Namespace
