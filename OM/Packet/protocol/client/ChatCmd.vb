Namespace Packet.protocol.client

    ''' <summary>Command codes (the cmd attribute) of the chatmode requests.</summary>
    Public Enum ChatCmd
        status = 61
    End Enum

End Namespace
