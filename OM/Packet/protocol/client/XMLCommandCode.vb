Namespace Packet.protocol.client

    ''' <summary>Command codes (the cmd attribute) of chat and drive requests.</summary>
    Public Enum XMLCommandCode
        RequestDriveFileVersionKeyForDownload = 62
        ListOfUsersReadMessage = 63
    End Enum

End Namespace
