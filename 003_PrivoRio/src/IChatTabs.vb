' Declares what the chat tab host must provide: opening one-to-one chats, chat rooms, group chats
' and plugin tabs; writing HTML into each tab's browser document and scrolling it; keeping
' group-chat member lists, notification and snooze state; and changing tab titles, colours, icons
' and settings. Many members take a ChatMaster together with an ExtendsChatArgs, so a caller needs
' both in hand and passes them as a matched pair. GetChatForm, GetGroupChatForm and GetExtendsArg
' obtain them by key, and the Is...FormExsits checks let a caller test a key before fetching.
Imports System.ComponentModel
Imports OM.OMDB.DTO
Public Interface IChatTabs
    Sub Init()

    Function GetBrowserDocumentText() As String

    ''' <summary>
    ''' Every flag after msg is Optional and False by default, so a call with only cMaster, toU and
    ''' msg leaves autoSend, Open, Notes, AlertOnStatus and isBlink all off.
    ''' </summary>
    Sub AddChatTabButton(ByVal cMaster As ChatMaster, ByVal toU As LUser,
                          ByVal msg As OM.Packet.protocol.client.Message, Optional ByVal autoSend As Boolean = False, Optional ByVal Open As Boolean = False, Optional ByVal Notes As Boolean = False, Optional ByVal AlertOnStatus As Boolean = False, Optional ByVal isBlink As Boolean = False)

    ''' <summary>
    ''' isActive is required here, unlike the optional flags of AddChatTabButton, so every caller
    ''' must state it explicitly.
    ''' </summary>
    Sub AddWebChatTab(ByVal cMaster As ChatMaster,
                        ByVal xArg As ExtendsChatArgs, ByVal isActive As Boolean)

    ''' <summary>
    ''' These parameterless getters return script or style text as a String; with no arguments, any
    ''' difference between two calls can come only from state the implementer holds.
    ''' </summary>
    Function GetChatTabsJS() As String

    Function GetSplitPanelJS() As String

    Function GetTopLoadImageJS() As String

    Function GetChatTabsCSS() As String

    Function GetOverlayCSS() As String

    Function GetSlimScrollBarCSS() As String


    Sub DisableActiveTabBrowserControls(ByVal isEnable As Boolean)

    Sub VideodlgShow(ByVal cMaster As ChatMaster,
                        ByVal xArg As ExtendsChatArgs)

    ''' <summary>
    ''' The Append and Insert members share the shape (ChatMaster, key, msg): key names the target
    ''' chat alongside the form, and the Gallery variants address the gallery document instead of
    ''' the main one.
    ''' </summary>
    Sub AppendGalleryHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String)

    Sub AppendGalleryHtmlEnd(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String)

    Sub AppendHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String)

    Sub InsertHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String)

    Sub InsertGalleryHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String)

    Sub ShowHidePhoto(ByVal cMaster As ChatMaster)

    ''' <summary>
    ''' DisableDragControls takes isEnable just as DisableActiveTabBrowserControls does; the
    ''' signature does not fix what True versus False means, the implementer does.
    ''' </summary>
    Sub DisableDragControls(ByVal cMaster As ChatMaster,
                             ByVal xArg As ExtendsChatArgs, ByVal isEnable As Boolean)

    Sub ClearBody(ByVal cMaster As ChatMaster,
                  ByVal xArg As ExtendsChatArgs)

    Sub GalleryClearBody(ByVal cMaster As ChatMaster,
                  ByVal xArg As ExtendsChatArgs)

    ''' <summary>
    ''' Unlike most members, these two take only a chat key string, plus the WinForms DragEventArgs
    ''' in the drag-over case.
    ''' </summary>
    Sub EnableDragDrop(ByVal chatkey As String)

    Sub EnableDragOver(ByVal chatkey As String,
                         ByVal e As DragEventArgs)

    ''' <summary>
    ''' img is passed as a String here, whereas SetChatRoomPhotoOnChat and SetUserPhotoOnChat take
    ''' an Image.
    ''' </summary>
    Sub InsertTopLoadingImage(ByVal cMaster As ChatMaster, ByVal key As String, ByVal img As String)

    ''' <summary>
    ''' There are two AddNewTab overloads. This one needs only the plugin Details and two required
    ''' flags. The next takes the main form and an existing TabPage, with isBlink optional.
    ''' </summary>
    Sub AddNewTab(ByVal fDetail As OM.Plugin.Details, ByVal isTryToChat As Boolean, ByVal isBlink As Boolean)

    Sub AddNewTab(ByVal fMain As frmMain, ByVal nTabPage As TabPage, ByVal fDetail As OM.Plugin.Details, Optional isBlink As Boolean = False)

    ''' <summary>
    ''' OpenChatWindow(u) or OpenChatWindow(u, False) binds to this overload, because the other one
    ''' requires a Message as its second argument. isOpen defaults True here, unlike OpenChatRoom,
    ''' where it defaults False.
    ''' </summary>
    Function OpenChatWindow(ByVal U As LUser,
        Optional ByVal isOpen As Boolean = True, Optional ByVal isBlink As Boolean = False, Optional ByVal SearchMessageDate As String = "", Optional ByVal SearchMessageId As String = "", Optional ByVal SearchMessage As String = "") As ChatMaster

    ''' <summary>
    ''' Passing a Message second selects this overload; isNewChat defaults True, while every other
    ''' flag defaults False.
    ''' </summary>
    Function OpenChatWindow(ByVal U As LUser,
                        ByVal msg As OM.Packet.protocol.client.Message,
                        Optional ByVal isNewChat As Boolean = True,
                        Optional ByVal isTryToChat As Boolean = False, Optional ByVal autoSend As Boolean = False,
                        Optional ByVal Open As Boolean = False, Optional ByVal Notes As Boolean = False,
                        Optional ByVal AlertOnStatus As Boolean = False, Optional ByVal isBlink As Boolean = False) As ChatMaster

    ''' <summary>
    ''' Only cRoom is required: msg defaults to Nothing, and isOpen, isBlinkWindow and noScrolling
    ''' default False.
    ''' </summary>
    Function OpenChatRoom(ByVal cRoom As OM.OMDB.DTO.ChatRoom,
                        Optional ByVal msg As OM.Packet.protocol.client.Message = Nothing, Optional isBlinkWindow As Boolean = False, Optional isOpen As Boolean = False, Optional ByVal SearchMessageDate As String = "", Optional ByVal SearchMessageId As String = "", Optional ByVal SearchMessage As String = "", Optional ByVal noScrolling As Boolean = False) As ChatMaster

    ''' <summary>
    ''' The three OpenGroupChat overloads differ in their second parameter: a single Jid here, a
    ''' Boolean needAddPresence next, and a Jid array plus a Message last. So OpenGroupChat(room,
    ''' userJid) binds here, OpenGroupChat(room) binds to the second, and OpenGroupChat(room, jids,
    ''' msg) binds to the third.
    ''' </summary>
    Function OpenGroupChat(ByVal roomK As OM.Packet.Jid, ByVal toUserKey As OM.Packet.Jid,
                 Optional ByVal isActiveTab As Boolean = True, Optional ByVal isRecentTab As Boolean = False,
                 Optional ByVal isOpen As Boolean = False, Optional ByVal isNewChat As Boolean = False, Optional ByVal tabName As String = "", Optional ByVal isPluginGroupChat As Boolean = False, Optional ByVal chatHeader As String = "", Optional pluginName As String = "", Optional inviteUsers As String = "", Optional SearchMessageDate As String = "", Optional SearchMessageId As String = "", Optional SearchMessage As String = "", Optional ByVal amOwner As Boolean = False, Optional remoteServerID As Long = 0) As ChatMaster

    Function OpenGroupChat(ByVal roomK As OM.Packet.Jid,
                              Optional ByVal needAddPresence As Boolean = True,
                              Optional ByVal isActiveTab As Boolean = True, Optional ByVal isBlink As Boolean = False, Optional ByVal isOpen As Boolean = False, Optional ByVal chatHeader As String = "", Optional ByVal isInvitePluginUsers As Boolean = False, Optional ByVal amOwner As Boolean = False, Optional ByVal tabName As String = "", Optional ByVal isRSSingleChat As Boolean = False) As ChatMaster

    Function OpenGroupChat(ByVal roomK As OM.Packet.Jid,
                  ByVal toUserKeys() As OM.Packet.Jid,
                  ByVal msg As OM.Packet.protocol.client.Message, Optional ByVal amOwner As Boolean = False) As ChatMaster

    Sub DisplayNewChatLog(ByVal cMaster As ChatMaster,
                          ByVal xArg As ExtendsChatArgs)

    Sub ClearWebChat()

    ''' <summary>
    ''' Both return a WinForms HtmlElement rather than markup text; the gallery version reads the
    ''' gallery document.
    ''' </summary>
    Function GetGalleryFirstMessageDiv(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) As HtmlElement

    Function GetFirstMessageDiv(ByVal cMaster As ChatMaster,
                             ByVal xArg As ExtendsChatArgs) As HtmlElement

    ''' <summary>
    ''' isEearlierMessage and isForward default False, so a plain call passes only the form, key and
    ''' sentDate.
    ''' </summary>
    Sub DisplayDateHeader(ByVal cMaster As ChatMaster, ByVal cKey As String, ByVal sentDate As DateTime, Optional isEearlierMessage As Boolean = False, Optional isForward As Boolean = False)

    ''' <summary>
    ''' These four key-only Boolean checks are split by chat kind, so a caller must ask the one that
    ''' matches the key before calling GetChatForm or GetGroupChatForm.
    ''' </summary>
    Function IsChatFormExsits(ByVal cKey As String) As Boolean

    Function IsWebChatFormExsits(ByVal cKey As String) As Boolean

    Function IsGroupChatFormExsits(ByVal cKey As String) As Boolean

    Function IsWebGroupChatFormExsits(ByVal cKey As String) As Boolean

    Function GetChatForm(ByVal cKey As String) As ChatMaster

    Function GetGroupChatForm(ByVal cKey As String) As ChatMaster

    ''' <summary>
    ''' GetExtendsArg comes in two shapes, with the form and key or with the key alone.
    ''' GetChatExtendsArg, declared last, has the same parameters and return type as this first
    ''' shape.
    ''' </summary>
    Function GetExtendsArg(ByVal cMaster As ChatMaster, ByVal cKey As String) As ExtendsChatArgs

    Function GetExtendsArg(ByVal cKey As String) As ExtendsChatArgs

    Sub RemoveFormFromCollection(ByVal cMaster As ChatMaster,
                                 ByVal xArg As ExtendsChatArgs)

    Sub ChatRoomUserStatusChange(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal u As OM.User.UserInfo)

    Sub InviteVideoforGC(ByVal cForm As ChatMaster,
                         ByVal xArg As ExtendsChatArgs,
                         ByVal toUserKey As OM.Packet.Jid)

    Sub ProcessPresence(ByVal cForm As ChatMaster,
                         ByVal xArg As ExtendsChatArgs,
                         ByVal pres As OM.Packet.protocol.client.Presence)

    Sub ProcessGroupChatUsers(ByVal cForm As ChatMaster,
                             ByVal xArg As ExtendsChatArgs,
                             ByVal m As OM.Packet.protocol.client.Message)

    ''' <summary>
    ''' In this overload aUsers carries the member list directly instead of a Message. ownerID and
    ''' remoteServerID are Int64 values defaulting to 0, and isRSSingleChat defaults False.
    ''' </summary>
    Sub ProcessGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, aUsers As String(), Optional ownerID As Int64 = 0, Optional isRSSingleChat As Boolean = False, Optional remoteServerID As Int64 = 0)

    ''' <summary>
    ''' Returns a BrowserChat for the plugin under key, whereas OpenPlugin, with the same key and
    ''' Details, returns nothing and adds an optional isBlink.
    ''' </summary>
    Function AddPlugin(key As String, pluginFrm As OM.Plugin.Details) As BrowserChat

    Sub OpenPlugin(key As String, pluginFrm As OM.Plugin.Details, Optional isBlink As Boolean = False)

    ''' <summary>
    ''' Both overloads return Object, so callers must cast the result to its concrete type; one
    ''' looks the tab up by LUser, the other by ExtendsChatArgs.
    ''' </summary>
    Function GetChatTab(u As LUser) As Object

    Function GetChatTab(xArg As ExtendsChatArgs) As Object

    Sub ChangeGroupChatTitle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)

    ''' <summary>
    ''' count is supplied by the caller rather than read inside, so a caller can pass, for example,
    ''' the Integer that GetGroupUserCount returns.
    ''' </summary>
    Function CreateTitle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal count As Integer) As String

    Sub DragDropfilePanel(ByVal st As Boolean, Optional activate As Boolean = False)

    Sub AddCallRequsers(ByVal cForm As ChatMaster,
                         ByVal xArg As ExtendsChatArgs)

    Sub GroupChatFormClosed(ByVal cForm As ChatMaster,
                            ByVal xArg As ExtendsChatArgs)

    Sub GroupChatDisableSend(ByVal cForm As ChatMaster,
                              ByVal xArg As ExtendsChatArgs)

    ''' <summary>
    ''' Returns an Integer for a member name; the interface defines no value for a name that is not
    ''' found, so that case depends on the implementer.
    ''' </summary>
    Function FindGroupUserIndex(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String) As Integer

    Function GetGroupUserCount(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Integer

    ''' <summary>
    ''' ctlW and ctlH are Short, which caps each at 32767; the result is a Point for a control of
    ''' that size.
    ''' </summary>
    Function GetChatToolLocation(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal ctlW As Short, ByVal ctlH As Short) As Point

    Sub ShowHistoryMenu(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)

    Sub ShowAddUserMenu(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)


    Sub AddChatRoomUsers(ByVal cForm As ChatMaster,
                         ByVal xArg As ExtendsChatArgs)

    ''' <summary>
    ''' rowIndex here and rindex on RemoveUser default to -1, which no non-negative index can equal,
    ''' so an omitted position can be told apart from a real row.
    ''' </summary>
    Sub AddChatRoomUser(ByVal cForm As ChatMaster,
                         ByVal xArg As ExtendsChatArgs,
                         ByVal U As LUser, Optional ByVal role As String = "", Optional ByVal rowIndex As Integer = -1)

    Sub SetTotalMembers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)

    Sub ChangeUserNameList(ByVal cForm As ChatMaster,
                            ByVal xArg As ExtendsChatArgs)

    ''' <summary>
    ''' sendToServer defaults True for both the notification and snooze changes, so a caller must
    ''' pass False explicitly to skip the server send.
    ''' </summary>
    Sub ChangeGroupChatNotification(ByVal cForm As ChatMaster,
                            ByVal xArg As ExtendsChatArgs, ByVal val As Boolean, Optional ByVal sendToServer As Boolean = True)
    Sub ChangeGroupChatSnooze(ByVal cForm As ChatMaster,
                            ByVal xArg As ExtendsChatArgs, ByVal val As Boolean, Optional ByVal sendToServer As Boolean = True)

    Sub ChangeNotificationImage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)

    Sub ChangeSnoozeImage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)

    Sub GroupChatExit(cForm As ChatMaster, xArg As ExtendsChatArgs)

    Sub RemoveUser(cForm As ChatMaster, xArg As ExtendsChatArgs, Optional rindex As Integer = -1)

    Function CheckChatIsEmpty(ByVal cForm As ChatMaster,
                              ByVal xArg As ExtendsChatArgs) As Boolean

    Sub ChangeBGColor(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, clr As System.Drawing.Color)

    Sub UserJoinedVoiceChat(ByVal cForm As ChatMaster,
                           ByVal xArg As ExtendsChatArgs, ByVal name As String)

    Sub UserJoinedVideoChat(ByVal cForm As ChatMaster,
                          ByVal xArg As ExtendsChatArgs, ByVal name As String)

    Sub UserLeftVideochat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String)

    Sub UserLeftVoicechat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String)

    Sub RemoveVoiceChatIcon(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)

    ''' <summary>
    ''' groupChatUsers defaults to Nothing, so the list may be omitted; the Boolean result is the
    ''' only outcome reported back.
    ''' </summary>
    Function SendGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal groupChatUsers As List(Of OM.OMDB.DTO.GroupChatUser) = Nothing) As Boolean

    Sub AddUserToGrid(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal displayName As String)

    Sub CloseChatRoomForm(ByVal cForm As ChatMaster,
                            ByVal xArg As ExtendsChatArgs)

    Sub ChangeCurrentUserStatusInGroupChat()

    Sub ChangeChatTabStatus(ByVal cForm As ChatMaster,
            ByVal xArg As ExtendsChatArgs, ByVal u As OM.User.UserInfo)

    Sub ChangeNetworkIcon(ByVal cForm As ChatMaster, ByVal u As OM.User.UserInfo)

    ''' <summary>
    ''' ChangeActiveTab(key) is the same call as ChangeActiveTab(key, True, False).
    ''' </summary>
    Sub ChangeActiveTab(key As String, Optional arrange As Boolean = True, Optional ByVal arrowclick As Boolean = False)

    Sub AlertNewMessage(ByVal cForm As ChatMaster,
        ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message, ByVal key As String, Optional ByVal isFile As Boolean = False)

    Function GetScrollJs() As String

    Function GetBodyScrollTop(ByVal cForm As ChatMaster,
                               ByVal xArg As ExtendsChatArgs) As Long

    Function GetBodyScrollBottom(ByVal cForm As ChatMaster,
                               ByVal xArg As ExtendsChatArgs) As Long

    Function GetBodyScrollRectangle(ByVal cForm As ChatMaster,
                              ByVal xArg As ExtendsChatArgs) As Rectangle

    Function GetBodyClientRectangle(ByVal cForm As ChatMaster,
                            ByVal xArg As ExtendsChatArgs) As Rectangle

    Sub UpdateUnreadMessageToAllChats(ByVal messageIDs As List(Of String))

    ''' <summary>
    ''' increaseHeight is a Short defaulting to 0, so omitting it is the same as passing 0.
    ''' </summary>
    Sub ScrollToElement(ByVal cForm As ChatMaster,
                        ByVal xArg As ExtendsChatArgs,
                        ByVal elem As HtmlElement, Optional ByVal increaseHeight As Short = 0)

    Sub ScrollToBottom(ByVal cForm As ChatMaster,
                       ByVal xArg As ExtendsChatArgs)

    Sub ScrollToTop(ByVal cForm As ChatMaster,
                       ByVal xArg As ExtendsChatArgs)

    Sub CloseChat(ByVal cForm As ChatMaster,
                  ByVal xArg As ExtendsChatArgs, Optional ByVal isEscape As Boolean = False)

    Sub AddControlsHandler(ByVal cForm As ChatMaster,
                        ByVal xArg As ExtendsChatArgs)

    ''' <summary>
    ''' The active chat can be tested with either the args object or a raw key; GetActiveChatKey
    ''' returns the key itself.
    ''' </summary>
    Function IsActiveChatKey(ByVal xArg As ExtendsChatArgs) As Boolean

    Function IsActiveChatKey(ByVal key As String) As Boolean

    Function GetActiveChatKey() As String

    Function IsTabExists() As Boolean

    Sub SetChatRoomPhotoOnChat(roomkey As String, img As Image, path As String)

    Sub SetUserPhotoOnChat(userID As Integer, img As Image)

    Sub ChangeToInActiveTabColor(ByVal key As String)

    Sub SetTabColor(cForm As ChatMaster, xArg As ExtendsChatArgs)

    Sub ChangeChatToolIcons()

    Sub ResetChatToolIcons()

    Sub ResetFont()

    Sub ResetUserObject()

    Sub DoggleSpellCheck()


    ''' <summary>
    ''' All three settings updates are keyed by UpdateRDType, but the sound update takes a Short
    ''' value while the remote-desktop and video updates take a String.
    ''' </summary>
    Sub UpdateSoundSettings(ByVal rdType As UpdateRDType, ByVal value As Short)

    Sub UpdateRemoteDesktopSettings(ByVal rdType As UpdateRDType, ByVal value As String)

    Sub UpdateVideoSettings(ByVal rdType As UpdateRDType, ByVal value As String)

    Sub LoadSeparateChildForms()

    Sub LoadTabbedChildForms()

    Sub ReloadTabbedChildForms()

    Sub RefreshActivePluginAfterViewSwitch()

    Sub ReloadSeparateChildForms()

    Sub SetRecentOpenedChatUsers()

    ''' <summary>
    ''' Among the close-style members, only QuitChatWindow returns a Boolean; CloseChat, CloseTab
    ''' and CloseChatRoomForm return nothing.
    ''' </summary>
    Function QuitChatWindow(ByVal chatKey As String) As Boolean
    Sub MoveToNextTab(cForm As ChatMaster, xArg As ExtendsChatArgs)
    Sub ChangeTabTitleAndImage(ByVal chatKey As String, ByVal userName As String, ByVal imgPath As String)

    Sub UpdateAckIcon(cForm As ChatMaster, xArg As ExtendsChatArgs)

    Sub ShowAckIcon(cForm As ChatMaster, xArg As ExtendsChatArgs)

    Sub ChangeChatKey(u As LUser, newJKey As OM.Packet.Jid)

    ''' <summary>
    ''' chatkey is optional, so GetActiveChatWindow() passes the default key.
    ''' </summary>
    Function GetActiveChatWindow(Optional chatkey As String = "") As ChatMaster

    Sub RemoveBrowserChatCollection(chatKey As String)

    Sub WebBrowserSizeChanged(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)

    ''' <summary>
    ''' HasElement and HasGalleryElement declare no As clause, so their return type is Object.
    ''' </summary>
    Function HasElement(cForm As ChatMaster, xArg As ExtendsChatArgs, elementID As String)

    Function HasGalleryElement(cForm As ChatMaster, xArg As ExtendsChatArgs, elementID As String)

    ''' <summary>
    ''' The counts and indexes here are Short, so a document with more than 32767 matching divs
    ''' cannot be fully counted or indexed through these members.
    ''' </summary>
    Function GetDivCount(cForm As ChatMaster, xArg As ExtendsChatArgs) As Short

    Function GetDivElementByIndex(cForm As ChatMaster, xArg As ExtendsChatArgs, indx As Short) As HtmlElement

    Function GetClassNameDivCount(cForm As ChatMaster, xArg As ExtendsChatArgs, className As String) As Short

    Function GetClassNameDivElementByIndex(cForm As ChatMaster, xArg As ExtendsChatArgs, className As String, indx As Short) As HtmlElement

    Function GetDocumentBody(cForm As ChatMaster, xArg As ExtendsChatArgs) As HtmlElement

    Function GetGalleryDocumentBody(cForm As ChatMaster, xArg As ExtendsChatArgs) As HtmlElement

    Function GetCompactViewWebTabCSS() As String

    Function GetBubbleViewWebTabCSS() As String

    Sub ShowDetailForm(cForm As ChatMaster, xArg As ExtendsChatArgs)

    Sub AutoCloseTimerElapsed(cForm As ChatMaster, xArg As ExtendsChatArgs)

    Function CheckBodyChat(cForm As ChatMaster, chatkey As String) As Boolean

    Sub CloseTab(key As String, Optional isDirectClose As Boolean = False)

    Sub EditDetailScreen(oldKey As String, frm As OM.Plugin.Details)

    Function GetTabPagesCount() As Short

    Sub EndOrangeTimer(cForm As ChatMaster, xArg As ExtendsChatArgs)

    Sub EndVoiceRequestTimer(cForm As ChatMaster, xArg As ExtendsChatArgs)

    Sub ChangePluginTabTitle(ByVal key As String, ByVal title As String, ByVal newKey As String, ByVal frm As OM.Plugin.Details)

    ''' <summary>
    ''' ownerID is both ByRef and Optional: pass a Long variable to receive a value alongside the
    ''' returned array, or omit it and any value written there is discarded.
    ''' </summary>
    Function GetGroupChatUsers(cForm As ChatMaster, xArg As ExtendsChatArgs, Optional ByRef ownerID As Long = 0) As String()

    Sub ChangeDayFinishedDateHeader()

    Function GetChatExtendsArg(ByVal cMaster As ChatMaster, ByVal cKey As String) As ExtendsChatArgs
End Interface
