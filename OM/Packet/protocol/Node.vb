Namespace Packet.protocol

    ''' <summary>A node of a packet tree: the base of Element, and what the stream hands to StreamStart/StreamElement/StreamEnd.</summary>
    Public Class Node

        Protected _value As String = ""

        Public Property Parent As Element

        Public Overridable Property [Namespace] As String

        Public Overridable Property Value As String
            Get
                Return _value
            End Get
            Set(value As String)
                _value = If(value, "")
            End Set
        End Property

    End Class

End Namespace
