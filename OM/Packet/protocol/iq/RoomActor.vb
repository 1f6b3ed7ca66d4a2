Namespace Packet.protocol.iq

    ''' <summary>Who removed or changed a room member (the actor child of an item).</summary>
    Public Class RoomActor
        Inherits Element

        Public Sub New()
            MyBase.New("actor")
        End Sub

        Public Property Jid As Jid
            Get
                Dim v = GetAttribute("jid")
                Return If(v Is Nothing, Nothing, New Jid(v))
            End Get
            Set(value As Jid)
                SetAttribute("jid", value)
            End Set
        End Property

    End Class

End Namespace
