Namespace Packet.protocol.client

    ''' <summary>The type attribute of a message. normal goes without the attribute; CType(4, MessageType) is normal (= plugin).</summary>
    Public Enum MessageType
        ' The code sends plain requests and call signals as type 4 and reads them with the untyped ones.
        normal = 4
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
        ' The client names one-to-one and group messages both ways (Message/chat, GroupMessage/groupchat).
        message = chat
        chats = 13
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
        ' The central-log (sign-in sync) request's mt, the chat-log mode (MessageModeType.old_chat_log).
        get_cetnralmessage = 15
        chatRoom = 39
        broadcast
        announcement
        announce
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
        GroupMessage = groupchat
        Fetch_Chat_Log = 57
        ' The one-to-one voice and video handlers read untyped call signals (accepts, cancels) by these names.
        groupvoicechat = normal
        Voice = normal
    End Enum

End Namespace
