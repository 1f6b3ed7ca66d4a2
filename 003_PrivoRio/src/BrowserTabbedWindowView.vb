Imports System.Text
Imports OM.Common

''' <summary>
''' The tabbed view (DEFAULTVIEW): one chat form, shown in the main window, holds every chat as a
''' tab of its page; a chat's arguments and form are found through BrowserChatCollection.
''' </summary>
Public Class BrowserTabbedWindowView
    Implements IBrowserWindowView

    Public Overridable ReadOnly Property GroupChatAddUserMenuExtraHeight As Short Implements IBrowserWindowView.GroupChatAddUserMenuExtraHeight
        Get
            Return 20
        End Get
    End Property

    ''' <summary>True when the chat has a tab (and so the form holding it exists).</summary>
    Public Overridable Function IsChatFormExsits(cKey As String) As Boolean Implements IBrowserWindowView.IsChatFormExsits
        Return BrowserChatCollection.CheckChatExists(cKey) AndAlso GetChatForm(cKey) IsNot Nothing
    End Function

    ''' <summary>True once the one chat form exists (the key only matters to the pop-up view).</summary>
    Public Overridable Function IsWebChatFormExsits(cKey As String) As Boolean Implements IBrowserWindowView.IsWebChatFormExsits
        Dim f As ChatMaster = GetWebChatForm()
        Return f IsNot Nothing AndAlso Not f.IsDisposed
    End Function

    Public Overridable Function IsGroupChatFormExsits(cKey As String) As Boolean Implements IBrowserWindowView.IsGroupChatFormExsits
        Return GetGroupChatForm(cKey) IsNot Nothing
    End Function

    Public Overridable Function IsWebGroupChatFormExsits(cKey As String) As Boolean Implements IBrowserWindowView.IsWebGroupChatFormExsits
        Return IsWebChatFormExsits(cKey)
    End Function

    Public Overridable Function GetChatForm(cKey As String) As ChatMaster Implements IBrowserWindowView.GetChatForm
        Try
            ' A chat with no tab yet goes to the form that holds the tabs.
            Dim ch As BrowserChat = If(String.IsNullOrEmpty(cKey), Nothing, BrowserChatCollection.GetChat(cKey))
            If ch IsNot Nothing AndAlso ch.ChatForm IsNot Nothing AndAlso Not ch.ChatForm.IsDisposed Then Return ch.ChatForm
            Dim f As ChatMaster = GetWebChatForm()
            If f IsNot Nothing AndAlso Not f.IsDisposed Then Return f
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Overridable Function GetGroupChatForm(cKey As String) As ChatMaster Implements IBrowserWindowView.GetGroupChatForm
        Return GetChatForm(cKey)
    End Function

    ''' <summary>The form registered first in Util.ChatForms: the one that hosts the tabs.</summary>
    Protected Function GetWebChatForm() As ChatMaster
        Try
            For Each f As Object In OM.File.Util.ChatForms.Values
                If TypeOf f Is ChatMaster Then Return CType(f, ChatMaster)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Overridable Sub RemoveFormFromCollection(cMaster As ChatMaster, xArg As ExtendsChatArgs) Implements IBrowserWindowView.RemoveFormFromCollection
        Try
            If xArg IsNot Nothing Then BrowserChatCollection.Remove(xArg.Key)
            ' The form goes with its last tab.
            If BrowserChatCollection.GetChatsCount() = 0 AndAlso cMaster IsNot Nothing Then OM.File.Util.ChatForms.Remove(cMaster.Key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Overridable Sub ClearWebChat() Implements IBrowserWindowView.ClearWebChat
        Try
            For Each ch As BrowserChat In BrowserChatCollection.GetChats()
                If ch.ChatForm IsNot Nothing AndAlso Not ch.ChatForm.IsDisposed Then ch.ChatForm.CloseWebChat(ch.Key, True, "", ch.ExtendsArgs.PluginName, True)
            Next
            BrowserChatCollection.ClearAll()
            OM.File.Util.ChatForms.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The chat's tab and its body (message area, named overlay_/cb_ + key) on the page.</summary>
    Public Overridable Sub AddWebUserChatTab(cMaster As ChatMaster, xArg As ExtendsChatArgs, isActive As Boolean, tabhtml As String, chattopicons As String, UserStatusHtmlClass As String) Implements IBrowserWindowView.AddWebUserChatTab
        Try
            If cMaster.IsWebBrowserDisposed(True) OrElse cMaster.webChat.Document Is Nothing Then Exit Sub
            cMaster.webChat.Document.InvokeScript("addtab", {xArg.Key, tabhtml, Func.CBit(isActive), String.Empty, Func.CBit(IS_SINGLE_WINDOW_VIEW)})
            cMaster.webChat.Document.InvokeScript("addbodycontainer", {xArg.Key, GetChatBody(xArg, chattopicons, UserStatusHtmlClass, isActive)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Overridable Sub AddWebGroupChatTab(cMaster As ChatMaster, xArg As ExtendsChatArgs, tabhtml As String, vUsersHtml As String, hUsersHtml As String, usersCount As Integer, chattopiconshtml As String, isActive As Boolean) Implements IBrowserWindowView.AddWebGroupChatTab
        Try
            If cMaster.IsWebBrowserDisposed(True) OrElse cMaster.webChat.Document Is Nothing Then Exit Sub
            cMaster.webChat.Document.InvokeScript("addtab", {xArg.Key, tabhtml, Func.CBit(isActive), String.Empty, Func.CBit(IS_SINGLE_WINDOW_VIEW)})
            cMaster.webChat.Document.InvokeScript("addbodycontainer", {xArg.Key, GetChatBody(xArg, chattopiconshtml, String.Empty, isActive)})
            cMaster.webChat.Document.InvokeScript("clearaddgroupuser", New String() {xArg.Key, vUsersHtml, hUsersHtml})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Body of a chat tab: pane chat_key (active when shown), the top icons, the message list
    ''' cb_key with its overlay_key container, and the reaction notice.
    ''' </summary>
    Public Shared Function GetChatBody(xArg As ExtendsChatArgs, topIcons As String, statusClass As String, isActive As Boolean) As String
        Dim sb As New StringBuilder
        sb.AppendFormat("<div class='chat-pane {1} {2}' id='chat_{0}'>", xArg.Key, IIf(isActive, "active", ""), statusClass)
        sb.Append(topIcons)
        sb.AppendFormat("<div class='panel-body' id='cb_{0}'><div class='overlay' id='overlay_{0}'></div></div>", xArg.Key)
        ' Group chats list their members beside (gc_v_) and above (gc_h_) the messages.
        If xArg.IsGroupChat OrElse xArg.IsChatRoom Then sb.AppendFormat("<div id='gc_v_{0}'></div><div id='gc_h_{0}'><ul class='user-list'></ul></div>", xArg.Key)
        sb.Append(BrowserHelper.GetReactNotifyHtml())
        sb.Append("</div>")
        Return sb.ToString()
    End Function

    Public Overridable Sub ChangeCurrentUserStatusInGroupChat() Implements IBrowserWindowView.ChangeCurrentUserStatusInGroupChat
        Try
            Dim currentUser As OM.User.UserInfo = UserCollection.GetUser(CInt(ExClient.Client().UserId))
            If currentUser Is Nothing Then Exit Sub
            For Each ch As BrowserChat In BrowserChatCollection.GetChats()
                If ch.ChatForm Is Nothing OrElse Not (ch.ExtendsArgs.IsGroupChat OrElse ch.ExtendsArgs.IsChatRoom) Then Continue For
                ICHAT_TABS.ChatRoomUserStatusChange(ch.ChatForm, ch.ExtendsArgs, currentUser)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Messages read elsewhere: their bullets turn to read in every open chat.</summary>
    Public Overridable Sub UpdateUnreadMessageToAllChats(messageIDs As List(Of String)) Implements IBrowserWindowView.UpdateUnreadMessageToAllChats
        Try
            If messageIDs Is Nothing OrElse messageIDs.Count = 0 Then Exit Sub
            For Each ch As BrowserChat In BrowserChatCollection.GetChats()
                If ch.ChatForm Is Nothing OrElse ch.ChatForm.IsDisposed Then Continue For
                ch.ChatForm.SetSeenMessage(ch.ExtendsArgs, messageIDs.ToArray())
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Overridable Sub SetChatRoomPhotoOnChat(roomkey As String, img As Image, path As String) Implements IBrowserWindowView.SetChatRoomPhotoOnChat
        Try
            Dim ch As BrowserChat = BrowserChatCollection.GetChat(roomkey)
            If ch Is Nothing OrElse ch.ChatForm Is Nothing Then Exit Sub
            ICHAT_TABS.ChangeTabTitleAndImage(roomkey, ch.ExtendsArgs.Name, path)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Overridable Sub SetUserPhotoOnChat(userID As Integer, img As Image) Implements IBrowserWindowView.SetUserPhotoOnChat
        Try
            If img Is Nothing Then Exit Sub
            ' The page shows the photo from a file.
            Dim path As String = IO.Path.Combine(TEMP_PATH, String.Format("chatphoto_{0}.png", userID))
            For Each ch As BrowserChat In BrowserChatCollection.GetChats()
                If ch.ChatForm Is Nothing OrElse ch.ExtendsArgs.ToUser Is Nothing OrElse ch.ExtendsArgs.ToUser.UserId <> userID Then Continue For
                If Not IO.File.Exists(path) Then img.Save(path, Imaging.ImageFormat.Png)
                If ch.ChatForm.webChat.Document IsNot Nothing Then ch.ChatForm.webChat.Document.InvokeScript("changephoto", New String() {ch.Key, path})
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Overridable Sub CloseChat(cForm As ChatMaster, xArg As ExtendsChatArgs, Optional isEscape As Boolean = False, Optional isDirectClose As Boolean = False) Implements IBrowserWindowView.CloseChat
        Try
            If cForm Is Nothing OrElse xArg Is Nothing Then Exit Sub
            cForm.CloseWebChat(xArg.Key, isEscape, String.Empty, xArg.PluginName, isDirectClose)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Overridable Sub WebBrowserSizeChanged(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IBrowserWindowView.WebBrowserSizeChanged
        Try
            If cForm.IsWebBrowserDisposed(True) OrElse cForm.webChat.Document Is Nothing Then Exit Sub
            cForm.webChat.Document.InvokeScript("resizechattabs")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>A message for a tab not in view: the tab shows its alert and the window flashes.</summary>
    Public Overridable Sub AlertNewMessage(cForm As ChatMaster, xArg As ExtendsChatArgs, msg As OM.Packet.protocol.client.Message, key As String, Optional isFile As Boolean = False) Implements IBrowserWindowView.AlertNewMessage
        Try
            If cForm Is Nothing OrElse xArg Is Nothing Then Exit Sub
            cForm.ChangeEmojiMsgToCodeIntab(xArg, msg, isFile)
            If Not IsActiveChatKey(cForm, key) Then cForm.ChangeChatWindowState(xArg, msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Overridable Function IsActiveChatKey(cForm As ChatMaster, key As String) As Boolean Implements IBrowserWindowView.IsActiveChatKey
        Try
            If cForm Is Nothing OrElse cForm._sendKey Is Nothing OrElse String.IsNullOrEmpty(key) Then Return False
            Return cForm._sendKey.Bare = key OrElse cForm._sendKey.Bare = PluginKey(key)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    Public Overridable Function GetCompactViewWebTabCSS() As String Implements IBrowserWindowView.GetCompactViewWebTabCSS
        Return BrowserHelper.GetCommonCSS()
    End Function

    Public Overridable Function GetBubbleViewWebTabCSS() As String Implements IBrowserWindowView.GetBubbleViewWebTabCSS
        Return BrowserHelper.GetCommonCSS()
    End Function

    ''' <summary>The history menu opens where the user clicked.</summary>
    Public Overridable Sub ShowHistoryMenu(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IBrowserWindowView.ShowHistoryMenu
        Try
            If xArg Is Nothing Then Exit Sub
            cForm.SelectChatHistoryContextMenu(xArg)
            cForm.mnuHistory.Show(Cursor.Position)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each minute (TmrChatclose) the chats left for another tab (AutoCloseChatHelper) count a
    ''' minute; one left for CLOSE_INACTIVE_CHAT_MIN minutes is closed. The current chat (xArg) stays.
    ''' </summary>
    Public Overridable Sub AutoCloseTimerElapsed(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IBrowserWindowView.AutoCloseTimerElapsed
        Try
            For Each key In AutoCloseChatHelper.GetChats()
                Dim idle As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(key)
                If idle Is Nothing OrElse idle Is xArg Then
                    AutoCloseChatHelper.RemoveChat(key)
                Else
                    idle.ChatCloseInterval += 1
                    If idle.ChatCloseInterval < CLOSE_INACTIVE_CHAT_MIN Then Continue For
                    AutoCloseChatHelper.RemoveChat(key)
                    CloseChat(cForm, idle, False, True)
                End If
            Next
            If AutoCloseChatHelper.ChatCount() = 0 Then cForm.StopAutoCloseTimer(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>A plug-in screen that changed its key: its tab is built again under the new key.</summary>
    Public Overridable Sub EditDetailScreen(oldKey As String, frm As OM.Plugin.Details) Implements IBrowserWindowView.EditDetailScreen
        Try
            Dim ch As BrowserChat = BrowserChatCollection.GetChat(oldKey)
            If ch Is Nothing Then Exit Sub
            Dim cForm As ChatMaster = ch.ChatForm
            If cForm IsNot Nothing AndAlso cForm.webChat.Document IsNot Nothing Then cForm.webChat.Document.InvokeScript("closechattabheader", New String() {oldKey, Func.CBit(IS_SINGLE_WINDOW_VIEW)})
            BrowserChatCollection.Remove(oldKey)
            ICHAT_TABS.OpenPlugin(frm.Key, frm)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The page's tab strip: addtab hands each new tab to tabSet.</summary>
    Public Overridable Function GetHorizontalScrollTabsJS() As String Implements IBrowserWindowView.GetHorizontalScrollTabsJS
        Return "var tabSet = { addTab: function (html) { document.getElementById('chattabs').insertAdjacentHTML('beforeend', html); } };" & vbCrLf &
               "function initscrolltab() { }"
    End Function

    Public Overridable Function GetHorizontalScrollTabsCSS() As String Implements IBrowserWindowView.GetHorizontalScrollTabsCSS
        Return "#chattabs { white-space: nowrap; overflow: hidden; } #chattabs .tab { display: inline-block; }"
    End Function

    Public Overridable Sub EndOrangeTimer(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IBrowserWindowView.EndOrangeTimer
        Try
            If cForm._tmrOrange IsNot Nothing Then
                cForm._tmrOrange.Stop()
                cForm._tmrOrange.Dispose()
                cForm._tmrOrange = Nothing
            End If
            If xArg IsNot Nothing Then cForm.ChangeMsgtimeColor(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Overridable Sub EndVoiceRequestTimer(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IBrowserWindowView.EndVoiceRequestTimer
        Try
            If cForm._tmrvoicerequest Is Nothing Then Exit Sub
            cForm._tmrvoicerequest.Stop()
            cForm._tmrvoicerequest.Dispose()
            cForm._tmrvoicerequest = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>After midnight the "Today" headers of the open chats become dated ones.</summary>
    Public Overridable Sub ChangeDayFinishedDateHeader() Implements IBrowserWindowView.ChangeDayFinishedDateHeader
        Try
            For Each ch As BrowserChat In BrowserChatCollection.GetChats()
                If ch.ChatForm Is Nothing OrElse ch.ChatForm.IsWebBrowserDisposed(False) OrElse ch.ChatForm.webChat.Document Is Nothing Then Continue For
                ch.ChatForm.webChat.Document.InvokeScript("changedayfinisheddateheader", New String() {ch.Key})
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Overridable Function GetChatExtendsArg(cMaster As ChatMaster, cKey As String) As ExtendsChatArgs Implements IBrowserWindowView.GetChatExtendsArg
        Return BrowserChatCollection.GetExtendsChatArg(cKey)
    End Function

End Class
