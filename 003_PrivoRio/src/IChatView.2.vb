' Declares the contract for a chat view that builds Strings for styles, scripts, bullets, message
' blocks, file entries and view-log entries, and acts on a ChatMaster's page through mshtml event
' objects and HtmlElement. Most members take plain values and return a String. Results also come
' back as Boolean, HtmlElement, color arguments or Object, and through ByRef parameters. Many
' signatures share long runs of optional parameters in fixed positions, so callers depend on that
' order or on named arguments.
Imports mshtml
Imports OM.Common

''' <summary>
''' Every member is a Function except EditLastMessage. Four functions omit an As clause and so
''' return Object: GetBubbleBulletMessage, GetAckBubbleBulletMessage, GetAckBulletMessage and
''' GetAckButton.
''' </summary>
Public Interface IChatView

#Region "Init Chat Screen"

    ''' <summary>
    ''' Takes no arguments, so the result can depend only on the implementer's own state, and it
    ''' comes back as a String rather than a Color.
    ''' </summary>
    Function GetDefaultFontColor() As String

    ''' <summary>
    ''' Both parameters are optional and default to empty, so an implementer has to handle a call
    ''' where neither is given.
    ''' </summary>
    Function GetBulletImage(Optional ByVal title As String = "", Optional ByVal cssClass As String = "") As String

    ''' <summary>
    ''' Unlike GetBulletImage there is no title parameter, so only the CSS class can be supplied.
    ''' </summary>
    Function GetAcknowledgementBulletImage(Optional ByVal cssClass As String = "") As String

    ''' <summary>
    ''' messageID is required and cssClass is optional. ByVal is left out here, and VB treats that
    ''' the same as ByVal.
    ''' </summary>
    Function GetStarredMessage(messageID As String, Optional cssClass As String = "") As String

    ''' <summary>
    ''' Takes the sender's display name, so the returned style string can differ per name.
    ''' </summary>
    Function GetMessageCSS(displayName As String) As String

    Function GetStyles() As String

    Function GetViewlogStyles() As String

    ''' <summary>
    ''' isViewLog defaults to False, so callers that pass nothing get the non-view-log variant.
    ''' </summary>
    Function GetJS(Optional ByVal isViewLog As Boolean = False) As String

    ''' <summary>
    ''' style is typed Object, so any value compiles here and an implementer has to check or convert
    ''' it before use.
    ''' </summary>
    Function GetChatStyles(ByVal style As Object) As String

    Function IsEditableFontStyle() As Boolean

    Function GetSealMessage(ByVal messageID As String) As String

    ''' <summary>
    ''' Takes an existing style string and returns a new String, so callers pass in the styles they
    ''' already have.
    ''' </summary>
    Function GetSealedStyle(ByVal styles As String) As String

    Function GetGroupChatDefaultMessageStatus() As String

    Function IsShowFontIconInChatToolbar() As Boolean
#End Region

