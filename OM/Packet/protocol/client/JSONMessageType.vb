Namespace Packet.protocol.client

    ''' <summary>Command codes (the cmd attribute) of JSON messages.</summary>
    Public Enum JSONMessageType
        PinMessage = 192
    End Enum

End Namespace
