' Bridges the IChatTabs interface to chat tabs drawn inside an embedded web browser, mostly by
' calling named JavaScript functions through InvokeScript with the tab key as the first argument.
' BrowserChatCollection is the shared record of open tabs; the code keeps it in step with
' Util.ChatForms, the per-tab ExtendsChatArgs and the page's own DOM. Plugin tabs follow the path
' AddNewTab, then OpenPlugin, then AddPlugin, which registers a BrowserChat. AddWebPluginTab then
' injects tab and body HTML, with the body built by GetPluginBody. Many members only delegate to
' IBROWSER_WINDOW_VIEW, and most wrap their work in Try/Catch that logs through Func.LogData
' instead of raising.
Imports System.Text
Imports OM.Common

Partial Public Class BrowserChatTabs
    Implements IChatTabs

    ''' <summary>
    ''' Acts only in DEFAULTVIEW when a tab exists, and targets the active chat key. Ordinary chats
    ''' forward st to DisableDragControls on their ChatMaster. Plugin tabs find their detail form by
    ''' PluginName in the matching Util collection and raise RaiseEnablePanelForDragDrop(st).
    ''' </summary>
    Public Sub DragDropfilePanel(st As Boolean, Optional activate As Boolean = False) Implements IChatTabs.DragDropfilePanel
        Try
            If (DEFAULTVIEW) Then
                If (Not ICHAT_TABS.IsTabExists()) Then
                    Exit Sub
                End If
                Dim chatKey = ICHAT_TABS.GetActiveChatKey()
                Dim xArgs = ICHAT_TABS.GetExtendsArg(chatKey)
                If xArgs Is Nothing Then
                    ' Plugin tabs can be registered under PluginKey(chatKey) rather than the raw
                    ' key, so a second lookup is tried before giving up.
                    xArgs = ICHAT_TABS.GetExtendsArg(PluginKey(chatKey))
                    If (xArgs Is Nothing) Then
                        Exit Sub
                    End If
                End If

                If (Not xArgs.IsPlugin) Then
                    Dim cForm As ChatMaster
                    ' Keys containing "conference." are treated as group chats and are looked up
                    ' among group chat forms; all other keys are looked up among one-to-one forms.
                    If (chatKey.Contains("conference.")) Then
                        If (ICHAT_TABS.IsGroupChatFormExsits(chatKey)) Then
                            cForm = ICHAT_TABS.GetGroupChatForm(chatKey)
                        End If
                    ElseIf (ICHAT_TABS.IsChatFormExsits(chatKey)) Then
                        cForm = ICHAT_TABS.GetChatForm(chatKey)
                    End If
                    If cForm IsNot Nothing Then
                        cForm.DisableDragControls(xArgs, st)
                    End If
                Else
                    Dim pDetail As OM.Plugin.Details
                    ' A plugin name not listed here leaves pDetail as Nothing, so nothing is
                    ' raised for it.
                    Select Case xArgs.PluginName
                        Case "Mail"
                            pDetail = Util.MailForms.Item(xArgs.Key)
                        Case "Announcement"
                            pDetail = Util.GetAnnouncementForm(xArgs.Key)
                        Case "Reminder"
                            pDetail = Util.ReminderForms.Item(xArgs.Key)
                        Case "Meeting"
                            pDetail = Util.MeetingForms.Item(xArgs.Key)
                        Case "OutputDesk"
                            pDetail = Util.DeskForms.Item(xArgs.Key)
                        Case "Obo"
                            pDetail = Util.AiChatForms.Item(xArgs.Key)
                        Case "Task"
                            pDetail = Util.TaskForms.Item(xArgs.Key)
                    End Select
                    If (pDetail IsNot Nothing) Then
                        pDetail.RaiseEnablePanelForDragDrop(st)
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks every tracked browser chat and records it in the recent-users list. Rooms and group
    ''' chats are recorded by tab key, and one-to-one chats by the peer's UserId. Chats with no
    ''' ToUser are skipped, and the existence check keeps the list free of duplicates.
    ''' </summary>
    Public Sub SetRecentOpenedChatUsers() Implements IChatTabs.SetRecentOpenedChatUsers
        Try
            Dim bArray = BrowserChatCollection.GetChats()

            If bArray Is Nothing Then
                Exit Sub
            End If

            Dim bKey As String
            For Each b In bArray
                If b.ExtendsArgs.IsChatRoom OrElse b.ExtendsArgs.IsGroupChat Then
                    bKey = b.Key
                Else
                    If (b.ExtendsArgs.ToUser Is Nothing) Then
                        Continue For
                    End If
                    bKey = b.ExtendsArgs.ToUser.UserId
                End If

                If (Not RecentUsersHelper.CheckRecentUserExists(bKey)) Then
                    RecentUsersHelper.AddRecentUser(bKey)
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True in every case, including when an exception was logged. In DEFAULTVIEW only the
    ''' tab is closed through CloseChat; in other views the whole form is closed.
    ''' </summary>
    Public Function QuitChatWindow(chatKey As String) As Boolean Implements IChatTabs.QuitChatWindow
        Try
            Dim cForm = GetChatForm(chatKey)
            If (DEFAULTVIEW) Then
                CloseChat(cForm, GetExtendsArg(cForm, chatKey), False)
            Else
                cForm.Close()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Single-window view scripts "movenexttab" with no argument. Other views pass the current tab
    ''' key to "movetonexttab" so the page knows which tab to move from.
    ''' </summary>
    Public Sub MoveToNextTab(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.MoveToNextTab
        Try
            If (IS_SINGLE_WINDOW_VIEW) Then
                cForm.webChat.Document.InvokeScript("movenexttab")
            Else
                cForm.webChat.Document.InvokeScript("movetonexttab", {xArg.Key})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns silently when no group chat form exists for the key; only imgPath is sent to the
    ''' page, through changephoto.
    ''' </summary>
    Public Sub ChangeTabTitleAndImage(chatKey As String, userName As String, imgPath As String) Implements IChatTabs.ChangeTabTitleAndImage
        Try
            Dim gForm = GetGroupChatForm(chatKey)
            If (gForm Is Nothing) Then
                Exit Sub
            End If
            gForm.webChat.Document.InvokeScript("changephoto", {chatKey, imgPath})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub UpdateAckIcon(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.UpdateAckIcon
        Try
            ' The unread-ack lookup result is turned into a Short by Func.CBit, then passed as a
            ' string flag to the page's showack script.
            Dim showAck As Short = Func.CBit(AckUnreadMessageCollection.CheckUserExists(xArg.Key))
            cForm.webChat.Document.InvokeScript("showack", {xArg.Key, CStr(showAck)})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ShowAckIcon(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.ShowAckIcon
        UpdateAckIcon(cForm, xArg)
    End Sub

    ''' <summary>
    ''' Re-keys an open one-to-one chat when the user's JID changes. Both the form and its args must
    ''' exist, or nothing is touched. Objects are updated first, then the page, then the keyed
    ''' collections, and the user status is refreshed last.
    ''' </summary>
    Public Sub ChangeChatKey(u As LUser, newJKey As OM.Packet.Jid) Implements IChatTabs.ChangeChatKey
        Try
            Dim oldKey = u.Key
            Dim newKey = newJKey.Bare
            Dim cForm = GetChatForm(u.Key)
            If (cForm Is Nothing) Then
                Exit Sub
            End If
            Dim xArg = GetExtendsArg(u.Key)
            If xArg Is Nothing Then
                Exit Sub
            End If
            u.JKey = newJKey
            ' The form's send key is replaced only if it still points at the old bare key, so a
            ' form already targeting another resource is left alone.
            If (cForm._sendKey.Bare = oldKey) Then
                cForm._sendKey = newJKey
                cForm.Key = newKey
            End If
            xArg.Key = newKey
            xArg.SendKey = newJKey
            ' The page still identifies the tab by the old key, so both keys go to changeuserkey,
            ' along with the tab number and freshly built top-bar HTML.
            cForm.webChat.Document.InvokeScript("changeuserkey", {oldKey, newKey, CStr(GetChatTab(u)), GetChatTopInnerHTML(xArg)})
            Dim bchat = BrowserChatCollection.GetChat(oldKey)
            bchat.Key = newKey
            ' Both collections are keyed by chat key, so each entry is removed under the old key
            ' and added back under the new one to keep later lookups by newKey working.
            Util.ChatForms.Remove(oldKey)
            Util.ChatForms.Add(newKey, cForm)
            BrowserChatCollection.Remove(oldKey)
            BrowserChatCollection.Add(newKey, bchat)
            BrowserHelper.ChangeUserStatus(cForm, u, -1, Nothing)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Javascript Browser Events"
    ''' <summary>
    ''' In Popup view each chat has its own form, so a key is needed: an empty key returns Nothing
    ''' because cForm is never assigned. A one-to-one form is tried before a group form. Other views
    ''' share one form, fetched without a key.
    ''' </summary>
    Public Function GetActiveChatWindow(Optional chatkey As String = "") As ChatMaster Implements IChatTabs.GetActiveChatWindow
        Try
            Dim cForm As ChatMaster

            If (WINDOW_VIEW = WindowViewType.Popup) Then
                If String.IsNullOrEmpty(chatkey) Then
                    Return cForm
                End If
                If (IsChatFormExsits(chatkey)) Then
                    cForm = GetChatForm(chatkey)
                End If

                If (cForm Is Nothing AndAlso IsGroupChatFormExsits(chatkey)) Then
                    cForm = GetGroupChatForm(chatkey)
                End If
            Else
                cForm = GetChatForm()
            End If

            Return cForm
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Sub RemoveBrowserChatCollection(chatKey As String) Implements IChatTabs.RemoveBrowserChatCollection
        Try
            BrowserChatCollection.Remove(chatKey)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub WebBrowserSizeChanged(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.WebBrowserSizeChanged
        Try
            IBROWSER_WINDOW_VIEW.WebBrowserSizeChanged(cForm, xArg)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A disposed browser yields False without running script. Otherwise the page's answer is "1"
    ''' for present, and Nothing or any other value means absent.
    ''' </summary>
    Public Function HasGalleryElement(cForm As ChatMaster, xArg As ExtendsChatArgs, elementID As String) Implements IChatTabs.HasGalleryElement
        Try
            If (cForm.webChat.IsDisposed) Then
                Return False
            End If
            Dim hasElement As String = cForm.webChat.Document.InvokeScript("hasgalleryelementbyquery", {xArg.Key, elementID})
            If (hasElement Is Nothing) Then
                Return False
            Else
                Return hasElement.Equals("1")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same contract as HasGalleryElement, using the page's haselementbyquery script.
    ''' </summary>
    Public Function HasElement(cForm As ChatMaster, xArg As ExtendsChatArgs, elementID As String) Implements IChatTabs.HasElement
        Try
            If (cForm.webChat.IsDisposed) Then
                Return False
            End If
            Dim elementValue As String = cForm.webChat.Document.InvokeScript("haselementbyquery", {xArg.Key, elementID})
            If (elementValue Is Nothing) Then
                Return False
            Else
                Return elementValue.Equals("1")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The script result is converted implicitly to Short; on an exception the function falls
    ''' through and returns 0.
    ''' </summary>
    Public Function GetDivCount(cForm As ChatMaster, xArg As ExtendsChatArgs) As Short Implements IChatTabs.GetDivCount
        Try
            Return cForm.webChat.Document.InvokeScript("getdivcount", {xArg.Key})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The page script returns only an element id, which is then resolved through GetElementById. A
    ''' Nothing id means there is no div at that index.
    ''' </summary>
    Public Function GetDivElementByIndex(cForm As ChatMaster, xArg As ExtendsChatArgs, indx As Short) As HtmlElement Implements IChatTabs.GetDivElementByIndex
        Try
            Dim divID As String = cForm.webChat.Document.InvokeScript("getdiv", {xArg.Key, CStr(indx)})
            If (divID Is Nothing) Then
                Return Nothing
            End If
            Return cForm.webChat.Document.GetElementById(divID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Function GetClassNameDivCount(cForm As ChatMaster, xArg As ExtendsChatArgs, className As String) As Short Implements IChatTabs.GetClassNameDivCount
        Try
            Return cForm.webChat.Document.InvokeScript("getclassnamedivcount", {xArg.Key, className})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same as GetDivElementByIndex, but counts only divs carrying className; the index is sent to
    ''' the script as a string.
    ''' </summary>
    Public Function GetClassNameDivElementByIndex(cForm As ChatMaster, xArg As ExtendsChatArgs, className As String, indx As Short) As HtmlElement Implements IChatTabs.GetClassNameDivElementByIndex
        Try
            Dim divID As String = cForm.webChat.Document.InvokeScript("getclassnamediv", {xArg.Key, className, CStr(indx)})
            If (divID Is Nothing) Then
                Return Nothing
            End If
            Return cForm.webChat.Document.GetElementById(divID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The "cb_" prefix matches the panel-body id written by GetPluginBody, so both chat and plugin
    ''' tabs expose their body under the same scheme.
    ''' </summary>
    Public Function GetDocumentBody(cForm As ChatMaster, xArg As ExtendsChatArgs) As HtmlElement Implements IChatTabs.GetDocumentBody
        Try
            Return cForm.webChat.Document.GetElementById(String.Format("cb_{0}", xArg.Key))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Gallery containers are looked up by a "gallery_" plus tab key id.
    ''' </summary>
    Public Function GetGalleryDocumentBody(cForm As ChatMaster, xArg As ExtendsChatArgs) As HtmlElement Implements IChatTabs.GetGalleryDocumentBody
        Try
            Return cForm.webChat.Document.GetElementById(String.Format("gallery_{0}", xArg.Key))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Function GetCompactViewWebTabCSS() As String Implements IChatTabs.GetCompactViewWebTabCSS
        Return IBROWSER_WINDOW_VIEW.GetCompactViewWebTabCSS()
    End Function

    Public Function GetBubbleViewWebTabCSS() As String Implements IChatTabs.GetBubbleViewWebTabCSS
        Return IBROWSER_WINDOW_VIEW.GetBubbleViewWebTabCSS()
    End Function

    Public Sub ShowDetailForm(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.ShowDetailForm
        Try
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Public Sub AutoCloseTimerElapsed(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.AutoCloseTimerElapsed
        IBROWSER_WINDOW_VIEW.AutoCloseTimerElapsed(cForm, xArg)
    End Sub

    Public Sub ChangeDayFinishedDateHeader() Implements IChatTabs.ChangeDayFinishedDateHeader
        Try
            IBROWSER_WINDOW_VIEW.ChangeDayFinishedDateHeader()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Plugin"

    ''' <summary>
    ''' Forwards to the four-argument overload with the main form and no TabPage; isTryToChat is not
    ''' passed on.
    ''' </summary>
    Public Sub AddNewTab(fDetail As OM.Plugin.Details, isTryToChat As Boolean, isBlink As Boolean) Implements IChatTabs.AddNewTab
        Try
            AddNewTab(frmMain, Nothing, fDetail, isBlink)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only a frmChat detail is hosted directly. It replaces the chat detail panel: the old panel
    ''' is disposed, and a fresh PanelEx filling Panel2 of stcMain receives the form. Every other
    ''' detail type goes to OpenPlugin.
    ''' </summary>
    Public Sub AddNewTab(fMain As frmMain, nTabPage As TabPage, fDetail As OM.Plugin.Details, Optional isBlink As Boolean = False) Implements IChatTabs.AddNewTab
        Try
            Dim cForm As ChatMaster = GetChatForm(fDetail.Key)
            Dim isChat As Boolean
            If (fDetail.GetType() Is GetType(frmChat)) Then
                isChat = True
            Else
                OpenPlugin(fDetail.Key, fDetail, isBlink)
                Exit Sub
            End If
            If (isChat OrElse cForm Is Nothing) Then
                fMain.DisposeChatDetailPanel()
                frmMain.pnlChatDetail = New PanelEx()
                frmMain.pnlChatDetail.Dock = DockStyle.Fill
                fDetail.Dock = DockStyle.Fill
                frmMain.pnlChatDetail.Controls.Add(fDetail)
                frmMain.pnlChatDetail.BringToFront()
                fMain.stcMain.Panel2.Controls.Add(frmMain.pnlChatDetail)
                If fMain.WindowState = FormWindowState.Maximized Then
                    fMain.stcMain.SplitterDistance = fMain.stcMain.SplitterDistance + 2
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing while CLOSE_CANCEL is set. A tracked key is closed through the window view if
    ''' it has a form, and otherwise is only dropped from the collection. An untracked key with no
    ''' chats left resets CHAT_KEY and hides the detail panel.
    ''' </summary>
    Public Sub CloseTab(key As String, Optional ByVal isDirectClose As Boolean = False) Implements IChatTabs.CloseTab
        Try
            If (CLOSE_CANCEL) Then Exit Sub
            If (BrowserChatCollection.CheckChatExists(key)) Then
                Dim xArgs = GetExtendsArg(key)
                Dim cForm = GetChatForm(key)
                ' IsPlugin is cleared on the args before they reach CloseChat.
                xArgs.IsPlugin = False
                If (cForm IsNot Nothing) Then
                    IBROWSER_WINDOW_VIEW.CloseChat(cForm, xArgs, True, isDirectClose)
                Else
                    ICHAT_TABS.RemoveBrowserChatCollection(key)
                End If
            ElseIf (BrowserChatCollection.GetChatsCount = 0) Then
                CHAT_KEY = ""
                frmMain.DisposeChatDetailPanel()
                frmMain.HideChatPanelWithMinSize(True)
            End If
        Catch ex As Exception
            Func.LogData("CloseTab", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Get-or-create. An existing entry is returned unchanged. A new one gets SendKey from
    ''' CreateJID(key), MessageType -1, IsPlugin True and the form's PluginName, and is added to the
    ''' collection before being returned. It returns Nothing if an exception is logged.
    ''' </summary>
    Public Function AddPlugin(key As String, pluginFrm As OM.Plugin.Details) As BrowserChat Implements IChatTabs.AddPlugin
        Try
            Dim bChat = BrowserChatCollection.GetChat(key)
            If (bChat Is Nothing) Then
                bChat = New BrowserChat()
                bChat.Key = key
                bChat.ExtendsArgs.Key = key
                bChat.ExtendsArgs.SendKey = CreateJID(key)
                bChat.ExtendsArgs.MessageType = -1
                bChat.ExtendsArgs.IsPlugin = True
                bChat.ExtendsArgs.PluginName = pluginFrm.PluginName
                BrowserChatCollection.Add(key, bChat)
            End If
            Return bChat
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' isNewForm means a new BrowserChat entry was created, not a new window. isChatForm means a
    ''' new frmChat was built and shown. When the browser form already exists, its active tab is
    ''' scrolled to the bottom and drag controls are enabled before anything else happens.
    ''' </summary>
    Public Sub OpenPlugin(key As String, pluginFrm As OM.Plugin.Details, Optional isBlink As Boolean = False) Implements IChatTabs.OpenPlugin
        Try
            Dim isChatForm As Boolean
            Dim isNewForm As Boolean
            Dim bChat = BrowserChatCollection.GetChat(key)
            If (bChat Is Nothing) Then
                isNewForm = True
                bChat = AddPlugin(key, pluginFrm)
                bChat.ExtendsArgs.Name = pluginFrm.Text
            End If
            Dim cForm As ChatMaster
            If (Not IBROWSER_WINDOW_VIEW.IsWebChatFormExsits(key)) Then
                cForm = New frmChat(pluginFrm)
                frmMain.ShowDetailForm(cForm, False, False)
                cForm.AddControlsHandler(bChat.ExtendsArgs)
                isChatForm = True
            Else
                cForm = GetChatForm(key)
                BrowserHelper.SetActiveTabScrollBottom(cForm, cForm.GetExtendsArg())
                cForm.DisableDragControls(bChat.ExtendsArgs, True)
            End If
            If (isNewForm) Then
                ' The scroll position is read before the tab is added. A blinking tab is added
                ' inactive, so the previous position can be restored and the visible tab does not
                ' jump.
                Dim orgTop = GetActiveTabScrollTop(cForm)
                AddWebPluginTab(cForm, bChat.ExtendsArgs, Not isBlink, pluginFrm)
                If (isBlink) Then SetActiveTabScrollTop(cForm, orgTop)
            End If

            If (bChat.ExtendsArgs.PluginName = "Announcement") Then
                frmMain.ShowMainformstate(False)
                If (DEFAULTVIEW) Then
                    frmMain.ShowMainWindow()
                End If
            End If

            ' ShowPlugin is called only for a freshly created frmChat, and its second argument
            ' always ends up equal to isBlink.
            If (Not isBlink) Then
                If (isChatForm) Then cForm.ShowPlugin(bChat.ExtendsArgs, False)
            ElseIf (isChatForm) Then
                cForm.ShowPlugin(bChat.ExtendsArgs, isBlink)
            End If

            ' Plugin keys are added to the recent grid only while the recent tab is selected, only
            ' for AI or Obo group chat keys, and only once.
            If (RECENT_TAB_SELECTED) Then
                If (Actions.IsAiChatGroupChat(key) OrElse Actions.IsOboGroupChat(key)) Then
                    If Not frmUsers.IsExistsInRecent(key) Then
                        frmUsers.AddOpenChatwindowToRecentGrid(key, False, False, False, True)
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needs a loaded document, or nothing happens. For merged announcements the plugin name goes
    ''' to the page, and checkplugintabexists returning "1" stops a second tab for the same plugin.
    ''' Otherwise the tab header is added with addtab, then its body with addbodycontainer.
    ''' </summary>
    Public Sub AddWebPluginTab(cMaster As ChatMaster, xArg As ExtendsChatArgs, isActive As Boolean, pluginFrm As OM.Plugin.Details)
        Try
            If (cMaster.webChat.Document IsNot Nothing) Then
                Dim tabKey = xArg.Key
                Dim pluginName = String.Empty
                If (IsMergeAnnouncement(xArg)) Then
                    pluginName = xArg.PluginName
                    Dim existTab = cMaster.webChat.Document.InvokeScript("checkplugintabexists", {xArg.PluginName})
                    If (existTab.Equals("1")) Then
                        Exit Sub
                    End If
                End If
                Dim tabhtml As String = BrowserHelper.GetPluginTab(xArg, pluginFrm)
                ' Both flags go to the script as Func.CBit values: whether the new tab becomes
                ' active, and whether the single-window layout is in use.
                cMaster.webChat.Document.InvokeScript("addtab", {xArg.Key, tabhtml, Func.CBit(isActive), pluginName, Func.CBit(IS_SINGLE_WINDOW_VIEW)})
                Dim bodyhtml As String = GetPluginBody(xArg, pluginFrm, tabKey, isActive)
                cMaster.webChat.Document.InvokeScript("addbodycontainer", {tabKey, bodyhtml})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an outer chat-pane div wrapping an empty panel-body and the react-notify HTML. For
    ''' tabKey "Mail1" and isActive True the output begins "&lt;div class='chat-pane active'
    ''' id='chat_Mail1'&gt;&lt;div class='panel-body' id='cb_Mail1'&gt;&lt;/div&gt;". When isActive
    ''' is False the class is just "chat-pane ".
    ''' </summary>
    Public Function GetPluginBody(xArg As ExtendsChatArgs, frm As OM.Plugin.Details, tabKey As String, isActive As Boolean)
        Try
            Dim sb As New StringBuilder

            sb.AppendFormat("<div class='chat-pane {1}' id='chat_{0}'>", tabKey, IIf(isActive, "active", ""))

            sb.AppendFormat("<div class='panel-body' id='cb_{0}'>", tabKey)
            sb.Append("</div>")
            sb.Append(BrowserHelper.GetReactNotifyHtml())
            sb.Append("</div>")
            Return sb.ToString()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Sub EditDetailScreen(oldKey As String, frm As OM.Plugin.Details) Implements IChatTabs.EditDetailScreen
        IBROWSER_WINDOW_VIEW.EditDetailScreen(oldKey, frm)
    End Sub

    Public Function GetTabPagesCount() As Short Implements IChatTabs.GetTabPagesCount
        ' Counts BrowserChatCollection entries, so plugin tabs registered by AddPlugin are counted
        ' along with chats.
        Return BrowserChatCollection.GetChatsCount()
    End Function

    Public Sub EndVoiceRequestTimer(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.EndVoiceRequestTimer
        IBROWSER_WINDOW_VIEW.EndVoiceRequestTimer(cForm, xArg)
    End Sub

    Public Sub EndOrangeTimer(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.EndOrangeTimer
        IBROWSER_WINDOW_VIEW.EndOrangeTimer(cForm, xArg)
    End Sub

    ''' <summary>
    ''' When the key changed, only a "NewNote" key is handed to EditDetailScreen, which receives the
    ''' old key and the form. When the key is unchanged, the title is updated in place through the
    ''' page's changetitle script.
    ''' </summary>
    Sub ChangePluginTabTitle(key As String, title As String, newKey As String, frm As OM.Plugin.Details) Implements IChatTabs.ChangePluginTabTitle
        Try
            If (key <> newKey) Then
                If (key = "NewNote") Then
                    ICHAT_TABS.EditDetailScreen(key, frm)
                End If
            Else
                Dim cForm = GetChatForm(newKey)
                If (cForm IsNot Nothing) Then
                    cForm.webChat.Document.InvokeScript("changetitle", {newKey, title})
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns early for a missing or disposed form. Calls from other threads are re-posted to the
    ''' form's UI thread with BeginInvoke, because the WinForms browser document must be used on the
    ''' thread that owns the control.
    ''' </summary>
    Public Sub ChangeNetworkIcon(cForm As ChatMaster, u As OM.User.UserInfo) Implements IChatTabs.ChangeNetworkIcon
        Try
            If (cForm Is Nothing OrElse cForm.IsDisposed) Then
                Exit Sub
            End If
            If cForm.InvokeRequired Then
                cForm.BeginInvoke(New BeginInvokeCallback(AddressOf ChangeNetworkIcon), cForm, u)
                Exit Sub
            End If
            ' The page receives the network id and its name from IPRangeHelper, then the
            ' terminal-client flag in a second script call.
            cForm.webChat.Document.InvokeScript("changenetworkicon", {u.Key, CStr(u.NetworkID), IPRangeHelper.GetNerworkName(u.NetworkID)})
            cForm.webChat.Document.InvokeScript("toggleterminalclient", {u.Key, Func.CBit(u.IsTerminalClient)})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

End Class
