''' <summary>
''' Declares a contract in which every member returns a String built from chat message data such as
''' message IDs, display names, dates, style strings and content, so callers can use any
''' implementation without changing how they put a conversation view together. GetHistoryChat, both
''' group-chat members and GetFileLogHtml also receive a ChatMaster, which an implementation can
''' read state from. Optional parameters default to empty strings, False or zero. Several flags are
''' nullable Boolean, so a caller may pass Nothing, which an implementation has to handle apart from
''' True and False. The interface holds no state and sets no call order.
''' </summary>
Public Interface IChatDesign
    Function GetMessageCSS(displayName As String) As String
    Function GetStyles() As String
    Function GetCommonCSS() As String
    Function GetHistoryChat(ByVal chatForm As ChatMaster, ByVal sameUser As Boolean, ByVal chattime As Date, ByVal userID As Long, type As String, toName As String, fromName As String, Optional msg As String = "", Optional msgID As String = "", Optional filestr As String = "", Optional isUnread As Boolean = False, Optional isEdit As Boolean? = False, Optional isApiNotify As Boolean? = False, Optional apiColor As String = "", Optional apiTitle As String = "", Optional isDelivered As Boolean? = False, Optional isServerDelivered As Boolean? = False, Optional isVoicecall As Boolean? = False, Optional isGroupChatSubject As Boolean = False, Optional fileName As String = "", Optional isRightSideNotify As Boolean = False, Optional msgformat As String = "", Optional replyMessageID As String = "", Optional fileAttachedPath As String = "") As String
    Function GetIncomingMessage(messageID As String, sameUser As Boolean, displayName As String, receivedDate As Date, bulletClass As String, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional forwardMessage As String = "", Optional sealMsg As String = "") As String
    Function GetOutgoingMessage(messageID As String, sameUser As Boolean, displayName As String, sentDate As Date, bulletClass As String, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional forwardMessage As String = "", Optional sealMsg As String = "") As String
    Function GetGroupchatIncomingMessage(ByVal chatForm As ChatMaster, messageID As String, sameUser As Boolean, displayName As String, receivedDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "") As String
    Function GetGroupchatOutgoingMessage(ByVal chatForm As ChatMaster, messageID As String, sameUser As Boolean, displayName As String, sentDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "") As String
    Function GetEditMessage(messageID As String, displayName As String, sentDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "") As String
    Function GetDeleteMessage(messageID As String, displayName As String, sentDate As Date) As String
    Function GetVoiceMessage(content As String, receivedDate As Date) As String
    Function GetFileLogHtml(ByVal chatForm As ChatMaster, ByVal createdTime As Date, ByVal fileName As String, ByVal filePath As String, ByVal fileMode As String, ByVal fromName As String, ByVal fileHash As String, Optional ByVal imageWidth As Long = 0, Optional ByVal imageHeight As Long = 0, Optional ByVal userID As Long = 0, Optional ByVal fileType As String = "", Optional messageID As String = "", Optional ByVal fileID As String = "") As String
    Function GetDateHeaderBox(dt As Date) As String
    Function GetDisplaynameHTML(ByVal displayName As String, ByVal dt As Date) As String
    Function GetToUserDisplaynameHTML(ByVal displayName As String, ByVal dt As Date) As String
    Function AppendFile(ByVal sentDate As Date, ByVal hash As String, ByVal readImg As String, ByVal fileHTML As String) As String
End Interface
