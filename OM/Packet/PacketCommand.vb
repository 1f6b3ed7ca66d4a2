Namespace Packet

    ''' <summary>Command codes (the cmd attribute) of device, OTR and group-chat requests.</summary>
    Public Enum PacketCommand
        GET_ACTIVE_GC_USER_LIST = 181
        MOBILE_ORIGIN = 182
        GET_ACTIVE_OTR_USER_LIST = 183
        RECEIVE_ACTIVE_OTR_USER_LIST = 184
        DO_ALL_DEVICE_SIGN_OUT = 185
        GROUP_CHAT_PREVIOUS_LOGS_CHECKING = 186
    End Enum

End Namespace
