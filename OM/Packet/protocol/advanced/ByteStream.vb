Namespace Packet.protocol.advanced

    ''' <summary>The bytestreams query (http://jabber.org/protocol/bytestreams); Sid names the transfer.</summary>
    Public Class ByteStream
        Inherits Element

        Public Const Uri As String = "http://jabber.org/protocol/bytestreams"

        Public Sub New()
            MyBase.New("query", Uri)
        End Sub

        Public Property Sid As String
            Get
                Return GetAttribute("sid")
            End Get
            Set(value As String)
                SetAttribute("sid", value)
            End Set
        End Property

    End Class

End Namespace
