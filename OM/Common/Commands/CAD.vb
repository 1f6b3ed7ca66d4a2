Namespace Common.Commands

    ''' <summary>
    ''' The command codes a message carries in its "cmd" (or "cmd2") attribute for the requests the client,
    ''' the plug-ins and the server exchange. None (0) is "no command".
    ''' </summary>
    Public Enum CAD
        None = 0
        REPORT = 144
        SearchUserChatRoom = 171
        SetMessageIsReadMulti = 172
        Acknowledgement = 173
        RemoveChatRoomUsers = 174
        Attention = 175
        ListSharedFile = 176
        GetDriveFiles = 177
        RB_VIDEO_CALL = 178
        RB_DESKTOP_SHARE_SUBSCRIPTION = 179
        ''' <summary>The server's web plug-ins (Output Wall...) of the user and the Wall's token (ServerPluginServices).</summary>
        ServerPlugins = 180
        ''' <summary>The company's client settings, saved in ServerManager: the sign-in fields again, NUL-separated.</summary>
        ClientSettings = 198
    End Enum

End Namespace
