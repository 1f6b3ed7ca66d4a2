''' <summary>
''' Gathers settings key names as string constants, usable anywhere a compile-time constant is
''' required. Because the class is Friend, the constants are visible only inside this assembly. Each
''' value spells out its constant's name. The exceptions are LastSyncMessageID and
''' LastSyncActivityMessageID, whose values end with a trailing space. Any key built or compared by
''' hand for those two entries must include that space to match.
''' </summary>
Friend Class UserSettingsType
    Public Const IPRange As String = "IPRange"
    Public Const UserRankUpdatedDate As String = "UserRankUpdatedDate"
    Public Const RightSidePluginName As String = "RightSidePluginName"
    Public Const IsDockRight As String = "IsDockRight"
    Public Const IsExpandRightSidePlugin As String = "IsExpandRightSidePlugin"
    Public Const ChatroomMessageUpdatedDate As String = "ChatroomMessageUpdatedDate"
    Public Const LastSyncMessageID As String = "LastSyncMessageID "
    Public Const LastSyncActivityMessageID As String = "LastSyncActivityMessageID "
    Public Const MessageSoundDevice As String = "MessageSoundDevice"
    Public Const ChatBubbleStyle As String = "ChatBubbleStyle"
    Public Const ChatBubbleSendColor As String = "ChatBubbleSendColor"
    Public Const ChatBubbleReceiveColor As String = "ChatBubbleReceiveColor"
    Public Const ChatBubbleShadow As String = "ChatBubbleShadow"
    Public Const ChatFontFamily As String = "ChatFontFamily"
    Public Const ChatFontSize As String = "ChatFontSize"
    Public Const ChatBubbleFontFamily As String = "ChatBubbleFontFamily"
    Public Const ChatBubbleFontSize As String = "ChatBubbleFontSize"
    Public Const ClientSettingsSyncDate As String = "ClientSettingsSyncDate"
    Public Const PinMessageSyncDate As String = "PinMessageSyncDate"
    Public Const PluginSyncDate As String = "PluginSyncDate"
    Public Const GalleryFilter As String = "GalleryFilter"
End Class
