Namespace Packet.protocol.client

    ''' <summary>Command codes (the cmd attribute) of the mt 5 requests to the server.</summary>
    Public Enum IQSubTypeCommand
        SyncClientSettings = 60
    End Enum

End Namespace
