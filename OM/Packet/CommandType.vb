Namespace Packet

    ''' <summary>Command codes (the cmd attribute) of group-chat and file requests to the server.</summary>
    Public Enum CommandType
        GetGroupChatUsers = 187
        InviteGroupChatUsers = 188
        DownloadFileRequest = 189
        DownloadFileResponse = 190
        GroupChat = 191
    End Enum

End Namespace
