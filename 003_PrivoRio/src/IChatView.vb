''' <summary>
''' Declares what a chat view style must supply to the chat windows and the log viewer: CSS and
''' script text; String fragments for incoming, outgoing, group-chat, edited, deleted, voice,
''' notification and file messages; bullets, acknowledgement and seal markers, date headers and
''' display names. It also declares context-menu, edit, delete and copy helpers that work on live
''' browser elements. Most members return a String built from the arguments passed in, and a
''' separate set of ViewLog members produces the same kinds of fragments for the log viewer.
''' </summary>
Public Interface IChatView
    Function GetDefaultFontColor() As String

    ''' <summary>
    ''' The bullet getters take optional title and cssClass strings, so a bare call is valid.
    ''' </summary>
    Function GetBulletImage(Optional ByVal title As String = "", Optional ByVal cssClass As String = "") As String

    Function GetAcknowledgementBulletImage(Optional ByVal cssClass As String = "") As String

    Function GetStarredMessage(ByVal messageID As String, Optional ByVal cssClass As String = "") As String


    Function GetMessageCSS(ByVal displayName As String) As String

    Function GetStyles() As String


    Function GetViewlogStyles() As String

    Function GetJS(Optional ByVal isViewLog As Boolean = False) As String

    ''' <summary>
    ''' style has no As clause, so it is typed Object and any value is accepted at compile time.
    ''' </summary>
    Function GetChatStyles(ByVal style) As String

    Function IsEditableFontStyle() As Boolean

    ''' <summary>
    ''' GetSealMessage works from a message ID alone, whereas GetSealedStyle takes an existing
    ''' styles string and returns a String derived from it.
    ''' </summary>
    Function GetSealMessage(ByVal messageID As String) As String

    Function GetSealedStyle(ByVal styles As String) As String

    Function GetGroupChatDefaultMessageStatus() As String

    Function IsShowFontIconInChatToolbar() As Boolean

    Function GetCommonCSS() As String

    Function GetThemeCSS() As String

    ''' <summary>
    ''' This function has no As clause, so its result is Object. Every parameter is optional, and
    ''' msgDt defaults to a fixed date literal because an Optional DateTime needs a constant.
    ''' </summary>
    Function GetBubbleBulletMessage(Optional ByVal messageID As String = "", Optional ByVal bulletClass As String = "", Optional ByVal bulletStyle As String = "", Optional ByVal readImg As String = "", Optional ByVal bubbleParentClass As String = "", Optional ByVal isChatRoom As Boolean = False, Optional ByVal msgDt As DateTime = #1/1/1900#, Optional chatKey As String = "", Optional displayName As String = "", Optional ByVal isGroupChat As Boolean = False)

    ''' <summary>
    ''' Unlike the bubble version, messageID, readImg and bulletClass are required here and the
    ''' result is typed String. readImg also comes before bulletClass here but after it in the
    ''' bubble version, so positional calls cannot be moved between the two unchanged.
    ''' </summary>
    Function GetBulletMessage(ByVal messageID As String, ByVal readImg As String, ByVal bulletClass As String, Optional ByVal bulletStyle As String = "", Optional ByVal isChatRoom As Boolean = False, Optional ByVal msgDt As DateTime = #1/1/1900#, Optional chatKey As String = "", Optional displayName As String = "", Optional ByVal isGroupChat As Boolean = False) As String


    ''' <summary>
    ''' The two Ack bullet getters and GetAckButton also lack an As clause and return Object. They
    ''' take the ExtendsChatArgs and a tableName, which the plain bullet getters do not.
    ''' </summary>
    Function GetAckBubbleBulletMessage(xArg As ExtendsChatArgs, ByVal messageID As String, ByVal ackImg As String, ByVal tableName As String, Optional ByVal className As String = "", Optional ByVal isGroupChat As Boolean = False, Optional ByVal displayName As String = "", Optional ByVal ackUsers As String = "")

    Function GetAckBulletMessage(xArg As ExtendsChatArgs, ByVal messageID As String, ByVal ackImg As String, ByVal tableName As String, Optional ByVal className As String = "", Optional ByVal isGroupChat As Boolean = False, Optional ByVal displayName As String = "", Optional ByVal ackUsers As String = "")

    Function GetAckButton(xArg As ExtendsChatArgs, ByVal messageID As String, ByVal tableName As String)

    ''' <summary>
    ''' Several flags are Boolean? defaulting to False, so Nothing is also a legal argument for
    ''' them. jMessage is Optional ByRef, so a JsonMessage variable passed there sees any value the
    ''' implementer assigns.
    ''' </summary>
    Function GetHistoryChat(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal sameUser As Boolean, ByVal chattime As DateTime, ByVal userID As Long, ByVal type As String, ByVal toName As String, ByVal fromName As String, Optional ByVal msg As String = "", Optional ByVal msgID As String = "", Optional ByVal filestr As String = "", Optional ByVal isUnread As Boolean = False, Optional ByVal isEdit As Boolean? = False, Optional ByVal isApiNotify As Boolean? = False, Optional ByVal apiColor As String = "", Optional ByVal apiTitle As String = "", Optional ByVal isDelivered As Boolean? = False, Optional ByVal isServerDelivered As Boolean? = False, Optional ByVal isVoicecall As Boolean? = False, Optional ByVal isGroupChatSubject As Boolean = False, Optional ByVal fileName As String = "", Optional ByVal isRightSideNotify As Boolean = False, Optional ByVal msgformat As String = "", Optional ByVal replyMessageID As String = "", Optional ByVal fileAttachedPath As String = "", Optional ByVal isAcknowledgement As Boolean? = False, Optional ByVal ackUsers As String = "", Optional ByVal isAcknowledged As Boolean? = False, Optional ByRef jMessage As OM.Common.JsonMessage = Nothing, Optional isPluginFile As Boolean = False, Optional ByVal fileDescription As String = "", Optional isHtml As Boolean = False, Optional ByVal fileMode As String = "", Optional ByVal remoteServerID As Long = 0, Optional reactedUsers As String = "", Optional votedUsers As String = "") As String

    ''' <summary>
    ''' The gallery version keeps the GetHistoryChat parameter list, including votedUsers, but has
    ''' no fileMode or reactedUsers.
    ''' </summary>
    Function GetGalleryHistoryChat(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal sameUser As Boolean, ByVal chattime As DateTime, ByVal userID As Long, ByVal type As String, ByVal toName As String, ByVal fromName As String, Optional ByVal msg As String = "", Optional ByVal msgID As String = "", Optional ByVal filestr As String = "", Optional ByVal isUnread As Boolean = False, Optional ByVal isEdit As Boolean? = False, Optional ByVal isApiNotify As Boolean? = False, Optional ByVal apiColor As String = "", Optional ByVal apiTitle As String = "", Optional ByVal isDelivered As Boolean? = False, Optional ByVal isServerDelivered As Boolean? = False, Optional ByVal isVoicecall As Boolean? = False, Optional ByVal isGroupChatSubject As Boolean = False, Optional ByVal fileName As String = "", Optional ByVal isRightSideNotify As Boolean = False, Optional ByVal msgformat As String = "", Optional ByVal replyMessageID As String = "", Optional ByVal fileAttachedPath As String = "", Optional ByVal isAcknowledgement As Boolean? = False, Optional ByVal ackUsers As String = "", Optional ByVal isAcknowledged As Boolean? = False, Optional ByRef jMessage As OM.Common.JsonMessage = Nothing, Optional isPluginFile As Boolean = False, Optional ByVal fileDescription As String = "", Optional isHtml As Boolean = False, Optional ByVal remoteServerID As Long = 0, Optional votedUsers As String = "") As String

    ''' <summary>
    ''' GetIncomingMessage and GetOutgoingMessage share one parameter list and differ only in the
    ''' date name (receivedDate versus sentDate), so a caller can switch direction without
    ''' reordering arguments.
    ''' </summary>
    Function GetIncomingMessage(xArg As ExtendsChatArgs, ByVal messageID As String, ByVal sameUser As Boolean, ByVal displayName As String, ByVal receivedDate As DateTime, ByVal bulletClass As String, ByVal bulletStyle As String, ByVal readImg As String, ByVal textStyle As String, ByVal content As String, Optional ByVal replyMessage As String = "", Optional ByVal forwardMessage As String = "", Optional ByVal sealMsg As String = "", Optional ByVal ackMessage As String = "", Optional ByVal isRTLLanguage As Boolean = False, Optional ByVal fileDescription As String = "", Optional customCss As String = "", Optional replyMessageID As String = "") As String

    Function GetOutgoingMessage(xArg As ExtendsChatArgs, ByVal messageID As String, ByVal sameUser As Boolean, ByVal displayName As String, ByVal sentDate As DateTime, ByVal bulletClass As String, ByVal bulletStyle As String, ByVal readImg As String, ByVal textStyle As String, ByVal content As String, Optional ByVal replyMessage As String = "", Optional ByVal forwardMessage As String = "", Optional ByVal sealMsg As String = "", Optional ByVal ackMessage As String = "", Optional ByVal isRTLLanguage As Boolean = False, Optional ByVal fileDescription As String = "", Optional customCss As String = "", Optional replyMessageID As String = "") As String

    ''' <summary>
    ''' The group-chat variants add the ChatMaster and drop bulletClass and sealMsg; the outgoing
    ''' one also has no forwardMessage.
    ''' </summary>
    Function GetGroupchatIncomingMessage(chatForm As ChatMaster, xArg As ExtendsChatArgs, ByVal messageID As String, ByVal sameUser As Boolean, ByVal displayName As String, ByVal receivedDate As DateTime, ByVal bulletStyle As String, ByVal readImg As String, ByVal textStyle As String, ByVal content As String, Optional ByVal replyMessage As String = "", Optional ByVal forwardMessage As String = "", Optional ByVal ackMessage As String = "", Optional ByVal isRTLLanguage As Boolean = False, Optional ByVal fileDescription As String = "", Optional customCss As String = "", Optional replyMessageID As String = "") As String

    Function GetGroupchatOutgoingMessage(chatForm As ChatMaster, xArg As ExtendsChatArgs, ByVal messageID As String, ByVal sameUser As Boolean, ByVal displayName As String, ByVal sentDate As DateTime, ByVal bulletStyle As String, ByVal readImg As String, ByVal textStyle As String, ByVal content As String, Optional ByVal replyMessage As String = "", Optional ByVal ackMessage As String = "", Optional ByVal isRTLLanguage As Boolean = False, Optional ByVal fileDescription As String = "", Optional customCss As String = "", Optional replyMessageID As String = "") As String

    ''' <summary>
    ''' isChatRoom defaults False and chatKey is optional, so a one-to-one edit needs only the first
    ''' seven arguments.
    ''' </summary>
    Function GetEditMessage(ByVal messageID As String, ByVal displayName As String, ByVal sentDate As DateTime, ByVal bulletStyle As String, ByVal readImg As String, ByVal textStyle As String, ByVal content As String, Optional replyMessage As String = "", Optional isChatRoom As Boolean = False, Optional chatKey As String = "") As String

    Function GetDeleteMessage(ByVal messageID As String, ByVal displayName As String, ByVal sentDate As DateTime) As String

    Function GetVoiceMessage(ByVal content As String, ByVal receivedDate As DateTime) As String


    Function GetNotificationMessage(ByVal bgID As String, ByVal content As String, ByVal receivedDate As DateTime) As String

    ''' <summary>
    ''' imageWidth, imageHeight and userID are Long values defaulting to 0, and alwaysFileDownload
    ''' defaults False.
    ''' </summary>
    Function GetFileLogHtml(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal createdTime As DateTime, ByVal fileName As String,
                                   ByVal filePath As String, ByVal fileMode As String, ByVal fromName As String, ByVal fileHash As String, Optional ByVal imageWidth As Long = 0, Optional ByVal imageHeight As Long = 0, Optional ByVal userID As Long = 0, Optional ByVal fileType As String = "", Optional ByVal messageID As String = "", Optional ByVal fileID As String = "", Optional ByVal parentKey As String = "", Optional ByVal alwaysFileDownload As Boolean = False, Optional ByVal errorMessage As String = "") As String


    Function GetDateHeaderBox(ByVal dt As DateTime) As String

    ''' <summary>
    ''' The two GetToUserDisplaynameHTML overloads are chosen by position. (name, date) binds to the
    ''' first and (myName, name, date) to the second, since the second argument is a DateTime in one
    ''' and a String in the other.
    ''' </summary>
    Function GetDisplaynameHTML(ByVal displayName As String, ByVal dt As DateTime, Optional ByVal userColor As String = "") As String

    Function GetToUserDisplaynameHTML(ByVal displayName As String, ByVal dt As DateTime, Optional ByVal userColor As String = "") As String

    Function GetToUserDisplaynameHTML(ByVal myName As String, ByVal displayName As String, ByVal dt As DateTime, Optional ByVal userColor As String = "") As String

    ''' <summary>
    ''' xArg is Optional with default Nothing here, whereas the message builders above require it.
    ''' </summary>
    Function AppendFile(ByVal sentDate As DateTime, ByVal hash As String, ByVal readImg As String, ByVal fileHTML As String, ByVal sameUser As Boolean, ByVal fileDescription As String, Optional ByVal isChatRoom As Boolean = False, Optional ByVal msgDt As DateTime = #1/1/1900#, Optional xArg As ExtendsChatArgs = Nothing, Optional replyMessageID As String = "") As String

    ''' <summary>
    ''' Besides the Boolean result, messageID and isPinMessage are ByRef, so values the implementer
    ''' assigns reach the caller's variables; pEvtObj is an MSHTML event object.
    ''' </summary>
    Function ShowCURDMenu(chatForm As ChatMaster, pEvtObj As mshtml.IHTMLEventObj, ByRef messageID As String, ByRef isPinMessage As Boolean) As Boolean

    ''' <summary>
    ''' The view-log counterpart takes frmViewLog instead of ChatMaster and returns only messageID
    ''' by reference.
    ''' </summary>
    Function ShowViewLogCURDMenu(vlog As PrivoRio.frmViewLog, pEvtObj As mshtml.IHTMLEventObj, ByRef messageID As String) As Boolean

    Sub EditLastMessage(xArg As ExtendsChatArgs, chatForm As ChatMaster, element As HtmlElement)

    ''' <summary>
    ''' Besides the Boolean result, it reports through ByRef messageID, deleteID and deleteInDb, and
    ''' through tableName when supplied; the caller reads those back from its own variables.
    ''' </summary>
    Function DeleteMessage(xArg As ExtendsChatArgs, chatForm As ChatMaster, activeElement As HtmlElement, ByRef messageID As String, ByRef deleteID As String, ByRef deleteInDb As Boolean, Optional ByRef tableName As String = "") As Boolean

    Function IsMatchCss(ByVal cssName As String) As Boolean

    Function GetLastMessageElement(chatForm As ChatMaster, xArg As ExtendsChatArgs) As HtmlElement

    ''' <summary>
    ''' wantThemeColor defaults True for both the reply and forward colours, and both return
    ''' ReplyMessageColorArguments.
    ''' </summary>
    Function GetReplyMessageColor(Optional ByVal wantThemeColor As Boolean = True) As ReplyMessageColorArguments

    Function GetForwardMessageColor(Optional ByVal wantThemeColor As Boolean = True) As ReplyMessageColorArguments

    Function GetViewLogDateHeaderBox(ByVal dt As DateTime) As String

    Function GetViewLogSearchDateHeaderBox(ByVal dt As DateTime) As String


    ''' <summary>
    ''' Takes a chat key instead of a ChatMaster and ExtendsChatArgs pair, so no form or args object
    ''' has to be passed; isGroupFile defaults False.
    ''' </summary>
    Function GetViewFileLogHtml(ByVal chatKey As String, ByVal createdTime As DateTime, ByVal filename As String,
                                ByVal filepath As String, ByVal filemode As String, ByVal fromname As String, ByVal filehash As String, Optional isGroupFile As Boolean = False, Optional ByVal imageWidth As Long = 0, Optional ByVal imageHeight As Long = 0, Optional ByVal userID As Long = 0, Optional ByVal fileType As String = "", Optional ByVal messageID As String = "", Optional ByVal fileID As String = "", Optional ByVal parentKey As String = "", Optional ByVal errorMessage As String = "") As String

    Function GetViewLogAnnouncementDisplayname(ByVal bgID As String, ByVal bgColor As String, ByVal fromName As String, ByVal dt As DateTime, ByVal type As String) As String

    Function GetViewLogMailDisplayname(ByVal bgID As String, ByVal fromName As String, ByVal dt As DateTime, Optional ByVal ccName As String = "", Optional ByVal type As String = "") As String

    Function GetViewlogDisplaynameHTML(ByVal bgID As String, ByVal userID As Long, ByVal displayName As String) As String

    Function GetViewLogAnnouncement(ByVal bgID As String, ByVal readImg As String, ByVal messageID As String, ByVal content As String, Optional ByVal attachedFiles As String = "") As String

    Function GetViewLogMail(ByVal bgID As String, ByVal subject As String, ByVal readImg As String, ByVal messageID As String, ByVal content As String, Optional ByVal attachedFiles As String = "") As String

    Function GetViewLogVoice(ByVal bgID As String, ByVal content As String, ByVal dt As DateTime) As String


    ''' <summary>
    ''' isstarredmsg is required here. The group-chat version below adds gChatKey and a Gcolor
    ''' Hashtable and drops userID and fileSep.
    ''' </summary>
    Function GetViewLogMessage(ByVal bgID As String, ByVal userID As Long, ByVal sameUser As Boolean, ByVal fromName As String, ByVal dt As DateTime, ByVal fileSep As String, ByVal editbullet As String, ByVal fileBullet As String, ByVal readImg As String, ByVal messageID As String, ByVal content As String, ByVal replyMessage As String, ByVal forwardMessage As String, ByVal isstarredmsg As Boolean, Optional ByVal fileDescription As String = "", Optional ByVal userColor As String = "", Optional ByVal type As String = "", Optional reactedUsers As String = "", Optional ByVal replyMessageID As String = "") As String

    Function GetViewlogGroupchatDisplayname(ByVal bgID As String, ByVal logo As String, ByVal users As String) As String

    Function GetViewlogGroupchatRightSideMessage(ByVal bgID As String, ByVal content As String, ByVal fromName As String, ByVal dt As DateTime) As String


    Function GetViewLogGroupchatMessage(ByVal bgID As String, ByVal gChatKey As String, ByVal sameUser As Boolean, ByVal fromname As String, ByVal dt As DateTime, ByVal Gcolor As Hashtable, ByVal editbullet As String, ByVal fileBullet As String, ByVal readImg As String, ByVal messageID As String, ByVal content As String, ByVal replyMessage As String, ByVal forwardMessage As String, ByVal isstarredmsg As Boolean, Optional ByVal fileDescription As String = "", Optional isChatRoom As Boolean = False, Optional chatKey As String = "", Optional ByVal reactedUsers As String = "", Optional ByVal replyMessageID As String = "") As String

    Function GetWebTabCSS() As String

    Function GetFileDescriptionHtml(ByVal description As String) As String

    ''' <summary>
    ''' FormatCopyMessage receives the HTML and text forms of one message together, while
    ''' FormatCopySelectedMessages works from an array of message IDs against a chat form.
    ''' </summary>
    Function FormatCopyMessage(htmlMsg As String, txtMsg As String) As String

    Function GetUserProfileHtml(ByVal U As LUser, displayName As String) As String

    Function GetDeleteMessageInlineStyle() As String

    Function GetBulletNewClassName(className As String, isGroupChat As Boolean) As String

    Function FormatCopySelectedMessages(chatForm As ChatMaster, aMessageIDs As String()) As String

End Interface