#Region "Get Bullet Message"
    Function GetCommonCSS() As String
    Function GetThemeCSS() As String

    ''' <summary>
    ''' Every parameter is optional, so this can be called with none at all. With no As clause it
    ''' returns Object, and callers that treat the result as a String rely on conversion or late
    ''' binding. msgDt defaults to 1 January 1900, as in GetBulletMessage and AppendFile.
    ''' </summary>
    Function GetBubbleBulletMessage _
                    (Optional ByVal messageID As String = "",
                     Optional ByVal bulletClass As String = "", Optional ByVal bulletStyle As String = "",
                     Optional ByVal readImg As String = "", Optional ByVal bubbleParentClass As String = "",
                     Optional ByVal isChatRoom As Boolean = False,
                     Optional ByVal msgDt As DateTime = #1/1/1900#, Optional ByVal chatKey As String = "", Optional ByVal displayName As String = "", Optional ByVal isGroupChat As Boolean = False)

    ''' <summary>
    ''' Unlike GetBubbleBulletMessage, messageID, readImg and bulletClass are required here, and
    ''' readImg comes before bulletClass. Positional calls therefore cannot be moved between the two
    ''' unchanged.
    ''' </summary>
    Function GetBulletMessage(ByVal messageID As String, ByVal readImg As String, ByVal bulletClass As String, Optional ByVal bulletStyle As String = "",
                            Optional ByVal isChatRoom As Boolean = False, Optional ByVal msgDt As DateTime = #1/1/1900#, Optional ByVal chatKey As String = "", Optional ByVal displayName As String = "", Optional ByVal isGroupChat As Boolean = False) As String

    ''' <summary>
    ''' Returns Object because no As clause is given. xArg, messageID, ackImg and tableName are
    ''' required, and the rest default to empty or False.
    ''' </summary>
    Function GetAckBubbleBulletMessage(ByVal xArg As ExtendsChatArgs,
                                   ByVal messageID As String, ByVal ackImg As String, ByVal tableName As String,
                                   Optional ByVal className As String = "",
                                   Optional ByVal isGroupChat As Boolean = False, Optional ByVal displayName As String = "", Optional ByVal ackUsers As String = "")

    ''' <summary>
    ''' Takes the same parameters in the same order as GetAckBubbleBulletMessage and also returns
    ''' Object, so a call can switch between the two without reordering.
    ''' </summary>
    Function GetAckBulletMessage(ByVal xArg As ExtendsChatArgs,
                                 ByVal messageID As String, ByVal ackImg As String, ByVal tableName As String,
                                 Optional ByVal className As String = "",
                                 Optional ByVal isGroupChat As Boolean = False, Optional ByVal displayName As String = "", Optional ByVal ackUsers As String = "")

    ''' <summary>
    ''' No As clause, so the result is Object. tableName is required and has no default.
    ''' </summary>
    Function GetAckButton(ByVal xArg As ExtendsChatArgs, ByVal messageID As String, ByVal tableName As String)

#End Region

#Region "Get History Chat"

    ''' <summary>
    ''' The optional list is long and positional, so skipping any argument needs named arguments
    ''' (name:=value). jMessage is ByRef and defaults to Nothing, so an implementer can hand a
    ''' JsonMessage back through it. The Boolean? flags default to False but may still arrive as
    ''' Nothing, so they need GetValueOrDefault or a HasValue check.
    ''' </summary>
    Function GetHistoryChat(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal sameUser As Boolean, ByVal chattime As DateTime, ByVal userID As Long, ByVal type As String, ByVal toName As String, ByVal fromName As String, Optional ByVal msg As String = "",
                                Optional ByVal msgID As String = "", Optional ByVal filestr As String = "", Optional ByVal isUnread As Boolean = False,
                                    Optional ByVal isEdit As Boolean? = False, Optional ByVal isApiNotify As Boolean? = False, Optional ByVal apiColor As String = "", Optional ByVal apiTitle As String = "",
                                    Optional ByVal isDelivered As Boolean? = False, Optional ByVal isServerDelivered As Boolean? = False, Optional ByVal isVoicecall As Boolean? = False, Optional ByVal isGroupChatSubject As Boolean = False,
                                Optional ByVal fileName As String = "", Optional ByVal isRightSideNotify As Boolean = False, Optional ByVal msgformat As String = "",
                                    Optional ByVal replyMessageID As String = "", Optional ByVal fileAttachedPath As String = "", Optional ByVal isAcknowledgement As Boolean? = False, Optional ByVal ackUsers As String = "", Optional ByVal isAcknowledged As Boolean? = False, Optional ByRef jMessage As JsonMessage = Nothing, Optional ByVal isPluginFile As Boolean = False, Optional ByVal fileDescription As String = "", Optional ByVal isHtml As Boolean = False, Optional ByVal fileMode As String = "", Optional ByVal remoteServerID As Long = 0L, Optional ByVal reactedUsers As String = "", Optional ByVal votedUsers As String = "") As String

    ''' <summary>
    ''' Mirrors GetHistoryChat but has no fileMode or reactedUsers. Calls that pass either of those
    ''' by name to GetHistoryChat will not compile against this member, while remoteServerID and
    ''' votedUsers are still accepted.
    ''' </summary>
    Function GetGalleryHistoryChat(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal sameUser As Boolean, ByVal chattime As DateTime, ByVal userID As Long, ByVal type As String, ByVal toName As String, ByVal fromName As String,
                                     Optional ByVal msg As String = "", Optional ByVal msgID As String = "", Optional ByVal filestr As String = "", Optional ByVal isUnread As Boolean = False,
                            Optional isEdit As Boolean? = False, Optional ByVal isApiNotify As Boolean? = False, Optional ByVal apiColor As String = "", Optional ByVal apiTitle As String = "",
                            Optional ByVal isDelivered As Boolean? = False, Optional ByVal isServerDelivered As Boolean? = False, Optional ByVal isVoicecall As Boolean? = False, Optional ByVal isGroupChatSubject As Boolean = False, Optional ByVal fileName As String = "", Optional ByVal isRightSideNotify As Boolean = False, Optional ByVal msgformat As String = "",
                            Optional ByVal replyMessageID As String = "", Optional ByVal fileAttachedPath As String = "", Optional ByVal isAcknowledgement As Boolean? = False, Optional ByVal ackUsers As String = "", Optional ByVal isAcknowledged As Boolean? = False, Optional ByRef jMessage As JsonMessage = Nothing, Optional ByVal isPluginFile As Boolean = False, Optional ByVal fileDescription As String = "", Optional ByVal isHtml As Boolean = False, Optional ByVal remoteServerID As Long = 0L, Optional ByVal votedUsers As String = "") As String

    ''' <summary>
    ''' Ten required parameters come before the optional ones. Several adjacent ones are all Strings
    ''' (bulletClass, bulletStyle, readImg, textStyle, content), so swapping two still compiles.
    ''' </summary>
    Function GetIncomingMessage(ByVal xArg As ExtendsChatArgs, ByVal messageID As String, ByVal sameUser As Boolean,
                                     ByVal displayName As String, ByVal receivedDate As DateTime,
                                     ByVal bulletClass As String, ByVal bulletStyle As String,
                                     ByVal readImg As String, ByVal textStyle As String, ByVal content As String,
                                     Optional ByVal replyMessage As String = "", Optional ByVal forwardMessage As String = "", Optional ByVal sealMsg As String = "",
                                        Optional ByVal ackMessage As String = "", Optional ByVal isRTLLanguage As Boolean = False, Optional ByVal fileDescription As String = "",
                                        Optional ByVal customCss As String = "", Optional ByVal replyMessageID As String = "") As String

    ''' <summary>
    ''' Same parameters in the same order as GetIncomingMessage, apart from naming the date sentDate
    ''' instead of receivedDate, so argument lists can be shared between the two.
    ''' </summary>
    Function GetOutgoingMessage(ByVal xArg As ExtendsChatArgs, ByVal messageID As String, ByVal sameUser As Boolean,
                                     ByVal displayName As String, ByVal sentDate As DateTime,
                                     ByVal bulletClass As String, ByVal bulletStyle As String,
                                     ByVal readImg As String, ByVal textStyle As String, ByVal content As String,
                                     Optional ByVal replyMessage As String = "", Optional ByVal forwardMessage As String = "", Optional ByVal sealMsg As String = "",
                                        Optional ByVal ackMessage As String = "", Optional ByVal isRTLLanguage As Boolean = False, Optional ByVal fileDescription As String = "",
                                        Optional ByVal customCss As String = "", Optional ByVal replyMessageID As String = "") As String

    ''' <summary>
    ''' Compared with GetIncomingMessage, this adds a ChatMaster first and drops bulletClass and
    ''' sealMsg. The positions of the remaining arguments shift as a result.
    ''' </summary>
    Function GetGroupchatIncomingMessage(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal messageID As String, ByVal sameUser As Boolean,
                                     ByVal displayName As String, ByVal receivedDate As DateTime, ByVal bulletStyle As String,
                                     ByVal readImg As String, ByVal textStyle As String, ByVal content As String,
                                     Optional ByVal replyMessage As String = "", Optional ByVal forwardMessage As String = "", Optional ByVal ackMessage As String = "", Optional ByVal isRTLLanguage As Boolean = False, Optional ByVal fileDescription As String = "", Optional ByVal customCss As String = "", Optional ByVal replyMessageID As String = "") As String

    ''' <summary>
    ''' Unlike the group incoming version there is no forwardMessage, so ackMessage is the second
    ''' optional argument. A positional call copied from GetGroupchatIncomingMessage would put
    ''' forwardMessage into ackMessage.
    ''' </summary>
    Function GetGroupchatOutgoingMessage(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal messageID As String, ByVal sameUser As Boolean,
                                     ByVal displayName As String, ByVal sentDate As DateTime, ByVal bulletStyle As String,
                                     ByVal readImg As String, ByVal textStyle As String, ByVal content As String,
                                     Optional ByVal replyMessage As String = "", Optional ByVal ackMessage As String = "", Optional ByVal isRTLLanguage As Boolean = False, Optional ByVal fileDescription As String = "", Optional ByVal customCss As String = "", Optional ByVal replyMessageID As String = "") As String

    ''' <summary>
    ''' Takes no ExtendsChatArgs or sameUser flag. isChatRoom and chatKey are optional and default
    ''' to False and empty.
    ''' </summary>
    Function GetEditMessage(ByVal messageID As String,
                            ByVal displayName As String, ByVal sentDate As DateTime, ByVal bulletStyle As String,
                            ByVal readImg As String, ByVal textStyle As String, ByVal content As String,
                            Optional ByVal replyMessage As String = "",
                            Optional ByVal isChatRoom As Boolean = False, Optional ByVal chatKey As String = "") As String

    ''' <summary>
    ''' Needs only the message ID, display name and date, with no style or content arguments.
    ''' </summary>
    Function GetDeleteMessage(ByVal messageID As String, ByVal displayName As String, ByVal sentDate As DateTime) As String

    Function GetVoiceMessage(ByVal content As String, ByVal receivedDate As DateTime) As String

    ''' <summary>
    ''' bgID comes first, ahead of content and date, unlike the other message builders.
    ''' </summary>
    Function GetNotificationMessage(ByVal bgID As String, ByVal content As String, ByVal receivedDate As DateTime) As String

    ''' <summary>
    ''' The first eight parameters are required. imageWidth and imageHeight are Long and default to
    ''' 0, so callers without image sizes can leave them out. alwaysFileDownload defaults to False.
    ''' </summary>
    Function GetFileLogHtml(ByVal chatForm As ChatMaster,
                            ByVal xArg As ExtendsChatArgs,
                            ByVal createdTime As DateTime,
                            ByVal fileName As String,
                            ByVal filePath As String,
                            ByVal fileMode As String,
                            ByVal fromName As String, ByVal fileHash As String,
                            Optional ByVal imageWidth As Long = 0, Optional ByVal imageHeight As Long = 0,
                            Optional ByVal userID As Long = 0, Optional ByVal fileType As String = "", Optional ByVal messageID As String = "", Optional ByVal fileID As String = "", Optional ByVal parentKey As String = "", Optional ByVal alwaysFileDownload As Boolean = False,
                            Optional ByVal errorMessage As String = "") As String

    Function GetDateHeaderBox(ByVal dt As DateTime) As String

    Function GetDisplaynameHTML(ByVal displayName As String, ByVal dt As DateTime, Optional ByVal userColor As String = "") As String

    ''' <summary>
    ''' Optional userColor defaults to empty. A call with a String and a DateTime binds to this
    ''' overload.
    ''' </summary>
    Function GetToUserDisplaynameHTML(ByVal displayName As String, ByVal dt As DateTime, Optional ByVal userColor As String = "") As String

    ''' <summary>
    ''' Overload told apart from the previous one by an extra leading myName String. For example,
    ''' (a, b, dt) binds here and (a, dt) binds to the other overload.
    ''' </summary>
    Function GetToUserDisplaynameHTML(ByVal myName As String, ByVal displayName As String, ByVal dt As DateTime, Optional userColor As String = "") As String


    ''' <summary>
    ''' xArg is optional and defaults to Nothing, so implementers receive Nothing whenever callers
    ''' leave it out.
    ''' </summary>
    Function AppendFile(ByVal sentDate As DateTime, ByVal hash As String, ByVal readImg As String, ByVal fileHTML As String, ByVal sameUser As Boolean, ByVal fileDescription As String, Optional ByVal isChatRoom As Boolean = False, Optional ByVal msgDt As DateTime = #1/1/1900#, Optional ByVal xArg As ExtendsChatArgs = Nothing, Optional ByVal replyMessageID As String = "") As String

    ''' <summary>
    ''' pEvtObj is the mshtml IHTMLEventObj for the triggering event. messageID and isPinMessage are
    ''' ByRef, so the implementer can pass both back alongside the Boolean result.
    ''' </summary>
    Function ShowCURDMenu(ByVal chatForm As ChatMaster, ByVal pEvtObj As IHTMLEventObj, ByRef messageID As String, ByRef isPinMessage As Boolean) As Boolean

    ''' <summary>
    ''' View-log counterpart that takes a frmViewLog. It returns only messageID by reference and has
    ''' no pin flag.
    ''' </summary>
    Function ShowViewLogCURDMenu(ByVal vlog As frmViewLog, ByVal pEvtObj As IHTMLEventObj, ByRef messageID As String) As Boolean

    ''' <summary>
    ''' The only Sub in the interface, so any outcome has to show through the objects passed in.
    ''' </summary>
    Sub EditLastMessage(ByVal xArg As ExtendsChatArgs, ByVal chatForm As ChatMaster, ByVal element As HtmlElement)


    ''' <summary>
    ''' messageID, deleteID, deleteInDb and tableName are all ByRef, so up to four values come back
    ''' beside the Boolean. Because tableName is optional, a caller that omits it gets no value
    ''' back.
    ''' </summary>
    Function DeleteMessage(ByVal xArg As ExtendsChatArgs, ByVal chatForm As ChatMaster, ByVal activeElement As HtmlElement, ByRef messageID As String, ByRef deleteID As String, ByRef deleteInDb As Boolean, Optional ByRef tableName As String = "") As Boolean

    Function IsMatchCss(ByVal cssName As String) As Boolean

    ''' <summary>
    ''' Returns a reference type, so callers should be ready for Nothing.
    ''' </summary>
    Function GetLastMessageElement(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As HtmlElement


    ''' <summary>
    ''' wantThemeColor defaults to True. The reply and forward colors share the
    ''' ReplyMessageColorArguments type.
    ''' </summary>
    Function GetReplyMessageColor(Optional ByVal wantThemeColor As Boolean = True) As ReplyMessageColorArguments
    Function GetForwardMessageColor(Optional ByVal wantThemeColor As Boolean = True) As ReplyMessageColorArguments

#End Region

#Region "Get ViewChatLog"

    Function GetViewLogDateHeaderBox(ByVal dt As DateTime) As String

    Function GetViewLogSearchDateHeaderBox(ByVal dt As DateTime) As String

    ''' <summary>
    ''' Takes a chatKey instead of ChatMaster and ExtendsChatArgs, and puts isGroupFile before the
    ''' image sizes. Positional optional arguments are therefore shifted by one compared with
    ''' GetFileLogHtml, and alwaysFileDownload is absent.
    ''' </summary>
    Function GetViewFileLogHtml(ByVal chatKey As String, ByVal createdTime As DateTime,
                                ByVal filename As String, ByVal filepath As String, ByVal filemode As String, ByVal fromname As String, ByVal filehash As String,
                                Optional ByVal isGroupFile As Boolean = False,
                                   Optional ByVal imageWidth As Long = 0, Optional ByVal imageHeight As Long = 0,
                            Optional ByVal userID As Long = 0, Optional ByVal fileType As String = "", Optional ByVal messageID As String = "", Optional ByVal fileID As String = "", Optional ByVal parentKey As String = "",
                                   Optional ByVal errorMessage As String = "") As String

    Function GetViewLogAnnouncementDisplayname(ByVal bgID As String, ByVal bgColor As String, ByVal fromName As String, ByVal dt As DateTime, ByVal type As String) As String

    ''' <summary>
    ''' ccName and type are optional and default to empty.
    ''' </summary>
    Function GetViewLogMailDisplayname(ByVal bgID As String, ByVal fromName As String, ByVal dt As DateTime, Optional ByVal ccName As String = "", Optional ByVal type As String = "") As String

    Function GetViewlogDisplaynameHTML(ByVal bgID As String, ByVal userID As Long, ByVal displayName As String) As String

    Function GetViewLogAnnouncement(ByVal bgID As String, ByVal readImg As String,
                                    ByVal messageID As String,
                                    ByVal content As String, Optional ByVal attachedFiles As String = "") As String

    ''' <summary>
    ''' Same shape as GetViewLogAnnouncement with a subject inserted after bgID, so the arguments
    ''' that follow move one place.
    ''' </summary>
    Function GetViewLogMail(ByVal bgID As String, ByVal subject As String, ByVal readImg As String,
                            ByVal messageID As String,
                                    ByVal content As String, Optional ByVal attachedFiles As String = "") As String

    Function GetViewLogVoice(ByVal bgID As String, ByVal content As String, ByVal dt As DateTime) As String

    ''' <summary>
    ''' All parameters up to isstarredmsg are required. The long run of adjacent Strings (fileSep
    ''' through forwardMessage) means a swapped pair still compiles.
    ''' </summary>
    Function GetViewLogMessage(ByVal bgID As String, ByVal userID As Long, ByVal sameUser As Boolean, ByVal fromName As String, ByVal dt As DateTime, ByVal fileSep As String,
                                    ByVal editbullet As String, ByVal fileBullet As String,
                                    ByVal readImg As String, ByVal messageID As String, ByVal content As String,
                                    ByVal replyMessage As String, ByVal forwardMessage As String,
                               ByVal isstarredmsg As Boolean, Optional ByVal fileDescription As String = "", Optional ByVal userColor As String = "", Optional ByVal type As String = "", Optional ByVal reactedUsers As String = "", Optional ByVal replyMessageID As String = "") As String

    Function GetViewlogGroupchatDisplayname(ByVal bgID As String, ByVal logo As String, ByVal users As String) As String

    Function GetViewlogGroupchatRightSideMessage(ByVal bgID As String, ByVal content As String, ByVal fromName As String, ByVal dt As DateTime) As String

    ''' <summary>
    ''' Gcolor is a plain Hashtable, so values read from it are Object and need conversion. It has
    ''' gChatKey where GetViewLogMessage has userID, and adds optional isChatRoom and chatKey.
    ''' </summary>
    Function GetViewLogGroupchatMessage(ByVal bgID As String, ByVal gChatKey As String,
                                             ByVal sameUser As Boolean, ByVal fromname As String, ByVal dt As DateTime, ByVal Gcolor As Hashtable,
                                   ByVal editbullet As String, ByVal fileBullet As String, ByVal readImg As String, ByVal messageID As String, ByVal content As String, ByVal replyMessage As String, ByVal forwardMessage As String, ByVal isstarredmsg As Boolean, Optional ByVal fileDescription As String = "", Optional ByVal isChatRoom As Boolean = False, Optional ByVal chatKey As String = "", Optional ByVal reactedUsers As String = "", Optional ByVal replyMessageID As String = "") As String

#End Region

#Region "Web Tabs"

    Function GetWebTabCSS() As String

#End Region

    Function GetFileDescriptionHtml(ByVal description As String) As String

    ''' <summary>
    ''' Takes two strings, htmlMsg and txtMsg, and returns a single String.
    ''' </summary>
    Function FormatCopyMessage(ByVal htmlMsg As String, ByVal txtMsg As String) As String

    Function GetUserProfileHtml(ByVal U As OM.User.LUser, ByVal displayName As String) As String

    Function GetDeleteMessageInlineStyle() As String

    ''' <summary>
    ''' Neither parameter uses ByVal, which VB treats as ByVal.
    ''' </summary>
    Function GetBulletNewClassName(className As String, isGroupChat As Boolean) As String

    ''' <summary>
    ''' aMessageIDs is a String array passed straight to the implementer, so empty or Nothing arrays
    ''' reach it unchanged.
    ''' </summary>
    Function FormatCopySelectedMessages(ByVal chatForm As ChatMaster, ByVal aMessageIDs() As String) As String

End Interface
