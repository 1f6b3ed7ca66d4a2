Namespace Packet.protocol.iq

    ''' <summary>The pubsub child of an iq (http://jabber.org/protocol/pubsub).</summary>
    Public Class Pubsub
        Inherits Element

        Public Const Uri As String = "http://jabber.org/protocol/pubsub"

        Public Sub New()
            MyBase.New("pubsub", Uri)
        End Sub

    End Class

End Namespace
