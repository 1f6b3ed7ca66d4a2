Namespace Packet.protocol.stream

    ''' <summary>The stream:features the server sends after the stream header (tempmsg: the server's notice text).</summary>
    Public Class Features
        Inherits Element

        Public Sub New()
            MyBase.New("features")
            Prefix = "stream"
        End Sub

    End Class

End Namespace
