Namespace Packet.protocol.client

    Public Enum IqType
        [get]
        [set]
        result
        [error]
    End Enum

End Namespace
