Namespace Packet.protocol.client

    ''' <summary>The type attribute of a message. normal goes without the attribute; CType(4, MessageType) is plugin.</summary>
    Public Enum MessageType
        normal = -1
        [error] = 0
        chat = 1
        groupchat = 2
        headline = 3
        plugin = 4
        command
        response
        notice
        offline_message
        Offline
        Request
        IQ
        message
        chats
        cHeadline
        privateMsg
        cIQStanza
        Typing
        Send
        SealedMessage
        Record
        Receive
        JSON
        Composing
        Admin
        ManageData
        drive
        seal
        [get]
        client
        Subject
        MChat
        GROUP_CHAT
        File
        system
        survey
        superadmin
        secret
        groupvoicechat
        get_cetnralmessage
        chatRoom
        broadcast
        announcement
        announce
        Voice
        USER_CHAT
        Status_History
        Status_Changed
        SingleChat
        Self
        ROOM_CHAT
        RDP_REQ
        PeerMessage
        OTRSingleChat
        OTRGroupChat
        NetPing
        MultiChat
        MetaMessage
        GroupMessage
        Fetch_Chat_Log
    End Enum

End Namespace
