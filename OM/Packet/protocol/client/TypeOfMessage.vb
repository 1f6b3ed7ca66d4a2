Namespace Packet.protocol.client

    ''' <summary>Message type codes (the mt attribute).</summary>
    Public Enum TypeOfMessage
        Chat = 2
        Drive = 14
    End Enum

End Namespace
