Namespace Packet.protocol.x

    ''' <summary>Delayed delivery (urn:xmpp:delay): when the server first stored the message.</summary>
    Public Class Delay
        Inherits Element

        Public Const Uri As String = "urn:xmpp:delay"

        Public Sub New()
            MyBase.New("delay", Uri)
        End Sub

        Public Property Stamp As DateTime
            Get
                Return util.Time.ISO_8601Date(GetAttribute("stamp"))
            End Get
            Set(value As DateTime)
                SetAttribute("stamp", util.Time.ISO_8601Date(value))
            End Set
        End Property

        Public Property From As Jid
            Get
                Dim v = GetAttribute("from")
                Return If(v Is Nothing, Nothing, New Jid(v))
            End Get
            Set(value As Jid)
                SetAttribute("from", value)
            End Set
        End Property

    End Class

End Namespace
