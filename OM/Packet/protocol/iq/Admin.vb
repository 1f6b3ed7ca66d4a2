Namespace Packet.protocol.iq

    ''' <summary>The muc#admin query: room member changes.</summary>
    Public Class Admin
        Inherits Element

        Public Const Uri As String = "http://jabber.org/protocol/muc#admin"

        Public Sub New()
            MyBase.New("query", Uri)
        End Sub

        Public Sub AddItem(item As AdminItem)
            AddChild(item)
        End Sub

    End Class

End Namespace
