Imports System.Drawing
Imports OM

''' <summary>
''' Contract for the chat tab host. Several members have the same signature as members of
''' IBrowserWindowView, so one method can implement both through a single Implements clause, but
''' only while the signatures stay identical.
''' </summary>
Public Interface IChatTabs
    
    Sub Init()
    ''' <summary>
    ''' Takes no chat or key, so which document text is returned is decided entirely by the
    ''' implementer.
    ''' </summary>
    Function GetBrowserDocumentText() As String
    ''' <summary>
    ''' Every flag defaults to False, so a call with only the first three arguments adds a plain
    ''' tab.
    ''' </summary>
    Sub AddChatTabButton(ByVal cMaster As ChatMaster, ByVal toU As User, ByVal msg As OM.Packet.protocol.client.Message, Optional ByVal autoSend As Boolean = False, Optional ByVal Open As Boolean = False,
                         Optional ByVal Notes As Boolean = False, Optional ByVal AlertOnStatus As Boolean = False, Optional ByVal isBlink As Boolean = False)
    ''' <summary>
    ''' isActive is required here and there are no HTML string parameters, unlike
    ''' IBrowserWindowView.AddWebUserChatTab, which also takes tab markup and places isActive third.
    ''' </summary>
    Sub AddWebChatTab(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal isActive As Boolean)
    ''' <summary>
    ''' These five getters take no input and return String, so their results can depend only on the
    ''' implementer's own state.
    ''' </summary>
    Function GetChatTabsJS() As String
    Function GetSplitPanelJS() As String
    Function GetTopLoadImageJS() As String
    Function GetChatTabsCSS() As String
    Function GetOverlayCSS() As String
    Sub DisableActiveTabBrowserControls(ByVal isEnable As Boolean)
    Sub VideodlgShow(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' These five HTML methods share the shape (ChatMaster, String, String). Because key and msg
    ''' are both String, swapping them still compiles, and only the parameter names guard the order.
    ''' </summary>
    Sub AppendGalleryHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String)
    Sub AppendGalleryHtmlEnd(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String)
    Sub AppendHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String)
    Sub InsertHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String)
    Sub InsertGalleryHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String)
    Sub ShowHidePhoto(ByVal cMaster As ChatMaster)
    Sub DisableDragControls(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal isEnable As Boolean)
    ''' <summary>
    ''' Several members come in plain and gallery pairs with identical parameters: ClearBody and
    ''' GalleryClearBody, AppendHtml and AppendGalleryHtml, InsertHtml and InsertGalleryHtml,
    ''' GetFirstMessageDiv and GetGalleryFirstMessageDiv, HasElement and HasGalleryElement, and
    ''' GetDocumentBody and GetGalleryDocumentBody. The compiler cannot tell when a call goes to the
    ''' wrong member of a pair.
    ''' </summary>
    Sub ClearBody(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub GalleryClearBody(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' EnableDragDrop and EnableDragOver identify the chat by its key string only, not by a
    ''' ChatMaster. EnableDragOver also receives the Windows Forms DragEventArgs of the drag event.
    ''' </summary>
    Sub EnableDragDrop(ByVal chatkey As String)
    Sub EnableDragOver(ByVal chatkey As String, ByVal e As DragEventArgs)
    ''' <summary>
    ''' img is a String here, not an Image as in SetUserPhotoOnChat, so callers pass text rather
    ''' than a loaded picture.
    ''' </summary>
    Sub InsertTopLoadingImage(ByVal cMaster As ChatMaster, ByVal key As String, ByVal img As String)
    ''' <summary>
    ''' Both Booleans are required in this overload, while the frmMain overload makes isBlink
    ''' optional with a default of False.
    ''' </summary>
    Sub AddNewTab(ByVal fDetail As OM.Plugin.Details, ByVal isTryToChat As Boolean, ByVal isBlink As Boolean)
    ''' <summary>
    ''' Overloaded by parameter list. A call passing frmMain and TabPage picks this one; a call with
    ''' Details and two Booleans picks the other.
    ''' </summary>
    Sub AddNewTab(ByVal fMain As frmMain, ByVal nTabPage As TabPage, ByVal fDetail As OM.Plugin.Details, Optional ByVal isBlink As Boolean = False)
    ''' <summary>
    ''' A call with only a LUser resolves here. Passing a Message as the second argument selects the
    ''' other overload.
    ''' </summary>
    Function OpenChatWindow(ByVal U As LUser, Optional ByVal isOpen As Boolean = True, Optional ByVal isBlink As Boolean = False,
                            Optional ByVal SearchMessageDate As String = "", Optional ByVal SearchMessageId As String = "", Optional ByVal SearchMessage As String = "") As ChatMaster
    ''' <summary>
    ''' The Message comes second and is required, and the seven Booleans after it are optional and
    ''' filled in order. For example, OpenChatWindow(u, m, False, True) sets isNewChat to False and
    ''' isTryToChat to True. The last five flags appear in the same order as in AddChatTabButton.
    ''' </summary>
    Function OpenChatWindow(ByVal U As LUser, ByVal msg As OM.Packet.protocol.client.Message, Optional ByVal isNewChat As Boolean = True, Optional ByVal isTryToChat As Boolean = False,
                            Optional ByVal autoSend As Boolean = False, Optional ByVal Open As Boolean = False, Optional ByVal Notes As Boolean = False,
                            Optional ByVal AlertOnStatus As Boolean = False, Optional ByVal isBlink As Boolean = False) As ChatMaster
    ''' <summary>
    ''' A single method with no overloads. Only cRoom is required, msg defaults to Nothing and every
    ''' Boolean defaults to False. That includes isOpen, which defaults to True in the first
    ''' OpenChatWindow overload.
    ''' </summary>
    Function OpenChatRoom(ByVal cRoom As OM.OMDB.DTO.ChatRoom, Optional ByVal msg As OM.Packet.protocol.client.Message = Nothing, Optional ByVal isBlinkWindow As Boolean = False,
                          Optional ByVal isOpen As Boolean = False, Optional ByVal SearchMessageDate As String = "", Optional ByVal SearchMessageId As String = "",
                          Optional ByVal SearchMessage As String = "", Optional noScrolling As Boolean = False) As ChatMaster
    ''' <summary>
    ''' Overloads differ by the second argument. A Jid picks this one, a Boolean or nothing after
    ''' roomK picks the next one, and a Jid array plus a Message picks the last. For example,
    ''' OpenGroupChat(room) can only match the needAddPresence overload.
    ''' </summary>
    Function OpenGroupChat(ByVal roomK As OM.Packet.Jid, ByVal toUserKey As Packet.Jid, Optional ByVal isActiveTab As Boolean = True, Optional ByVal isRecentTab As Boolean = False, Optional ByVal isOpen As Boolean = False, Optional ByVal isNewChat As Boolean = False,
                           Optional ByVal tabName As String = "", Optional ByVal isPluginGroupChat As Boolean = False, Optional ByVal chatHeader As String = "", Optional ByVal pluginName As String = "",
                           Optional ByVal inviteUsers As String = "", Optional ByVal SearchMessageDate As String = "", Optional ByVal SearchMessageId As String = "", Optional ByVal SearchMessage As String = "", Optional ByVal amOwner As Boolean = False, Optional ByVal remoteServerID As Long = 0) As ChatMaster
    ''' <summary>
    ''' With only roomK given, needAddPresence and isActiveTab both default to True. amOwner is
    ''' optional in all three overloads with a default of False, while remoteServerID exists only in
    ''' the first.
    ''' </summary>
    Function OpenGroupChat(ByVal roomK As OM.Packet.Jid, Optional ByVal needAddPresence As Boolean = True, Optional ByVal isActiveTab As Boolean = True,
                           Optional ByVal isBlink As Boolean = False, Optional ByVal isOpen As Boolean = False, Optional ByVal chatHeader As String = "", Optional ByVal isInvitePluginUsers As Boolean = False,
                               Optional ByVal amOwner As Boolean = False, Optional ByVal tabName As String = "",
                               Optional ByVal isRSSingleChat As Boolean = False) As ChatMaster
    ''' <summary>
    ''' Here toUserKeys and msg are both required, and amOwner is the only optional parameter.
    ''' </summary>
    Function OpenGroupChat(ByVal roomK As OM.Packet.Jid, ByVal toUserKeys As Packet.Jid(), ByVal msg As OM.Packet.protocol.client.Message, Optional ByVal amOwner As Boolean = False) As ChatMaster
    Sub DisplayNewChatLog(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ClearWebChat()
    ''' <summary>
    ''' Both methods return the Windows Forms HtmlElement type, which wraps an element of the hosted
    ''' browser document.
    ''' </summary>
    Function GetGalleryFirstMessageDiv(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) As HtmlElement
    Function GetFirstMessageDiv(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) As HtmlElement
    ''' <summary>
    ''' Takes a key string rather than ExtendsChatArgs. Both trailing flags default to False, so
    ''' DisplayDateHeader(m, k, d, True) sets only isEearlierMessage.
    ''' </summary>
    Sub DisplayDateHeader(ByVal cMaster As ChatMaster, ByVal cKey As String, ByVal sentDate As Date, Optional isEearlierMessage As Boolean = False, Optional ByVal isForward As Boolean = False)
    Function IsChatFormExsits(ByVal cKey As String) As Boolean
    Function IsWebChatFormExsits(ByVal cKey As String) As Boolean
    Function IsGroupChatFormExsits(ByVal cKey As String) As Boolean
    Function IsWebGroupChatFormExsits(ByVal cKey As String) As Boolean
    Function GetChatForm(ByVal cKey As String) As ChatMaster
    Function GetGroupChatForm(ByVal cKey As String) As ChatMaster
    ''' <summary>
    ''' Same parameters and return type as GetChatExtendsArg at the end of this interface, so one
    ''' method can implement both by naming both in its Implements clause.
    ''' </summary>
    Function GetExtendsArg(ByVal cMaster As ChatMaster, ByVal cKey As String) As ExtendsChatArgs
    ''' <summary>
    ''' Lookup by key alone, for callers that hold no ChatMaster.
    ''' </summary>
    Function GetExtendsArg(ByVal cKey As String) As ExtendsChatArgs
    Sub RemoveFormFromCollection(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' Has the same parameter list as ChangeChatTabStatus. ChangeNetworkIcon takes the same user
    ''' type but no ExtendsChatArgs.
    ''' </summary>
    Sub ChatRoomUserStatusChange(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal u As OM.User.UserInfo)
    Sub InviteVideoforGC(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal toUserKey As Packet.Jid)
    Sub ProcessPresence(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal pres As OM.Packet.protocol.client.Presence)
    Sub ProcessGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal m As OM.Packet.protocol.client.Message)
    Sub ChangeGroupChatTitle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Function CreateTitle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal count As Integer) As String
    ''' <summary>
    ''' Takes no chat or key, so its arguments cannot target a single chat. activate defaults to
    ''' False.
    ''' </summary>
    Sub DragDropfilePanel(ByVal st As Boolean, Optional activate As Boolean = False)
    Sub AddCallRequsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub GroupChatFormClosed(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub GroupChatDisableSend(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' Returns Integer, the same type as rowIndex in AddChatRoomUser and rindex in RemoveUser, so
    ''' its result can be passed to either without conversion.
    ''' </summary>
    Function FindGroupUserIndex(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String) As Integer
    Function GetGroupUserCount(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Integer
    ''' <summary>
    ''' Width and height arrive as Short, and the result is a System.Drawing Point.
    ''' </summary>
    Function GetChatToolLocation(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal ctlW As Short, ByVal ctlH As Short) As Point
    Sub ShowHistoryMenu(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ShowAddUserMenu(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub AddChatRoomUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' rowIndex defaults to -1 when the caller gives no index.
    ''' </summary>
    Sub AddChatRoomUser(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal U As LUser, Optional ByVal role As String = "", Optional rowIndex As Integer = -1)
    Sub SetTotalMembers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ChangeUserNameList(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' val is required. Leaving off the last argument makes sendToServer True, so a caller that
    ''' wants False must pass it. ChangeGroupChatSnooze works the same way.
    ''' </summary>
    Sub ChangeGroupChatNotification(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal val As Boolean, Optional ByVal sendToServer As Boolean = True)
    Sub ChangeGroupChatSnooze(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal val As Boolean, Optional ByVal sendToServer As Boolean = True)
    Sub ChangeNotificationImage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ChangeSnoozeImage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub GroupChatExit(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' rindex defaults to -1 when the caller gives no index.
    ''' </summary>
    Sub RemoveUser(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal rindex As Integer = -1)
    Function CheckChatIsEmpty(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Boolean
    Sub ChangeBGColor(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal clr As Color)
    ''' <summary>
    ''' These four members share one signature with a String name. Visual Basic ignores case in
    ''' identifiers, so UserLeftVideochat and UserLeftVoicechat also match calls written with a
    ''' capital C.
    ''' </summary>
    Sub UserJoinedVoiceChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String)
    Sub UserJoinedVideoChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String)
    Sub UserLeftVideochat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String)
    Sub UserLeftVoicechat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String)
    Sub RemoveVoiceChatIcon(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' groupChatUsers defaults to Nothing when omitted.
    ''' </summary>
    Function SendGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal groupChatUsers As List(Of OM.OMDB.DTO.GroupChatUser) = Nothing) As Boolean
    Sub AddUserToGrid(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal displayName As String)
    Sub CloseChatRoomForm(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ChangeCurrentUserStatusInGroupChat()
    Sub ChangeChatTabStatus(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal u As OM.User.UserInfo)
    Sub ChangeNetworkIcon(ByVal cForm As ChatMaster, ByVal u As OM.User.UserInfo)
    ''' <summary>
    ''' arrange defaults to True and arrowclick to False. Neither has a ByVal keyword, but both are
    ''' passed by value, which is the Visual Basic default.
    ''' </summary>
    Sub ChangeActiveTab(ByVal key As String, Optional arrange As Boolean = True, Optional arrowclick As Boolean = False)
    Sub AlertNewMessage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message, ByVal key As String, ByVal Optional isFile As Boolean = False)
    Function GetScrollJs() As String
    ''' <summary>
    ''' Scroll positions come back as Long, while GetBodyScrollRectangle and GetBodyClientRectangle
    ''' return System.Drawing Rectangles.
    ''' </summary>
    Function GetBodyScrollTop(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Long
    Function GetBodyScrollBottom(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Long
    Function GetBodyScrollRectangle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Rectangle
    Function GetBodyClientRectangle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Rectangle
    Sub UpdateUnreadMessageToAllChats(ByVal messageIDs As List(Of String))
    ''' <summary>
    ''' increaseHeight is a Short and defaults to 0.
    ''' </summary>
    Sub ScrollToElement(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal elem As HtmlElement, Optional ByVal increaseHeight As Short = 0)
    ''' <summary>
    ''' ScrollToBottom and ScrollToTop take only the chat, unlike ScrollToElement, which also needs
    ''' a target element.
    ''' </summary>
    Sub ScrollToBottom(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ScrollToTop(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' Unlike IBrowserWindowView.CloseChat, this has no isDirectClose. CloseTab carries that flag
    ''' instead.
    ''' </summary>
    Sub CloseChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal isEscape As Boolean = False)
    Sub AddControlsHandler(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' Overloaded. One takes the chat args and the other takes the key string.
    ''' </summary>
    Function IsActiveChatKey(ByVal xArg As ExtendsChatArgs) As Boolean
    ''' <summary>
    ''' Neither overload here matches IBrowserWindowView.IsActiveChatKey, which takes a ChatMaster
    ''' and a key. A class implementing both interfaces therefore needs three separate methods.
    ''' </summary>
    Function IsActiveChatKey(ByVal key As String) As Boolean
    Function GetActiveChatKey() As String
    Function IsTabExists() As Boolean
    Sub SetChatRoomPhotoOnChat(ByVal roomkey As String, ByVal img As Image, ByVal path As String)
    Sub SetUserPhotoOnChat(ByVal userID As Integer, ByVal img As Image)
    Sub ChangeToInActiveTabColor(ByVal key As String)
    Sub SetTabColor(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ChangeChatToolIcons()
    Sub ResetChatToolIcons()
    Sub ResetFont()
    Sub ResetUserObject()
    Sub DoggleSpellCheck()
    ''' <summary>
    ''' Sound takes a Short value; remote desktop and video take strings, all keyed by UpdateRDType.
    ''' </summary>
    Sub UpdateSoundSettings(ByVal rdType As UpdateRDType, ByVal value As Short)
    ''' <summary>
    ''' UpdateRemoteDesktopSettings and UpdateVideoSettings have the same signature, so a call to
    ''' the wrong one still compiles.
    ''' </summary>
    Sub UpdateRemoteDesktopSettings(ByVal rdType As UpdateRDType, ByVal value As String)
    Sub UpdateVideoSettings(ByVal rdType As UpdateRDType, ByVal value As String)
    Sub LoadSeparateChildForms()
    Sub LoadTabbedChildForms()
    Sub ReloadTabbedChildForms()
    Sub RefreshActivePluginAfterViewSwitch()
    Sub ReloadSeparateChildForms()
    Sub SetRecentOpenedChatUsers()
    ''' <summary>
    ''' Returns a Boolean outcome for a chat key string, unlike CloseTab and CloseChat, which return
    ''' nothing.
    ''' </summary>
    Function QuitChatWindow(ByVal chatKey As String) As Boolean
    Sub MoveToNextTab(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' Three Strings in a row, so a call with userName and imgPath swapped still compiles.
    ''' </summary>
    Sub ChangeTabTitleAndImage(ByVal chatKey As String, ByVal userName As String, ByVal imgPath As String)
    Sub UpdateAckIcon(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ShowAckIcon(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ChangeChatKey(ByVal u As LUser, ByVal newJKey As Packet.Jid)
    ''' <summary>
    ''' chatkey is optional, so GetActiveChatWindow() with no argument is a valid call.
    ''' </summary>
    Function GetActiveChatWindow(Optional ByVal chatkey As String = "") As ChatMaster
    ''' <summary>
    ''' Keyed by the chat string, whereas RemoveFormFromCollection takes the ChatMaster and its
    ''' ExtendsChatArgs.
    ''' </summary>
    Sub RemoveBrowserChatCollection(ByVal chatKey As String)
    Sub WebBrowserSizeChanged(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' No As clause, so this and HasGalleryElement return Object, and callers must convert the
    ''' result themselves.
    ''' </summary>
    Function HasElement(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal elementID As String)
    Function HasGalleryElement(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal elementID As String)
    ''' <summary>
    ''' Counts and indices are Short, so they stop at 32767 and a larger count overflows.
    ''' </summary>
    Function GetDivCount(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Short
    Function GetDivElementByIndex(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal indx As Short) As HtmlElement
    ''' <summary>
    ''' Both class-name members take className, so a count and the indices used with it are only
    ''' consistent when both calls pass the same className.
    ''' </summary>
    Function GetClassNameDivCount(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal className As String) As Short
    Function GetClassNameDivElementByIndex(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal className As String, ByVal indx As Short) As HtmlElement
    Function GetDocumentBody(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As HtmlElement
    Function GetGalleryDocumentBody(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As HtmlElement
    Function GetCompactViewWebTabCSS() As String
    Function GetBubbleViewWebTabCSS() As String
    Sub ShowDetailForm(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub AutoCloseTimerElapsed(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' Takes the chat key as a String instead of the ExtendsChatArgs that most members here use.
    ''' </summary>
    Function CheckBodyChat(ByVal cForm As ChatMaster, ByVal chatkey As String) As Boolean
    ''' <summary>
    ''' isDirectClose has no ByVal keyword but is still passed by value. It defaults to False, so
    ''' CloseTab(key) leaves it off.
    ''' </summary>
    Sub CloseTab(ByVal key As String, Optional isDirectClose As Boolean = False)
    Sub EditDetailScreen(ByVal oldKey As String, ByVal frm As OM.Plugin.Details)
    ''' <summary>
    ''' Short, so at most 32767 tabs can be reported.
    ''' </summary>
    Function GetTabPagesCount() As Short
    ''' <summary>
    ''' EndOrangeTimer and EndVoiceRequestTimer share one signature with each other and with their
    ''' IBrowserWindowView counterparts.
    ''' </summary>
    Sub EndOrangeTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub EndVoiceRequestTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' Three Strings in a row, with title between key and newKey, so a swapped order still
    ''' compiles. Like EditDetailScreen, it also takes a plugin Details object.
    ''' </summary>
    Sub ChangePluginTabTitle(ByVal key As String, ByVal title As String, ByVal newKey As String, ByVal frm As OM.Plugin.Details)
    ''' <summary>
    ''' ownerID is an optional ByRef. When a caller omits it, the owner value is written to a
    ''' temporary and lost.
    ''' </summary>
    Function GetGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByRef ownerID As Long = 0) As String()
    ''' <summary>
    ''' Takes no arguments and matches IBrowserWindowView.ChangeDayFinishedDateHeader exactly.
    ''' </summary>
    Sub ChangeDayFinishedDateHeader()
    ''' <summary>
    ''' Same signature as IBrowserWindowView.GetChatExtendsArg.
    ''' </summary>
    Function GetChatExtendsArg(ByVal cMaster As ChatMaster, ByVal cKey As String) As ExtendsChatArgs

End Interface
