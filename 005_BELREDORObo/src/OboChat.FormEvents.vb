' Runs a chat plugin form whose conversation view is an HTML page hosted in a WebBrowser control.
' The Initiate handler registers the chat and writes the page shell from GetHtml, then injects
' base styles and the GetJS script and sets the body theme class. The Load handler chooses the
' provider, reads saved chat settings for non-Obo chats and hooks the page's scroll and suggestion
' callbacks. After that the form drives the page through InvokeScript calls to functions defined
' in GetJS, and the page calls back through window.external into _oboScript. The send box's key
' handlers route Enter to sending or stopping and route arrows, Tab and Escape to the agent
' suggestion popup, while FormClosed stops any running stream and disposes the popup, cached
' photos and custom icon.
Imports Newtonsoft.Json
Imports OM.Common
Imports OM.OMDB
Imports System.Text

Partial Public Class OboChat
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' The page header is updated only when the document exists and the name is non-empty, but
    ''' UpdateTabName still runs with the same name in every case.
    ''' </summary>
    Private Sub UpdateHeaderName(name As String)
        Try
            If Me.webChat.Document IsNot Nothing AndAlso Not String.IsNullOrEmpty(name) Then
                Me.webChat.Document.InvokeScript("updateHeaderName", {name})
            End If
            UpdateTabName(name)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing model name becomes an empty string, which the page's showApiStatus treats as falsy
    ''' and so hides the bullet separator next to the model name.
    ''' </summary>
    Private Sub ShowApiStatus(modelName As String)
        Try
            If Me.webChat.Document IsNot Nothing Then
                Me.webChat.Document.InvokeScript("showApiStatus", {If(modelName, String.Empty)})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The flag is sent as the string "true" or "false" because the page's updateStatus compares it
    ''' with 'true' to choose between the online and offline icon classes. The second argument
    ''' replaces the status line text.
    ''' </summary>
    Private Sub UpdateConnectionStatus(connected As Boolean)
        Try
            Dim statusText As String = If(connected, "Online", "Offline")
            Me.webChat.Document.InvokeScript("updateStatus", {If(connected, "true", "false"), statusText})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the default logo first, then reads the chat record by _aichatId and fills the header
    ''' name, model and provider logo from it. A missing record falls back to "Assistant", the
    ''' "default" provider and empty URL and model, and then marks the chat as deleted. When the
    ''' record exists, the input is still hidden if the host disallows AI assistants.
    ''' </summary>
    Public Sub LoadFromDB()
        Try
            ' Both the default and the provider label images use this 22x22 size, so swapping one
            ' for the other keeps the label's layout.
            Dim imgW = 22
            Dim imgH = 22

            ' Load the default logo from the cache
            Me.lblOMicon.Image = ProviderImageHelper.GetDefaultImageSmall(TEMP_AI_CHAT_PATH, imgW, imgH)
            SetCustomFormIcon(ProviderImageHelper.GetDefaultFormIcon(TEMP_AI_CHAT_PATH, 32))
            ' Without a database the default logo stays in place and the page keeps its built-in
            ' "Obo" header.
            If DBHelper.OMDB Is Nothing Then Return
            Dim aichat = DBHelper.OMDB.GetAIChat(_aichatId)
            ' aichat may be Nothing here, and these fallbacks let the header and image steps below
            ' run for a deleted chat before the Nothing check further down.
            Dim displayName = If(aichat?.AIChatName, "Assistant")
            Dim providerName = If(aichat?.ProviderName, "default")
            Dim serverUrl = If(aichat?.ServerUrl, String.Empty)
            Dim modelName = If(aichat?.ModelName, String.Empty)
            _chatName = displayName
            UpdateHeaderName(displayName)
            ' Send just the model name like other providers (Gemini, perplexity, claude)
            ShowApiStatus(modelName)

            ' For a missing record providerName is "default", so this block still applies branding
            ' when an image for that name exists. When an image is available, the provider logo
            ' replaces the default on the tab, the label and the form icon.
            If Not String.IsNullOrEmpty(providerName) AndAlso
            ProviderImageHelper.IsProviderImageAvailable(TEMP_AI_CHAT_PATH, providerName) Then

                Me.TabImage = ProviderImageHelper.GetProviderImage(TEMP_AI_CHAT_PATH, serverUrl, providerName)
                ' TabImageName is also passed to HtmlHelper.EmbedImageToHtmlImage by GetPanePhoto
                ' when the header photo markup is built.
                Me.TabImageName = $"{providerName}.png"
                PLUGIN_HOST.ChangeTabImage(Me.Key, ProviderImageHelper.ProviderImagePath(TEMP_AI_CHAT_PATH, providerName))

                ' Update form icon with provider logo
                Me.lblOMicon.Image = ProviderImageHelper.GetProviderImageSmall(TEMP_AI_CHAT_PATH, serverUrl, providerName, imgW, imgH)
                SetCustomFormIcon(ProviderImageHelper.GetProviderFormIcon(TEMP_AI_CHAT_PATH, serverUrl, providerName, 32))
            End If


            ' This check comes after the branding step, so a deleted chat still shows its provider
            ' logo. The "Deleted" status also overwrites the model name shown just above.
            If aichat Is Nothing Then
                ' Update status to indicate deleted chat
                ShowApiStatus("Deleted")
                ' Hide chat input and settings icons for deleted AI Assistant chats
                HideChatInputAndSettings()
                Return
            End If

            ' Check if AI Assistants feature is disabled
            If PLUGIN_HOST IsNot Nothing AndAlso Not PLUGIN_HOST.IsAIAssistantsAllowed() Then
                ' Hide chat input and settings icons when AI Assistants feature is disabled
                HideChatInputAndSettings()
            End If
        Catch ex As Exception
            LogData("AIChat.LoadFromDB", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Swaps in a new form icon, and a Nothing icon leaves the current one unchanged. The previous
    ''' custom icon is disposed only after Me.Icon points at the new one, so the form never holds a
    ''' disposed icon. The icon left in _customFormIcon is disposed in FormClosed.
    ''' </summary>
    Private Sub SetCustomFormIcon(newIcon As Icon)
        If newIcon IsNot Nothing Then
            Try
                ' Dispose old custom icon if exists
                Dim oldIcon = _customFormIcon
                _customFormIcon = newIcon
                Me.Icon = newIcon
                If oldIcon IsNot Nothing Then
                    oldIcon.Dispose()
                End If
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Hides the settings item by running script in the page. GetHtml emits the btnSettingsHtml
    ''' element only when the key is not an Obo chat.
    ''' </summary>
    Private Sub HideSettingsButton()
        Try
            Me.webChat.Document.InvokeScript("eval", {"document.getElementById('btnSettingsHtml').style.display='none';"})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Hiding the splitter and send panel removes every way of typing a message. The settings item
    ''' is hidden first so that its script call runs while the page is still intact.
    ''' </summary>
    Private Sub HideChatInputAndSettings()
        Try
            ' Hide settings button in header
            HideSettingsButton()

            ' Hide send container (input box and mic) for deleted chats
            Me.SplitterEX1.Visible = False
            Me.pnlSendContainer.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The order matters: the document must be written before AssignStyleSheet can find its head,
    ''' and setbodyclassname used by SetTemplateColor exists only after the script is injected.
    ''' </summary>
    Private Sub OboChat_Initiate() Handles Me.Initiate
        Try
            AddAiChat(Me.Key, Me)
            BrowserControlDocumentWrite()
            AssignStyleSheet()
            SetTemplateColor()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' SetProvider must run first because _chatProvider.IsObo chooses the path. Non-Obo chats load
    ''' their settings and show the attach label, while Obo chats show the help label.
    ''' setScrollListener makes each div whose id starts with cb_ call OnWebTabScroll with the key
    ''' when scrolled to the top, unless the page flag scrollDisabled is set.
    ''' </summary>
    Private Sub OboChat_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            SetProvider()
            If Not _chatProvider.IsObo Then
                LoadFromDB()
                Me.lblAttach.Visible = True
            Else
                Me.lblHelp.Visible = True
            End If
            ChangeLanguageText()
            AddHandlers()
            ToggleCanSend(True)
            Me.KeyPreview = True
            SetMaxSize()
            Me.webChat.Document?.InvokeScript("setScrollListener")
            LoadSmoothChatLogs(_historyFromDate, _historyFirstMessageID, True, False, False)
            Me.webChat.Document.InvokeScript("setSuggestionCallbackFunc")

            SetFocusToSendbox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The page's adjustChatBody sets the body height to the viewport height minus the body's top
    ''' offset. For example, with clientHeight 600 and offsetTop 90 the body becomes 510px, and a
    ''' result of zero or less is skipped. The browser checks guard against calls while the control
    ''' is being torn down.
    ''' </summary>
    Private Sub OboChat_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            HideAgentSuggest()
            SetMaxSize()
            If Me.webChat.Created AndAlso Me.webChat.Document IsNot Nothing AndAlso Me.webChat.IsDisposed = False Then
                Me.webChat.Document.InvokeScript("adjustChatBody", {Me.Key})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Moving the form hides the agent suggestion popup and recomputes the maximum size, the same
    ''' as a resize but without relaying out the page.
    ''' </summary>
    Private Sub OboChat_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        Try
            HideAgentSuggest()
            SetMaxSize()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Escape on the form closes it. KeyPreview, set in Load, lets the form see the key before the
    ''' focused control.
    ''' </summary>
    Private Sub OboChat_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    CloseForm()
                    e.Handled = False
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ctrl+Tab is caught at the command-key stage, before the text box or browser can use it, and
    ''' returning True consumes it. All other keys fall through to the base handling.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Try
            If keyData = (Keys.Control Or Keys.Tab) Then
                PLUGIN_HOST.MoveToNextTab()
                Return True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub OboChat_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        Try
            HideAgentSuggest()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Raised when the host makes this plugin form active, so typing can continue straight away in
    ''' the send box.
    ''' </summary>
    Private Sub OboChat_ActivePluginForm(key As String) Handles Me.ActivePluginForm
        Try
            SetFocusToSendbox()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Once the form is first shown, the view scrolls to the newest message and the send box gets
    ''' focus.
    ''' </summary>
    Private Sub OboChat_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ScrollToBottom()
            SetFocusToSendbox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The page's setmovetabclassname rewrites each div whose class starts with "move-tab" to
    ''' "move-tab " plus className, and stores the tab count in data-count. The count is sent as a
    ''' string.
    ''' </summary>
    Private Sub OboChat_SetMoveTabNotification(className As String, newTabCount As Integer, containsMoreTab As Boolean, containsNewTab As Boolean) Handles Me.SetMoveTabNotification
        Try
            If Me.webChat.Document Is Nothing Then Return
            Me.webChat.Document.InvokeScript("setmovetabclassname", {className, CStr(newTabCount)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A visible stop label means a reply is still streaming. In that case the provider is sent
    ''' STOP_SEARCH with the current stream message ID and agent before the chat is unregistered and
    ''' its server closed.
    ''' </summary>
    Private Sub OboChat_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            If lblStop.Visible AndAlso _chatProvider IsNot Nothing Then
                _chatProvider.SendMessage(CInt(OboCAD.STOP_SEARCH), "", "", "", "", Me._streamMessageID, Me.Agent)
            End If
            RemoveHandlers()
            DeleteAiChat(Me.Key)
            CloseOboServer()
            ' Cleanup agent suggestion popup
            If _agentPopup IsNot Nothing Then
                ' The click handler is detached before Dispose, so the popup's list no longer
                ' refers back to this form.
                RemoveHandler _agentPopup.List.MouseClick, AddressOf AgentSuggest_MouseClick
                _agentPopup.Dispose()
                _agentPopup = Nothing
            End If

            ' Cleanup photo cache
            If _userPhotoCache IsNot Nothing Then
                ' Each cached image is disposed and then the dictionary is cleared, so no entry is
                ' left pointing at a disposed image.
                For Each cachedPhoto As Image In _userPhotoCache.Values
                    If cachedPhoto IsNot Nothing Then
                        cachedPhoto.Dispose()
                    End If
                Next
                _userPhotoCache.Clear()
            End If

            ' Cleanup custom form icon
            If _customFormIcon IsNot Nothing Then
                _customFormIcon.Dispose()
                _customFormIcon = Nothing
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the body class from the theme and the view mode. Examples: dark theme in single view
    ''' gives "dark-theme single-view", and light theme in single view gives " single-view", whose
    ''' leading space the class list ignores. A disposed form only detaches its handlers and
    ''' returns.
    ''' </summary>
    Private Sub SetTemplateColor()
        Try
            If Me.IsDisposed Then
                RemoveHandlers()
                Return
            End If
            Me.SuspendLayout()
            Dim bodyClass = "dark-theme"
            If Template.IS_DARK_THEME = False Then
                bodyClass = String.Empty
            End If
            If PLUGIN_HOST.GetSingleWindowView = True Then
                bodyClass &= " single-view"
            End If

            Me.webChat.Document.InvokeScript("setbodyclassname", {bodyClass})

        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ' ResumeLayout sits after the Try block, so a failing script call still balances
        ' SuspendLayout. The disposed path returns before either call.
        Me.ResumeLayout()
    End Sub
    ''' <summary>
    ''' Applies the form's base colours for the current theme, then the send area colours, which the
    ''' base call does not cover.
    ''' </summary>
    Public Sub SetBGColor()
        MyBase.SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR2, Template.POPUP_INACTIVE_BG_COLOR, "")
        SetSendBoxColor()
    End Sub
    ''' <summary>
    ''' The send panel, text box, item panel and splitter fill share CHAT_BG_COLOR, so the input
    ''' area reads as one surface. Only the splitter line takes the separator colour.
    ''' </summary>
    Private Sub SetSendBoxColor()
        Me.SuspendLayout()
        Try
            Me.pnlSendContainer.BackColor = Template.CHAT_BG_COLOR
            Me.SplitterEX1.BackColor = Template.LINE_SEP_COLOR
            Me.SplitterEX1.MainColor = Template.CHAT_BG_COLOR
            Me.txtSend.BackColor = Template.CHAT_BG_COLOR
            Me.txtSend.ForeColor = Template.FORE_COLOR
            Me.pnlItems.BackColor = Template.CHAT_BG_COLOR
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' With no languages loaded the designer texts stay as they are. Otherwise the menu texts and
    ''' tooltips are replaced with translations.
    ''' </summary>
    Public Sub ChangeLanguageText()
        Try
            If PLUGIN_HOST.LanguageCount = 0 Then
                Return
            End If
            Me.mnuCopyReceive.Text = ChangeLanguageForText("Copy")
            Me.mnuClearHistory.Text = ChangeLanguageForText("Close Tab")
            ToolTip1.SetToolTip(Me.lblStop, ChangeLanguageForText("Stop"))
            ToolTip1.SetToolTip(Me.lblHelp, ChangeLanguageForText("Examples"))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Navigating to about:blank gives the control a document that OpenNew(True) then clears before
    ''' the shell is written. ObjectForScripting is what window.external resolves to in the page, so
    ''' every onclick callback reaches _oboScript. If GetHtml fails and returns Nothing, the
    ''' interpolation yields an empty body.
    ''' </summary>
    Private Sub BrowserControlDocumentWrite()

        Try
            Dim html = $"<html><body>{GetHtml()}</body></html>"
            Me.webChat.Navigate("about:blank")
            Me.webChat.Document.OpenNew(True)
            Me.webChat.Document.Write(html)
            Me.webChat.ObjectForScripting = _oboScript
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the page shell. The header holds a placeholder name "Obo" that updateHeaderName
    ''' replaces, and an offline status icon that updateStatus switches. The settings item is added
    ''' only for non-Obo chats, and the close item only in the default view. The ids emitted here
    ''' (header-name, status-icon, status-text, modelname, modelsep, cboagent, cb_Key, obo-chat,
    ''' just-notify) are what the script looks up. On error Nothing is returned.
    ''' </summary>
    Private Function GetHtml() As String
        Try
            Dim bgImage As String = PLUGIN_HOST.GetEmbedImageToSourcePath("double_arrow_18b", "double_arrow_18w", "double_arrow_18b.png", "double_arrow_18w.png")
            Dim sb As New StringBuilder()
            With sb
                .AppendFormat("<div class='chat-pane' id='chat_{0}'>", Me.Key)

                .Append(Func.GetMoveTabHtml(bgImage, ChangeLanguageForText("Switch Tab")))
                .Append("<div class='name-panel top'>")
                .Append(GetPanePhoto())
                .Append("<div class='name-row'>")
                .Append("<div class='name' id='header-name'>Obo</div>")
                .Append("</div>")

                .Append("<div class='status'>")
                .Append("<span id='status-icon' class='pull-left status-icon offline-icon'></span>")
                .Append($"<span id='status-text' class='pull-left'>{ChangeLanguageForText("I am PrivoRio bot to serve you")}</span>")
                .Append("<span id='modelsep' class='model-sep'>•</span><span class='model' id='modelname'></span>")
                .Append("</div>")

                .Append("<div class='chat-top-icons'>")

                ' The select stays hidden until populateAgentDropdown receives a non-empty list,
                ' and a choice is passed back through window.external.SetAgent.
                .AppendFormat("<select id='cboagent' class='agent-dropdown' style='display:none;' onchange=""window.external.SetAgent(this.value)"" title='{0}'>", ChangeLanguageForText("Select agent"))
                ' The first option has an empty value and stands for the default agent.
                ' populateAgentDropdown removes every option after index 0, so this one survives
                ' each refill.
                .AppendFormat("<option value=''>{0}</option>", ChangeLanguageForText("Default"))
                .Append("</select>")

                .Append("<ul>")
                If Not Plugin.Func.IsOboChat(Me.Key) Then
                    .AppendFormat("<li id='btnSettingsHtml' title='{0}' onclick=""window.external.ShowSettings();"">&#9881;</li>", ChangeLanguageForText("Settings"))
                End If
                If _defaultView Then
                    Dim imgLight = PLUGIN_HOST.GetEmbedImageToSourcePath("close_18_light", "close_18_dark", "close_18_light.png", "close_18_dark.png")
                    Dim imgRed = PLUGIN_HOST.GetEmbedImageToSourcePath("close_18_red", "close_18_red.png")
                    ' Hovering swaps the image to the red close icon ({2}) and leaving restores
                    ' the light one ({1}) through pmouseoveroutimage, while a click calls CloseMe
                    ' on the scripting object.
                    .AppendFormat("<li id='btnCloseHtml' class='chat-close' title='{0}' onmouseover='javascript:pmouseoveroutimage(this,""{2}"");' onmouseout='javascript:pmouseoveroutimage(this,""{1}"");' onclick=""window.external.CloseMe();""><img src='{1}' width='18' height='18' /></li>", ChangeLanguageForText("Close"), imgLight, imgRed)
                End If
                .Append("</ul>")

                .Append("</div>")

                .Append("</div>")
                ' The script's bodyOf finds this body by "cb_" plus the key, and setScrollListener
                ' recovers the key with substring(3). Messages go into the obo-chat list inside
                ' it.
                .AppendFormat("<div id='cb_{0}' class='panel-body'><div id='obo-chat'></div></div>", Me.Key)
                .Append("<div id='just-notify' class='just-notify'></div>")
                .Append(OM.Common.HtmlHelper.GetPinMessageHtml(Me.Key))
                .Append("</div>")
            End With
            Return sb.ToString()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Passes the embedded obo_36 resource, APP_TEMP_PATH and the current TabImageName to
    ''' HtmlHelper.EmbedImageToHtmlImage, and wraps the returned markup in the pane-photo header
    ''' block. On error it returns Nothing, which appends nothing to the header.
    ''' </summary>
    Private Function GetPanePhoto() As String
        Try
            Dim s = HtmlHelper.EmbedImageToHtmlImage(APP_TEMP_PATH,
                                               My.Resources.obo_36,
                                               Me.TabImageName,
                                               "", "", "",
                                               True)
            Dim sb As New StringBuilder()
            With sb
                .AppendFormat("<div class='pane-photo'>")
                .Append("<div class='pull-left'>")
                .Append("<span class='photo-header'>")
                .Append(s)
                .Append("</span>")
                .Append("</div>")
                .Append("</div>")

            End With
            Return sb.ToString()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Adds the base design styles as sheet index 0, then appends a script element holding GetJS to
    ''' the head created by BrowserControlDocumentWrite. Every InvokeScript call depends on this
    ''' step having run.
    ''' </summary>
    Private Sub AssignStyleSheet()
        Try
            Dim dom As Object = DirectCast(Me.webChat.Document.DomDocument, mshtml.IHTMLDocument)
            Dim style = CType(dom.createStyleSheet("", 0), mshtml.IHTMLStyleSheet)
            style.cssText = ICHAT_DESIGN.GetStyles()
            Dim head = Me.webChat.Document.GetElementsByTagName("head")(0)
            Dim scriptEl = Me.webChat.Document.CreateElement("script")
            Dim el = DirectCast(scriptEl.DomElement, mshtml.IHTMLScriptElement)
            el.text = GetJS()
            head.AppendChild(scriptEl)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Creating the sheet at index styleSheets.length puts it last. For example, after one base
    ''' sheet it becomes index 1, so its rules win over base rules of equal specificity.
    ''' </summary>
    Private Sub AppendStyleSheet()
        Try
            If Me.IsDisposed Then
                RemoveHandlers()
                Return
            End If

            Dim dom As mshtml.IHTMLDocument2 = DirectCast(Me.webChat.Document.DomDocument, mshtml.IHTMLDocument2)
            Dim style As Object = CType(dom.createStyleSheet("", dom.styleSheets.length), mshtml.IHTMLStyleSheet2)
            style.cssText = GetThemeCSS()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Theme colours laid over the view's base styles; re-applied on a theme change.</summary>
    Private Function GetThemeCSS() As String
        ' Doubled braces in the interpolated string produce literal CSS braces.
        ' ColorTranslator.ToHtml gives a colour name for known colours and a #RRGGBB value
        ' otherwise. On failure the result is empty, so no theme rules are added.
        Try
            Dim bg = ColorTranslator.ToHtml(Template.BACKGROUND_COLOR)
            Dim fg = ColorTranslator.ToHtml(Template.FORE_COLOR)
            Dim sep = ColorTranslator.ToHtml(Template.PANEL_SPLIT_COLOR)
            Return $"body, .chat-pane, .panel-body {{ background-color: {bg}; color: {fg}; }} .name-panel {{ border-bottom: 1px solid {sep}; }} .agent-dropdown {{ background-color: {bg}; color: {fg}; border: 1px solid {sep}; }}"
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' The page script: every function the form calls through InvokeScript, and the onclick
    ''' handlers of the message markup, which call back through window.external.
    ''' </summary>
    Private Function GetJS() As String
        ' Results come back to the form as strings such as '1' or '0', so flags like scroll are
        ' compared with '1'. appendstreammsg returns '0' when no message with c_ plus the id
        ' exists. preOf targets the first pre inside that message, or the message itself.
        ' inserthtml moves nodes from the last child backwards, which keeps their order when
        ' prepending. hideloading walks backwards because removing nodes shortens the live div
        ' collection.
        Return "
var scrollDisabled = false;
function $id(id) { return document.getElementById(id); }
function chatList() { return $id('obo-chat'); }
function bodyOf(key) { return $id('cb_' + key); }
function hasClass(e, cls) { return (' ' + e.className + ' ').indexOf(' ' + cls + ' ') >= 0; }
function divs() { return document.getElementsByTagName('div'); }
function toBottom(key) { var b = bodyOf(key); if (b) b.scrollTop = b.scrollHeight; }
function preOf(id) { var c = $id('c_' + id); if (!c) return null; var p = c.getElementsByTagName('pre'); return p.length ? p[0] : c; }
function appendhtml(key, html, scroll) { var l = chatList(); if (!l) return; var d = document.createElement('div'); d.innerHTML = html; while (d.firstChild) l.appendChild(d.firstChild); if (scroll == '1') toBottom(key); }
function inserthtml(html) { var l = chatList(); if (!l) return; var d = document.createElement('div'); d.innerHTML = html; while (d.lastChild) l.insertBefore(d.lastChild, l.firstChild); }
function appendstreammsg(key, id, text, scroll) { var p = preOf(id); if (!p) return '0'; p.appendChild(document.createTextNode(text)); if (scroll == '1') toBottom(key); return '1'; }
function appendhtmlbyid(key, id, html, scroll) { var p = preOf(id); if (!p) return; p.innerHTML += html; if (scroll == '1') toBottom(key); }
function finalizestreammsg(key, id, html, md) { var c = $id('c_' + id); if (!c) return; preOf(id).innerHTML = html; if (md == '1' && !hasClass(c, 'md-formatted')) c.className += ' md-formatted'; }
function clearbody(key) { var l = chatList(); if (l) l.innerHTML = ''; }
function hideloading() { var e = divs(); for (var i = e.length - 1; i >= 0; i--) { if (hasClass(e[i], 'loading')) e[i].parentNode.removeChild(e[i]); } }
function hideallmorelink() { var e = divs(); for (var i = 0; i < e.length; i++) { if (hasClass(e[i], 'link') && hasClass(e[i], 'more')) e[i].style.display = 'none'; } }
function loaderHtml(key) { return '<div class=""prev-loader"" id=""prevloader_' + key + '"">...</div>'; }
function showloadimage(key) { hideprevmsgloader(key, ''); inserthtml(loaderHtml(key)); }
function showprevmsgloaderonly(key, id) { hideprevmsgloader(key, id); var t = $id(id) || $id('c_' + id); var d = document.createElement('div'); d.innerHTML = loaderHtml(key); if (t && t.parentNode) t.parentNode.insertBefore(d.firstChild, t); else inserthtml(loaderHtml(key)); }
function hideprevmsgloader(key, id) { var l = $id('prevloader_' + key); if (l) l.parentNode.removeChild(l); }
function showprevmsg(key, id) { hideprevmsgloader(key, id); var t = $id('c_' + id) || $id(id); if (t) t.scrollIntoView(true); }
function addloadimageinwebtab(img) { var l = chatList(); if (l) l.insertAdjacentHTML('beforeend', img); }
function disablechatscroll(key) { scrollDisabled = true; }
function resetscroll(key) { scrollDisabled = false; }
function setscrolltop(key, top) { var b = bodyOf(key); if (b) b.scrollTop = parseInt(top, 10); }
function scrolltobottombody(id) { var b = $id(id); if (b) b.scrollTop = b.scrollHeight; }
function scrolltotop(id) { var b = $id(id); if (b) b.scrollTop = 0; }
function smoothscrolltoelement(id, key) { var e = $id(id); if (e) e.scrollIntoView(false); }
function setScrollListener() { var e = divs(); for (var i = 0; i < e.length; i++) { if (e[i].id.indexOf('cb_') == 0) { e[i].onscroll = function () { if (!scrollDisabled && this.scrollTop == 0) window.external.OnWebTabScroll(this.id.substring(3)); }; } } }
function adjustChatBody(key) { var b = bodyOf(key); if (!b) return; var h = document.documentElement.clientHeight - b.offsetTop; if (h > 0) b.style.height = h + 'px'; }
function showjustnotify(msg) { var n = $id('just-notify'); if (!n) return; n.innerHTML = msg; n.style.display = 'block'; setTimeout(function () { n.style.display = 'none'; }, 3000); }
function getclassnamedivcount(cls) { var n = 0, e = divs(); for (var i = 0; i < e.length; i++) { if (hasClass(e[i], cls)) n++; } return '' + n; }
function getclassnamediv(cls, index) { var n = 0, e = divs(); for (var i = 0; i < e.length; i++) { if (hasClass(e[i], cls)) { if (n == parseInt(index, 10)) return e[i].id; n++; } } return null; }
function haselementbyquery(id) { return ($id(id) || (document.querySelector && document.querySelector(id))) ? '1' : '0'; }
function havecontent() { var l = chatList(); return (l && l.getElementsByTagName('div').length > 0) ? '1' : '0'; }
function setbodyclassname(cls) { document.body.className = cls; }
function setmovetabclassname(cls, count) { var e = divs(); for (var i = 0; i < e.length; i++) { if (e[i].className.indexOf('move-tab') == 0) { e[i].className = 'move-tab ' + cls; e[i].setAttribute('data-count', count); } } }
function populateAgentDropdown(json) { var s = $id('cboagent'); if (!s) return; var list = JSON.parse(json || '[]'); while (s.options.length > 1) s.remove(1); for (var i = 0; i < list.length; i++) { var n = typeof list[i] == 'string' ? list[i] : (list[i].name || list[i].n); var o = document.createElement('option'); o.value = n; o.text = n; s.add(o); } s.style.display = list.length ? '' : 'none'; }
function selectagent(name) { var s = $id('cboagent'); if (s) s.value = name || ''; }
function updatemodeldetails(json) { var m = {}; try { m = JSON.parse(json); } catch (e) { } showApiStatus(m.name || ''); }
function showApiStatus(model) { var m = $id('modelname'), s = $id('modelsep'); if (m) m.innerHTML = model; if (s) s.style.display = model ? '' : 'none'; }
function updateonlinestatus(bit) { var i = $id('status-icon'); if (i) i.className = 'pull-left status-icon ' + (bit == '1' ? 'online-icon' : 'offline-icon'); }
function updateStatus(connected, text) { updateonlinestatus(connected == 'true' ? '1' : '0'); var t = $id('status-text'); if (t) t.innerHTML = text; }
function updatestatusmessage(msg) { var t = $id('status-text'); if (t) t.innerHTML = msg; }
function updateHeaderName(name) { var h = $id('header-name'); if (h) h.innerHTML = name; }
function setSuggestionCallbackFunc() { var i = $id('suggest-input'); if (i) i.onkeyup = function () { window.external.SuggestionSearch(this.value); }; }
function addSuggestionList(json) { var r = JSON.parse(json), box = $id('suggest-list'); if (!box) { box = document.createElement('div'); box.id = 'suggest-list'; box.className = 'suggest-list'; document.body.appendChild(box); } var h = '', files = r.DriveFiles || []; for (var i = 0; i < files.length; i++) h += '<div class=""suggest-item"" data-key=""' + files[i].Key + '"">' + files[i].IconHtml + files[i].Name + '</div>'; box.innerHTML = h; box.style.display = files.length ? 'block' : 'none'; }
function focusSuggestionInput() { var i = $id('suggest-input'); if (i) i.focus(); }
function usesample(el) { window.external.UseSample(el.innerText || el.textContent); }
function moresearch(el) { el.style.display = 'none'; window.external.MoreSearch(); }
function viewmessage(el, id, date) { window.external.ViewMessage(id, date); }
function pmouseoveroutimage(el, src) { var img = el.getElementsByTagName('img'); if (img.length) img[0].src = src; }
"
    End Function

    ''' <summary>
    ''' The trimmed send box text, which the host can read back as the tab's draft.
    ''' </summary>
    Public Overrides ReadOnly Property DraftText() As String
        Get
            Return txtSend.Text.Trim()
        End Get
    End Property
    ''' <summary>
    ''' The caret is placed after the restored text so typing continues at its end.
    ''' </summary>
    Public Overrides Sub SetDraftText(text As String)
        Try
            txtSend.Text = text
            txtSend.SelectionStart = txtSend.Text.Length
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' While the agent popup is visible, arrows, Tab, Enter and Escape are consumed here and never
    ''' reach the send logic. Ctrl+Enter, without Alt, returns early so the text box inserts a
    ''' newline. Plain Enter never inserts one, because SuppressKeyPress is set first.
    ''' </summary>
    Private Sub txtSend_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSend.KeyDown
        Try
            ' Handle agent suggestion navigation
            If _agentPopup IsNot Nothing AndAlso _agentPopup.Visible Then
                Select Case e.KeyCode
                    Case Keys.Down
                        MoveAgentSelection(1)
                        e.SuppressKeyPress = True
                        e.Handled = True
                        Return
                    Case Keys.Up
                        MoveAgentSelection(-1)
                        e.SuppressKeyPress = True
                        e.Handled = True
                        Return
                    Case Keys.Tab, Keys.Enter
                        CommitAgentSuggest()
                        e.SuppressKeyPress = True
                        e.Handled = True
                        Return
                    Case Keys.Escape
                        HideAgentSuggest()
                        e.SuppressKeyPress = True
                        e.Handled = True
                        Return
                End Select
            End If

            ' Handle newline with Ctrl+Enter before sending
            If e.Control AndAlso e.KeyCode = Keys.Enter AndAlso Not e.Alt Then
                ' Allow newline to be inserted natively
                Return
            End If

            If e.KeyCode = Keys.Enter Then
                Dim br = txtSend.Text.Trim()
                e.SuppressKeyPress = True
                Dim hasAttachment As Boolean = Not String.IsNullOrEmpty(_attachedFilePath)
                ' A message is sent only when sending is allowed, there is text or an attachment,
                ' and the provider is connected. ToggleCanSend(False) blocks further sends so that
                ' the next Enter is read as a possible stop word.
                If _canSend Then
                    If Not String.IsNullOrEmpty(br) OrElse hasAttachment Then
                        If _chatProvider IsNot Nothing AndAlso _chatProvider.IsConnected Then
                            ToggleCanSend(False)
                            IsMoreSearch = False
                            SearchMessage()
                            Return
                        End If
                    End If
                End If
                ' While a reply is running, typing "stop", "Exit" or "esc" (any case) and pressing
                ' Enter calls StopAction and clears the box. Any other blocked Enter only logs the
                ' connection and send state and keeps the text.
                Dim stopType As String() = {"STOP", "EXIT", "ESC"}
                If Not _canSend AndAlso Not String.IsNullOrEmpty(br) AndAlso _chatProvider IsNot Nothing AndAlso _chatProvider.IsConnected AndAlso stopType.Any(Function(word) br.Equals(word, StringComparison.OrdinalIgnoreCase)) Then
                    StopAction()
                    ClearMessageInBox()
                Else
                    Dim connected As Boolean = _chatProvider IsNot Nothing AndAlso _chatProvider.IsConnected
                    LogData($"Connected: {connected}, CanSend: {_canSend}")
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Tab normally moves focus away before KeyDown fires. Marking it as an input key while the
    ''' popup is visible lets txtSend_KeyDown receive it and commit the suggestion. Otherwise Tab
    ''' moves focus into the page's suggestion input.
    ''' </summary>
    Private Sub txtSend_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles txtSend.PreviewKeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Tab
                    If _agentPopup IsNot Nothing AndAlso _agentPopup.Visible Then
                        e.IsInputKey = True
                    Else
                        Me.webChat.Document.InvokeScript("focusSuggestionInput")
                    End If
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Up on an empty send box opens the last message for editing, but only when the text is
    ''' exactly empty, so whitespace blocks it.
    ''' </summary>
    Private Sub txtSend_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSend.KeyUp
        Try
            If e.KeyCode = Keys.Up AndAlso txtSend.Text.Equals("") Then
                Me.EditLastMessage()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Parses a comma-separated list into _agents, trimming names and dropping blanks. For example,
    ''' " Writer, ,Coder " gives Writer and Coder. An empty or Nothing string leaves the list empty,
    ''' because it is cleared first.
    ''' </summary>
    Private Sub StoreAgentList(ByVal agentString As String)
        Try
            _agents.Clear()
            If String.IsNullOrEmpty(agentString) Then Return

            Dim parts() As String = agentString.Split(","c)
            For i = 0 To parts.Length - 1
                Dim name = parts(i).Trim()
                If Not String.IsNullOrEmpty(name) Then
                    _agents.Add(name)
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Turns a leading "/prefix" into an agent name. With agents Writer and Coder, "/wr fix this"
    ''' splits at index 2 into shortcut "wr" and remainder "fix this". It matches Writer by a
    ''' case-insensitive prefix, rewrites message to "fix this" and returns "Writer". The first
    ''' agent in list order wins when several share the prefix.
    ''' </summary>
    Private Function ResolveAgentShortcut(ByRef message As String) As String
        Try
            If String.IsNullOrEmpty(message) Then Return String.Empty
            If Not message.StartsWith("/") Then Return String.Empty
            If _agents Is Nothing OrElse _agents.Count = 0 Then Return String.Empty

            Dim content = message.Substring(1)
            Dim delimiter = content.IndexOfAny({" "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr})
            Dim shortcut As String
            Dim remainder As String
            If delimiter < 0 Then
                shortcut = content
                remainder = String.Empty
            Else
                shortcut = content.Substring(0, delimiter)
                remainder = content.Substring(delimiter + 1).Trim()
            End If

            ' A bare "/wr" with no text after it, or a lone "/", is not treated as a shortcut.
            ' Every early return leaves message unchanged, and message is only rewritten after a
            ' match.
            If String.IsNullOrEmpty(shortcut) Then Return String.Empty
            If String.IsNullOrEmpty(remainder) Then Return String.Empty

            Dim matched = _agents.FirstOrDefault(Function(a) a.StartsWith(shortcut, StringComparison.OrdinalIgnoreCase))
            If String.IsNullOrEmpty(matched) Then Return String.Empty

            message = remainder
            Return matched
        Catch ex As Exception
            Func.LogData(ex)
            Return String.Empty
        End Try
    End Function
End Class
