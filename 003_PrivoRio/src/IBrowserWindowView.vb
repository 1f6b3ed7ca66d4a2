Imports System.Drawing
''' <summary>
''' Many members share names with IChatTabs but differ in parameters: CloseChat here adds
''' isDirectClose, and IsActiveChatKey takes the form as well as a key.
''' </summary>
Public Interface IBrowserWindowView

    ''' <summary>
    ''' Read-only and typed Short, so implementers supply only a getter and the value must fit in
    ''' the range -32768 to 32767.
    ''' </summary>
    ReadOnly Property GroupChatAddUserMenuExtraHeight As Short
    ''' <summary>
    ''' The spelling "Exsits" must be matched exactly by implementers and callers. Renaming it
    ''' breaks every Implements clause.
    ''' </summary>
    Function IsChatFormExsits(ByVal cKey As String) As Boolean
    ''' <summary>
    ''' This member and the next two have the same parameter list and return type as
    ''' IsChatFormExsits, so the compiler cannot catch a call to the wrong one. Only the name tells
    ''' them apart.
    ''' </summary>
    Function IsWebChatFormExsits(ByVal cKey As String) As Boolean
    Function IsGroupChatFormExsits(ByVal cKey As String) As Boolean
    Function IsWebGroupChatFormExsits(ByVal cKey As String) As Boolean
    Function GetChatForm(ByVal cKey As String) As ChatMaster
    Function GetGroupChatForm(ByVal cKey As String) As ChatMaster
    Sub RemoveFormFromCollection(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ClearWebChat()
    ''' <summary>
    ''' isActive is the third parameter here but the last in AddWebGroupChatTab, so positional calls
    ''' to the two methods must order their arguments differently. isActive has no ByVal keyword but
    ''' is still passed by value, which is the Visual Basic default.
    ''' </summary>
    Sub AddWebUserChatTab(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, isActive As Boolean, ByVal tabhtml As String, ByVal chattopicons As String, ByVal UserStatusHtmlClass As String)
    Sub AddWebGroupChatTab(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal tabhtml As String, ByVal vUsersHtml As String, ByVal hUsersHtml As String, ByVal usersCount As Integer, ByVal chattopiconshtml As String, ByVal isActive As Boolean)
    Sub ChangeCurrentUserStatusInGroupChat()
    Sub UpdateUnreadMessageToAllChats(ByVal messageIDs As List(Of String))
    Sub SetChatRoomPhotoOnChat(ByVal roomkey As String, ByVal img As Image, ByVal path As String)
    Sub SetUserPhotoOnChat(ByVal userID As Integer, ByVal img As Image)
    ''' <summary>
    ''' The two optional Booleans sit side by side, so CloseChat(f, x, True) sets isEscape. To set
    ''' only isDirectClose, a caller needs a named argument such as isDirectClose:=True.
    ''' </summary>
    Sub CloseChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional isEscape As Boolean = False, Optional isDirectClose As Boolean = False)
    Sub WebBrowserSizeChanged(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' Identical to IChatTabs.AlertNewMessage, including the isFile default of False, so one method
    ''' can implement both members.
    ''' </summary>
    Sub AlertNewMessage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message, ByVal key As String, ByVal Optional isFile As Boolean = False)
    Function IsActiveChatKey(ByVal cForm As ChatMaster, ByVal key As String) As Boolean
    Function GetCompactViewWebTabCSS() As String
    Function GetBubbleViewWebTabCSS() As String
    Sub ShowHistoryMenu(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub AutoCloseTimerElapsed(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub EditDetailScreen(ByVal oldKey As String, ByVal frm As OM.Plugin.Details)
    Function GetHorizontalScrollTabsJS() As String
    Function GetHorizontalScrollTabsCSS() As String
    ''' <summary>
    ''' EndOrangeTimer and EndVoiceRequestTimer have the same signature as each other and as their
    ''' IChatTabs counterparts.
    ''' </summary>
    Sub EndOrangeTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub EndVoiceRequestTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ChangeDayFinishedDateHeader()
    ''' <summary>
    ''' Same parameters and return type as IChatTabs.GetExtendsArg(ChatMaster, String) under a
    ''' different name, so one method can list both members in its Implements clause.
    ''' </summary>
    Function GetChatExtendsArg(ByVal cMaster As ChatMaster, ByVal cKey As String) As ExtendsChatArgs
End Interface
