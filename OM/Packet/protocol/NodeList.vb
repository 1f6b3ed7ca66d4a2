Namespace Packet.protocol

    ''' <summary>The child elements of an Element.</summary>
    Public Class NodeList
        Inherits List(Of Node)

        Public ReadOnly Property Length As Integer
            Get
                Return Count
            End Get
        End Property

    End Class

End Namespace
